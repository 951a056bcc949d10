''' <summary>
''' Holds one logged event as a data contract and renders it as readable multi-line text. ToString
''' puts time, number, severity, category and error codes on the first line and the description on
''' the next. Agent and file follow only when either one has text. A line of schedule, relation,
''' byte and duration values comes next, and the event source is added last when present.
''' </summary>
<Global.System.Runtime.Serialization.DataContractAttribute()> _
Public Class LogRecord

#Region " Fields "

	<Global.System.Runtime.Serialization.DataMember(Order:=1)> _
	Public Property EventTime As Date

	''' <summary>
	''' The Order values run from 1 to 15 without gaps and set each member's position in serialized
	''' output.
	''' </summary>
	<Global.System.Runtime.Serialization.DataMember(Order:=2)> _
	Public Property EventNum As Int32 ' newly added field
	<Global.System.Runtime.Serialization.DataMember(Order:=3)> _
	Public Property EventSeverity() As Global.DorleTra.MELRADEXCommon.EventSeverity ' newly added field
	<Global.System.Runtime.Serialization.DataMember(Order:=4)> _
	Public Property EventCategory() As Global.DorleTra.MELRADEXCommon.EventCategory ' newly added field
	<Global.System.Runtime.Serialization.DataMember(Order:=5)> _
	Public Property MsgNum() As Int32 ' newly added field '130610
	<Global.System.Runtime.Serialization.DataMember(Order:=6)> _
	Public Property EventDesc As String
	<Global.System.Runtime.Serialization.DataMember(Order:=7)> _
	Public Property AgentName As String
	<Global.System.Runtime.Serialization.DataMember(Order:=8)> _
	Public Property FileName As String
	<Global.System.Runtime.Serialization.DataMember(Order:=9)> _
	Public Property ErrNum As Int32 ' was ErrNum16
	<Global.System.Runtime.Serialization.DataMember(Order:=10)> _
	Public Property ScheduleId As Int32 ' change to long in Cc12
	<Global.System.Runtime.Serialization.DataMember(Order:=11)> _
	Public Property RelationId As Int32 ' change to long in Cc12(for consistency)
	<Global.System.Runtime.Serialization.DataMember(Order:=12)> _
	Public Property EventSource As String ' rescued from reserved20, remains a string
	<Global.System.Runtime.Serialization.DataMember(Order:=13)> _
	Public Property BytesCopied As Long
	<Global.System.Runtime.Serialization.DataMember(Order:=14)> _
	Public Property Duration As Double ' change to long in Cc12
	<Global.System.Runtime.Serialization.DataMember(Order:=15)> _
	Public Property Flags As Int32 ' newly added field

#End Region

#Region " ToString override "

	Public Overrides Function ToString() As String
		Dim text As System.Text.StringBuilder = New Text.StringBuilder(2048)
		text.AppendFormat("LogRecord EventTime={0}", EventTime)
		' The n0 format adds group separators and no decimals using the current culture, so
		' 1234567 prints as 1,234,567 under an English culture.
		text.AppendFormat(", EventNum={0:n0}", EventNum)
		text.AppendFormat(", EventSeverity={0}", EventSeverity.ToString)
		text.AppendFormat(", EventCategory={0}", EventCategory.ToString)
		text.AppendFormat(", MsgNum={0}", MsgNum) '130610
		text.AppendFormat(", ErrNum={0}", ErrNum)
		text.Append(vbNewLine)
		text.AppendFormat("EventDesc={0}", EventDesc)
		' Len returns 0 for Nothing as well as for an empty string. When both agent and file are
		' null or empty, this whole line is left out.
		If Len(FileName) > 0 OrElse Len(AgentName) > 0 Then
			text.Append(vbNewLine)
			text.AppendFormat("AgentName={0}", AgentName)
			text.AppendFormat(", FileName={0}", FileName)
		End If
		text.Append(vbNewLine)
		text.AppendFormat("ScheduleId={0}", ScheduleId)
		text.AppendFormat(", RelationId={0}", RelationId)
		text.AppendFormat(", BytesCopied={0:n0}", BytesCopied)
		' Duration is read as seconds, so 90.5 prints as 00:01:30.5000000 through the default
		' TimeSpan format.
		text.AppendFormat(", Duration={0}", TimeSpan.FromSeconds(Duration))
		text.AppendFormat(", Flags={0}", Flags.ToString)
		' The event source gets its own trailing line, and only when it holds text.
		If Len(EventSource) > 0 Then
			text.Append(vbNewLine)
			text.AppendFormat("EventSource={0}", EventSource)
		End If
		Return text.ToString
	End Function

#End Region

End Class
