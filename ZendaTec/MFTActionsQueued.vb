' Counts the work queued at one priority as a data contract: destination and source copies with
' their byte totals, plus deletes and alters. ToString writes priority and the destination totals
' on one line, then the source, delete and alter counts on a second line. Clone returns a
' field-by-field copy. ClassSize gives a fixed size estimate that does not depend on the current
' values.
Imports System.Runtime.Serialization
Imports PelneVex.MFTEnums


#Region " MFTActionsQueued "

<Global.System.Runtime.Serialization.DataContractAttribute()> _
Public Class MFTActionsQueued

#Region " Fields "
	<Global.System.Runtime.Serialization.DataMember(Order:=1)> _
	Public Property QueuedDestCopies As Int64
	<Global.System.Runtime.Serialization.DataMember(Order:=2)> _
	Public Property QueuedDestBytes As Int64 ' Uses special Count which excludes replaced actions
	<Global.System.Runtime.Serialization.DataMember(Order:=3)> _
	Public Property QueuedDeletes As Int64
	<Global.System.Runtime.Serialization.DataMember(Order:=4)> _
	Public Property QueuedAlters As Int64
	<Global.System.Runtime.Serialization.DataMember(Order:=5)> _
	Public Property QueuedSourceCopies As Int64
	<Global.System.Runtime.Serialization.DataMember(Order:=6)> _
	Public Property QueuedSourceBytes As Int64 ' Uses special Count which excludes replaced actions
	<Global.System.Runtime.Serialization.DataMember(Order:=7)> _
	Public Property Priority As Byte ' BucketPriorityType
#End Region

#Region " ToString override "
	Public Overrides Function ToString() As String
		Dim text As New System.Text.StringBuilder(2048)
		' Priority is a Byte, so n0 prints it as a plain whole number from 0 to 255.
		text.AppendFormat("MFTActionsQueued Priority={0:n0}", Priority)
		text.AppendFormat(", QueuedDestCopies={0:n0}", QueuedDestCopies)
		text.AppendFormat(", QueuedDestBytes={0:n0}", QueuedDestBytes)
		text.Append(System.Environment.NewLine)
		text.AppendFormat("QueuedSourceCopies={0:n0}", QueuedSourceCopies)
		text.AppendFormat(", QueuedSourceBytes={0:n0}", QueuedSourceBytes)
		text.AppendFormat(", QueuedDeletes={0:n0}", QueuedDeletes)
		text.AppendFormat(", QueuedAlters={0:n0}", QueuedAlters)
		Return text.ToString
	End Function
#End Region

#Region " Method Clone "
	Public ReadOnly Property ClassSize() As Integer
		Get
			' No member is variable-length, so the estimate is the constant 64 and never reads the
			' field values.
			Dim size As Integer = 8 * 8 ' reference header is 8bytes; 8 64-bit fields
			Return size
		End Get
	End Property
	Public Function Clone() As MFTActionsQueued
		' MemberwiseClone copies all seven fields. Every field is a value type, so the copy shares
		' no state with the original and can be changed freely.
		Dim copy As MFTActionsQueued = CType(MemberwiseClone(), MFTActionsQueued)
		Return copy
	End Function
#End Region

End Class
#End Region
