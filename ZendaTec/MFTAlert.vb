' Describes one alert raised for a file change between a source and a destination location,
' carried as a data contract with 23 ordered members. ToString builds a multi-line report in a
' fixed order: it starts with the alert and volume/file/instance ids, adds the server blocks only
' when a server name is set, and then gives the resolution state, classification and message.
' ClassSize estimates memory use as a fixed byte count plus a per-character cost for each of the
' seven string members. Its result therefore grows with the text held in the alert.
Imports System.Runtime.Serialization
Imports PelneVex
Imports PelneVex.MFTEnums


#Region " FrequentyChangedFile_Alert "

<Global.System.Runtime.Serialization.DataContractAttribute()> _
Public Class MFTAlert


#Region " Fields "

	<Global.System.Runtime.Serialization.DataMember(Order:=1)> _
	Public Property AlertId As Guid ' different from FileChangeId because multiple alerts may be added for the same file change!

	<Global.System.Runtime.Serialization.DataMember(Order:=2)> _
	Public Property SourceVolumeId As Int64
	<Global.System.Runtime.Serialization.DataMember(Order:=3)> _
	Public Property SourceFileId As Int64
	<Global.System.Runtime.Serialization.DataMember(Order:=4)> _
	Public Property SourceInstanceId As Int64
	<Global.System.Runtime.Serialization.DataMember(Order:=5)> _
	Public Property DestVolumeId As Int64
	<Global.System.Runtime.Serialization.DataMember(Order:=6)> _
	Public Property DestFileId As Int64
	<Global.System.Runtime.Serialization.DataMember(Order:=7)> _
	Public Property DestInstanceId As Int64

	<Global.System.Runtime.Serialization.DataMember(Order:=8)> _
	Public Property Flags As MFTEnums.Alert_Flags

	<Global.System.Runtime.Serialization.DataMember(Order:=9)> _
	Public Property IsResolved As Boolean
	<Global.System.Runtime.Serialization.DataMember(Order:=10)> _
	Public Property EventTime As Date
	<Global.System.Runtime.Serialization.DataMember(Order:=11)> _
	Public Property ResolvedByUser As String

	<Global.System.Runtime.Serialization.DataMember(Order:=12)> _
	Public Property LastAction As Byte ' ProcessingAction
	<Global.System.Runtime.Serialization.DataMember(Order:=13)> _
	Public Property EventSeverity() As Global.DorleTra.MELRADEXCommon.EventSeverity
	<Global.System.Runtime.Serialization.DataMember(Order:=14)> _
	Public Property EventCategory() As Global.DorleTra.MELRADEXCommon.EventCategory
	<Global.System.Runtime.Serialization.DataMember(Order:=15)> _
	Public Property AlertType() As MFTEnums.AlertFilter_FilterTypes
	<Global.System.Runtime.Serialization.DataMember(Order:=16)> _
	Public Property LastError As Integer
	<Global.System.Runtime.Serialization.DataMember(Order:=17)> _
	Public Property Message As String

	<Global.System.Runtime.Serialization.DataMember(Order:=18)> _
	Public Property RuleSetId As Guid
	<Global.System.Runtime.Serialization.DataMember(Order:=19)> _
	Public Property SourceServerName As String
	<Global.System.Runtime.Serialization.DataMember(Order:=20)> _
	Public Property DestServerName As String
	<Global.System.Runtime.Serialization.DataMember(Order:=21)> _
	Public Property SourceRoot As String
	<Global.System.Runtime.Serialization.DataMember(Order:=22)> _
	Public Property DestRoot As String
	<Global.System.Runtime.Serialization.DataMember(Order:=23)> _
	Public Property SubfolderPath As String

#End Region

#Region " ToString override "

	Public Overrides Function ToString() As String
		Dim text As New System.Text.StringBuilder(2048)
		text.AppendFormat("MFTAlert AlertId={0}", AlertId)
		' Volume ids go through MELRADEXEnums.DisplayKeyWithHubId for display. File and instance
		' ids print as grouped numbers.
		text.AppendFormat(", SourceVolumeId={0}", MELRADEXEnums.DisplayKeyWithHubId(SourceVolumeId))
		text.AppendFormat(", SourceFileId={0:n0}", SourceFileId)
		text.AppendFormat(", SourceInstanceId={0:n0}", SourceInstanceId)
		text.Append(vbNewLine)
		text.AppendFormat("DestVolumeId={0}", MELRADEXEnums.DisplayKeyWithHubId(DestVolumeId))
		text.AppendFormat(", DestFileId={0:n0}", DestFileId)
		text.AppendFormat(", DestInstanceId={0:n0}", DestInstanceId)
		text.Append(vbNewLine)
		text.AppendFormat("RuleSetId={0}", RuleSetId)
		text.AppendFormat(", LastAction={0}", LastAction)
		' Len of Nothing is 0, so a null or empty SourceServerName drops this block. In that case
		' SourceRoot is not printed even when it is set.
		If Len(SourceServerName) > 0 Then
			text.Append(vbNewLine)
			text.AppendFormat("SourceServerName={0}", SourceServerName)
			text.AppendFormat(", SourceRoot={0}", SourceRoot)
		End If
		' The destination block is keyed only on DestServerName. DestRoot and SubfolderPath appear
		' only together with it.
		If Len(DestServerName) > 0 Then
			text.Append(vbNewLine)
			text.AppendFormat("DestServerName={0}", DestServerName)
			text.AppendFormat(", DestRoot={0}", DestRoot)
			text.AppendFormat(", SubfolderPath={0}", SubfolderPath)
		End If
		text.Append(vbNewLine)
		text.AppendFormat("IsResolved={0}", IsResolved)
		text.AppendFormat(", Flags={0}", Flags)
		' ToLocalTime treats a Date of Unspecified kind as UTC when converting, and it returns a
		' Local-kind value unchanged. How EventTime was stored therefore decides the hour shown.
		text.AppendFormat(", EventTime.ToLocalTime={0}", EventTime.ToLocalTime)
		text.AppendFormat(", ResolvedByUser={0}", ResolvedByUser)
		text.Append(vbNewLine)
		' The severity, category and alert type are enum values, so they print by member name when
		' a name matches and as a number otherwise.
		text.AppendFormat("EventSeverity={0}", EventSeverity)
		text.AppendFormat(", EventCategory={0}", EventCategory)
		text.AppendFormat(", AlertType={0}", AlertType)
		text.AppendFormat(", LastError={0}", LastError)
		text.Append(vbNewLine)
		text.AppendFormat("Message={0}", Message)
		Return text.ToString
	End Function

#End Region

#Region " Method Clone "

	Public ReadOnly Property ClassSize() As Integer
		Get
			' The fixed part adds up to 164 bytes by the end. It starts at 48 here, then goes to
			' 72, 76, 124, 132 and finally 164 after the next five additions.
			Dim size As Integer = 3 * 8 + 2 * 8 + 2 * 4 ' object reference (header) is 8bytes; 3 64-bit fields Guid; 2 64-bit fields #Id
			'											 2 32-bit fields #Id
			size += 24 ' 3 64-bit fields
			size += 4 ' 1 32-bit field Flags
			size += 6 * 8 ' 3 64-bit fields VolumeId, FileId, InstanceId
			size += 8 ' 1 64-bit field EventTime
			size += 4 * 8
			' Each string adds two bytes per character plus two, because shifting left by one
			' doubles the value. For example, a 9-character message adds (9+1)<<1 = 20 bytes. A
			' null string still adds 2, because Len of Nothing is 0.
			size += (Len(ResolvedByUser) + 1) << 1 ' Len function returns length of characters, not bytes
			size += (Len(Message) + 1) << 1 ' Len function returns length of characters, not bytes
			' The server, root and subfolder strings follow the same rule. A fully empty alert
			' therefore totals 164 + 7 × 2 = 178 bytes.
			size += (Len(SourceServerName) + 1) << 1 ' Len function returns length of characters, not bytes
			size += (Len(SourceRoot) + 1) << 1 ' Len function returns length of characters, not bytes
			size += (Len(DestServerName) + 1) << 1 ' Len function returns length of characters, not bytes
			size += (Len(DestRoot) + 1) << 1 ' Len function returns length of characters, not bytes
			size += (Len(SubfolderPath) + 1) << 1 ' Len function returns length of characters, not bytes
			' The result is an estimate computed from the field layout and string lengths, not a
			' measured allocation.
			Return size
		End Get
    End Property
#End Region

End Class
#End Region
