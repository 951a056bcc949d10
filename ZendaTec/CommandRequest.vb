Imports System.Text
Imports System.Runtime.Serialization

''' <summary>
''' Members are serialized in their Order numbers, so a new member needs a new, higher Order and
''' existing numbers must not be reused or reshuffled, or peers built from the old contract misread
''' the message.
''' </summary>
<DataContract()>
    Public Class CommandRequest
        ''' <summary>
        ''' Each value is its own bit, so values combine with Or and are tested with And; new
        ''' members must take the next unused power of two.
        ''' </summary>
        <Flags> _
        Public Enum CommandFlags
            None = 0
            MoreData = 1    'this command's return data is too big for one packet, will be sent over multiple packets
            PreserveLocks = 2
            IncludeStandAloneJobs = 4
        End Enum
        ''' <summary>
        ''' Enum members travel by name, so renaming one or sending a value that has no named member
        ''' breaks the peer. Value 2 is not assigned.
        ''' </summary>
        Public Enum CommandTypes
            None = 0
            RescanFiles = 1
            CancelJob = 3 ' scattershot version (cancels jobs in master and all schedulers)
            RefreshDB = 4
            PreviewIsReady = 5
            StartJob = 6 ' send back ReceiveSenderStarting data to the job requestor when ready
            PermissionInquiry = 7
            Trace = 8
            Versions = 9
            Reply = 10
            SendJobStatus = 11
            Ping = 12
            BrowseFolder = 13
            ReleaseLock = 14
            JobRequest = 15 ' Command from FileIOService background thread to MM2 (proxy for FileIOService)
            StatusAlertQuery = 16
            JobLog = 17
            SyncEndpointJobEnable = 18 'when recloser hits tripstate
            SyncEndpointJobDisable = 19 'when reclose hits reclosestate for the second time
            SatisfyAlert = 20
            RetryAlert = 21
            RescanBackupFolder = 22
            EnableRuleSet = 23
        End Enum

        <Flags> _
        Public Enum GetConfigurationOptions
            None = 0
            Schedulers = 1
        End Enum

        <DataMember(Order:=1)> _
        Public Property CommandType As CommandTypes        ' to distinguish requests from replies
        <DataMember(Order:=2)> _
        Public Property ProgramType As DorleTra.MELRADEXCommon.MELRADEXProgramIds ' identify sender by program, DataConnect or MirrorManager
        ''' <summary>
        ''' The initializer runs only for requests built locally; the data contract serializer skips
        ''' constructors and initializers, so a received request keeps the sender's RequestId.
        ''' </summary>
        <DataMember(Order:=3)> _
        Public Property RequestId As Guid = Guid.NewGuid()   ' guid identifying this specific request packet
        <DataMember(Order:=4)> _
        Public Property RequestorUserId As String         ' windows user id of request originator
        <DataMember(Order:=5)> _
        Public Property RequestorMachine As String        ' machine name of request originator
        <DataMember(Order:=6)> _
        Public Property RequestorGroups As String    ' if null or empty, use windows login. list of groups should be pipe delimited ie "Admins|Users|Supervisors"
        <DataMember(Order:=7)> _
        Public Property JobId As Guid                     ' which job is this a response to
        <DataMember(Order:=8)> _
        Public Property RequestorJobId As Guid                 ' which job a response is intended for (they changed because of tcp processing or VSS proxies)
        <DataMember(Order:=9)> _
        Public Property ComServiceId As Guid              ' which com instance to process this
        <DataMember(Order:=10)> _
        Public Property FolderId As Integer
        <DataMember(Order:=11)> _
        Public Property ScheduleId As Integer
        <DataMember(Order:=12)> _
         Public Property RelationId As Integer
        <DataMember(Order:=13)> _
         Public Property NodeId As Integer
        <DataMember(Order:=14)> _
         Public Property FileName As String
        <DataMember(Order:=15)> _
        Public Property DBGuid As Guid
        <DataMember(Order:=16)> _
         Public Property LockId As Guid
        <DataMember(Order:=17)> _
         Public Property CommandText As String  ' the crux biscuit, the command
        <DataMember(Order:=18)> _
        Public Property PermissionsGranted As PelneVex.MELRADEXEnums.PermissionGrantedFlags
        <DataMember(Order:=19)> _
        Public Property Flags As CommandFlags                 'Commandflags used
        <DataMember(Order:=20)> _
        Public Property RequestTrace As RequestTrace
        <DataMember(Order:=21)> _
        Public Property FileVerisons As FileVersion()
        <DataMember(Order:=22)> _
        Public Property ExData As DorleTra.MELRADEXExceptionData
        <DataMember(Order:=23)> _
        Public Property LogRecords As LogRecord() = Nothing
        <DataMember(Order:=24)> _
        Public Property ViaServiceBus As Boolean              ' send via service bus

        ' Handle Command responses/requests BIGGER than SPI_MAX_PACKET_SEGMENT_SIZE bytes that cannot be sent via windows service bus transparently
        ' Typically, Windows Service Bus handles larger datagrams automatically. However, in some extreme cases, with slow network connections
        ' or extremely large commands, we must send the data segments, reassemble and process them.
        <DataMember(Order:=25)> _
        Public Property NumberOfSegments As Short                  ' used when sending via the window service bus, if this command must be sent in chunks, this is total number of chunks
        <DataMember(Order:=26)> _
        Public Property SegmentNumber As Short                     ' used when sending via the window service bus, if this command must be sent in chunks, this is the sequence number of this chunk.

        '********************** END of Handling of Big packets in the service bus *****************************************
        '*******************************START OF ALERT COMMANDS AND RESPONSES ***********************************************
        ' Specific to handle Querying and controlling Alerts.
        <DataMember(Order:=27)> _
        Public Property StatusAlertQuery As StatusAlertQuery
        <DataMember(Order:=28)> _
        Public Property StatusAlerts As List(Of StatusAlert)

        '***************************** END of Alert Commands and responses ***********************************************
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder(2048)

            With sb
                .Append("CommandRequest ")
                .AppendFormat("CommandType={0}, ProgramType={1}, RequestId={2}" & vbCrLf & "RequestorUserId={3}, RequestorMachine={4}", Me.CommandType.ToString, Me.ProgramType.ToString, Me.RequestId.ToString, Me.RequestorUserId, Me.RequestorMachine)
                .Append(vbCrLf)
                ' n0 groups digits by the current culture, so 1234 segments prints as "1,234" on
                ' en-US machines.
                .AppendFormat("JobId={0}, RequestorJobId={1}" & vbCrLf & "ComServiceId={2}, LockId={3}" & vbCrLf & "ViaServiceBus={4}, SegmentNumber={5:n0}, NumberOfSegments={6:n0}", Me.JobId.ToString, Me.RequestorJobId.ToString, Me.ComServiceId.ToString, Me.LockId.ToString, Me.ViaServiceBus, Me.SegmentNumber, Me.NumberOfSegments)
                .Append(vbCrLf)
                .AppendFormat("FolderId={0}, ScheduleId={1}, RelationId={2}, NodeId={3}, FileName={4}", Me.FolderId, Me.ScheduleId, Me.RelationId, Me.NodeId, Me.FileName)
                .Append(vbCrLf)
                .AppendFormat("RequestorGroups={0}", Me.RequestorGroups)
                .Append(vbCrLf)
                .AppendFormat("DBGuid={0}, Flags={1}, PermissionsGranted={2}", Me.DBGuid.ToString, Me.Flags.ToString, Me.PermissionsGranted.ToString)
                .Append(vbCrLf)
                .Append("CommandText=")
                .Append(Me.CommandText)
                ' Each nested object is printed only when present, so a bare request ends at
                ' CommandText.
                If RequestTrace IsNot Nothing Then
                    .Append(vbCrLf)
                    .Append(RequestTrace.ToString)
                End If
            End With
            If Me.StatusAlertQuery IsNot Nothing Then
                sb.Append(vbCrLf)
                sb.Append(Me.StatusAlertQuery.ToString)
            End If

            If Me.StatusAlerts IsNot Nothing Then
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                ' An empty list still prints its header, as "(0 items)", which tells it apart from
                ' a list that is Nothing.
                sb.AppendFormat("StatusAlerts: ({0:n0} items)", StatusAlerts.Count)
                Dim bFirst As Boolean = True
                For Each rec In StatusAlerts
                    ' Puts a blank line between alerts but none before the first, so items sit
                    ' directly under the header.
                    If bFirst = False Then
                        sb.Append(vbCrLf)
                    Else
                        bFirst = False
                    End If
                    sb.Append(vbCrLf)
                    sb.Append(rec.ToString)
                Next
            End If

            If Me.FileVerisons IsNot Nothing Then
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append("FileVerisons")
                ' Unlike StatusAlerts, no count is printed; every version follows on its own line.
                For Each rec In FileVerisons
                    sb.Append(vbCrLf)
                    sb.Append(rec.ToString)
                Next
            End If

            If Me.LogRecords IsNot Nothing Then
                sb.Append(vbCrLf)
                ' Only the number of log records is written, not their content.
                sb.AppendFormat("{0:n0} LogRecords are present", Me.LogRecords.Length)
            End If

            If Me.ExData IsNot Nothing Then
                sb.Append(vbCrLf)
                sb.Append(Me.ExData.ToString)
            End If
            Return sb.ToString
        End Function
    End Class
