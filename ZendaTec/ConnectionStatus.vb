Imports System.Runtime.Serialization

Imports System.Text

<DataContract()> _
   Public Class ConnectionStatus

        ''' <summary>
        ''' NotConnected is zero, so it cannot be tested with And or HasFlag, which always reports
        ''' it as set; compare the whole value with NotConnected instead.
        ''' </summary>
        <Flags()> _
        Public Enum ConnectionStatuses
            NotConnected = 0
            Connected = 1
            RecoveredConnection = 2
            SourceIsService = 4
            SendingToSource = 8 '          Source has data to give to this PC when Syncing
            DelayFileCopies = 16 '         Source have too many pending connections to filecopy. SingleThreadFileCopy
            TestConnectionResponse = 32 '  Connection test will now return a status that does not alter the current connection statuses.
        End Enum

        <DataMember(Order:=1)> _
        Public Property ClientMachineName As String
        <DataMember(Order:=2)> _
        Public Property DestMachineName As String
        <DataMember(Order:=3)> _
        Public Property e As ConnectionStatuses
        <DataMember(Order:=4)> _
        Public Property exData As DorleTra.MELRADEXExceptionData
        ''' <summary>
        ''' The empty default applies only to instances built locally; deserialization skips it, so
        ''' a message without this member leaves it Nothing.
        ''' </summary>
        <DataMember(Order:=5)> _
        Public Property ViaMachineName As String = ""
        <DataMember(Order:=6)> _
        Public Property RequestId As Guid

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder(1024)

            sb.AppendFormat("ConnectionStatus ClientMachineName={0}", ClientMachineName)
            sb.AppendFormat(", DestMachineName={0}", DestMachineName)
            sb.Append(vbCrLf)
            sb.AppendFormat("ViaMachineName={0}", ViaMachineName)
            sb.AppendFormat(", ConnectionStatus={0}", e.ToString)
            sb.AppendFormat(", RequestId={0}", RequestId)

            ' Exception data is printed only when present.
            If Me.exData IsNot Nothing Then
                sb.Append(vbCrLf)
                sb.Append(exData.ToString)
            End If

            Return sb.ToString
        End Function

    End Class
