#Region "Option Defines"
Option Explicit On
Option Strict On
#End Region

'Contains the service and callback interfaces for MELRADEX Status communication services
Imports PelneVex.Enums
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports DorleTra.MELRADEXCommon
Imports System.Runtime.Serialization
Imports System
Imports System.Text
Imports ProtoBuf.ServiceModel

''' <summary>
''' Service interface to allow service to call back into clients
''' </summary>
''' <remarks></remarks>
<ServiceContract(Namespace:="http://BravaDor.com/MELRADEXStatus", CallbackContract:=GetType(ISPIStatusCallback))> _
Public Interface ISPIStatus

    ''' <summary>
    ''' There is no IsOneWay here, so Publish and Subscribe are two-way and report outcomes through
    ''' the returned MELRADEXExceptionData.
    ''' </summary>
    <OperationContract(), ProtoBehavior()> Function Publish(ByVal PublisherInfo As PublisherInfo) As DorleTra.MELRADEXExceptionData
    <OperationContract(), ProtoBehavior()> Function Subscribe(ByVal Request As SubscribeRequest) As DorleTra.MELRADEXExceptionData

    'Subscriber sends command to publisher (publisher responds with completion)
    <OperationContract(), ProtoBehavior()> Function SendCommand(ByVal CommandRequest As CommandRequest) As DorleTra.MELRADEXExceptionData
    ''' <summary>
    ''' The completion reuses the CommandRequest type, so a publisher answers with the same
    ''' container it received.
    ''' </summary>
    <OperationContract(), ProtoBehavior()> Function SendCommandCompletion(ByVal CommandResponse As CommandRequest) As DorleTra.MELRADEXExceptionData

    'Generic trace request (originally for FileFileSystem notifications, but not limited to those)
    <OperationContract(), ProtoBehavior()> Function TraceRequest(ByVal Request As RequestTrace) As DorleTra.MELRADEXExceptionData

    'Status Service version
    <OperationContract(), ProtoBehavior()> Function GetServiceStatus(ByVal JobId As Guid, ByVal ProgramType As Integer, _
                                                    ByVal RequestorMachine As String, ByVal ClientVersionString As String, _
                                                    ByVal ClientFlags As Integer) As StatusServiceStatus
    
    'Send config
    <OperationContract()> Function SendConfiguration(ByVal Config As String) As DorleTra.MELRADEXExceptionData

    'Get config
    <OperationContract()> Function GetConfiguration(ByVal Options As Int32) As String

    'Restart Service
    <OperationContract()> Sub RestartService(ByVal AuthKey As String)

    'Merge config from database
    <OperationContract(), ProtoBehavior()> Function MergeConfig(ByVal ConnectionDB As String, ByVal JobDisplayId As String, ByVal Options As Int32) _
        As DorleTra.MELRADEXExceptionData

    'Get User security groups from AD in a comma-separated string
    <OperationContract()> Function GetCurrentUserSecurityGroups(ByRef Groups As String) As DorleTra.MELRADEXExceptionData

End Interface

''' <summary>
''' Container used when quickly obtaining Service status without establishing connection
''' </summary>
<System.Runtime.Serialization.DataContract()> _
Public Class StatusServiceStatus

    ''' <summary>
    ''' These backing fields let the date setters strip the DateTimeKind before storing.
    ''' </summary>
    Private _CurrentUTCTime As DateTime
    Private _DBDateZero As DateTime
    Private _ServiceStartTime As DateTime

    'Identification and timing information
    <DataMember(Order:=1)> Public Property ServiceVersionString As String
    ''' <summary>
    ''' protobuf-net takes each DataMember Order as the field number, so existing numbers must not
    ''' change or be reused; a new member takes 11.
    ''' </summary>
    <DataMember(Order:=2)> Public Property ServiceVersion As Int32
    <DataMember(Order:=3)> Public Property ServiceRelease As Int32
    <DataMember(Order:=4)> Public Overloads Property CurrentUTCTime As DateTime
        Get
            Return _CurrentUTCTime
        End Get
        Set(value As DateTime)
            ' SpecifyKind keeps the ticks and only drops the Utc or Local tag. Later ToLocalTime
            ' calls then treat the value as UTC, so 12:00 stored on a UTC-5 machine prints as
            ' 07:00.
            _CurrentUTCTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    <DataMember(Order:=5)> Public Overloads Property DBDateZero As DateTime
        Get
            Return _DBDateZero
        End Get
        Set(value As DateTime)
            _DBDateZero = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    <DataMember(Order:=6)> Public Property TimeZoneUtcOffset As Int32
    <DataMember(Order:=7)> Public Overloads Property ServiceStartTime As DateTime
        Get
            Return _ServiceStartTime
        End Get
        Set(value As DateTime)
            _ServiceStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    'Status Message
    <DataMember(Order:=8)> Public Property StatusMessage As String

    'Hint flags
    <DataMember(Order:=9)> Public Property Flags As Status_Flags

    'If Flags not set, than can be used to delay further queries
    <DataMember(Order:=10)> Public Property JobRequestDelay As Int32

    ''' <summary>
    ''' Dates start at 1 Jan 1900 instead of DateTime.MinValue. Assigning through the properties
    ''' also makes their kind Unspecified.
    ''' </summary>
    Public Sub New()
        CurrentUTCTime = #1/1/1900#
        DBDateZero = #1/1/1900#
        ServiceStartTime = #1/1/1900#
    End Sub

    ''' <summary>
    ''' Bits combine, so ClientUpgradeRecommended together with NeedLicenseExchange is 6.
    ''' </summary>
    <Flags()> Enum Status_Flags
        None = 0                        'No status
        ClientMustUpgrade = 1 << 0      'Client must upgrade in order to time out
        ClientUpgradeRecommended = 1 << 1   'Client may upgrade in order to perform better, but won't be blocked
        NeedLicenseExchange = 1 << 2        'Service needs license exchange (license key does not match Data <-> Schedule databases
    End Enum

    ''' <summary>
    ''' None is 0 &lt;&lt; 0, which is 0; PartialConfig and StartConfig together make 3.
    ''' </summary>
    <Flags()> Enum MergeConfig_Options
        None = 0 << 0                   'No flags set
        PartialConfig = 1 << 0          'Partial config (undefined options)
        StartConfig = 1 << 1            'Starting config (all options)
    End Enum


    Public Overrides Function ToString() As String
        Dim Builder As New StringBuilder(1024)

        Builder.AppendFormat("StatusServiceStatus ServiceVersionString={0}, ServiceVersion={1}, " & _
                             "ServiceRelease={2}, ServiceStartTime.ToLocalTime={3}", ServiceVersionString, ServiceVersion, _
                             ServiceRelease, ServiceStartTime.ToLocalTime)
        Builder.Append(vbCrLf)
        Builder.AppendFormat("CurrentUTCTime={0}, .ToLocalTime={1}, DBDateZero={2}, TimeZoneUtcOffset={3}", _
                             CurrentUTCTime, CurrentUTCTime.ToLocalTime, DBDateZero, TimeZoneUtcOffset)
        Builder.Append(vbCrLf)
        ' n0 adds group separators with no decimals, so 30000 shows as 30,000 in an English
        ' culture.
        Builder.AppendFormat("JobRequestDelay={0:n0}, Flags={1}", JobRequestDelay, Flags.ToString)
        ' Len returns 0 for Nothing, so a null StatusMessage is skipped rather than raising an
        ' error.
        If Len(StatusMessage) > 0 Then
            Builder.Append(vbCrLf)
            Builder.Append("StatusMessage=")
            Builder.Append(StatusMessage)
        End If

        Return Builder.ToString
    End Function
End Class

''' <summary>
''' A request for status that also subscribes or unsubscribes a client
''' </summary>
<System.Runtime.Serialization.DataContract()> _
Public Class SubscribeRequest
    ''' <summary>
    ''' Order values are protobuf-net field numbers here too; keep them fixed and give a new member
    ''' 14.
    ''' </summary>
    <DataMember(Order:=1)> Public Property SubscriberType As MELRADEXProgramIds      'What kind of program is subscribing
    <DataMember(Order:=2)> Public Property RequestorJobId As Guid              'JobId of requesting Job
    <DataMember(Order:=3)> Public Property ComServiceId As Guid                'GuId of subscriber (e.g. unique program instance) - used to coordinate UnSubscribe, among other things
    <DataMember(Order:=4)> Public Property RequestorUserId As String           'User who requested the status
    <DataMember(Order:=5)> Public Property RequestorMachine As String          'Requesting Computer
    <DataMember(Order:=6)> Public Property RequestorSID As String               'Requestor's SID
    <DataMember(Order:=7)> Public Property RequestorGroups As String            'Requestor's Security groups (may not be able to obtain on client machines)
    <DataMember(Order:=8)> Public Property DetailsNeeded As StatusDetailFlags   'Levels of detail desired
    <DataMember(Order:=9)> Public Property JobId As Guid                       'JobId which produced EventStatus
    <DataMember(Order:=10)> Public Property DBGuid As Guid                     'GuId of Data database (for use if multiple databases loose JobIds)
    <DataMember(Order:=11)> Public Property ViaServiceBus As Boolean           'Indicates communication via servicebus instead of callback (no keep-alive)

    'Added for simplified communication pass-through from MELRADEXStdEdit through service bus
    <DataMember(Order:=12)> Public Property ClientMachine As String            'Machine to forward subscription request to
    <DataMember(Order:=13)> Public Property ClientVersion As Int32             'Client program's version number

    Public Overrides Function ToString() As String

        Dim Builder As New StringBuilder(2048)

        With Builder
            .Append("SubscribeRequest ")    'Grep header for requests
            .AppendFormat("SubScriberType={0}, DetailsNeeded={1}, RequestorJobId={2}, ComServiceId={3}, " & _
                          "ViaServiceBus={4}", SubscriberType.ToString, DetailsNeeded.ToString, _
                          RequestorJobId.ToString, ComServiceId.ToString, ViaServiceBus)
            .Append(vbCrLf)
            .AppendFormat("JobId={0}, DBGuid={1}, RequestorUserId={2}, RequestorMachine={3}, RequestorSID={4}", _
                          JobId.ToString, DBGuid.ToString, RequestorUserId, RequestorMachine, RequestorSID)
            .Append(vbCrLf)
            ' ClientVersion is printed in hex, so 65538 shows as 0x10002.
            .AppendFormat("ClientMachine={0}, RequestorGroups={1}, ClientVersion=0x{2:x}", ClientMachine, RequestorGroups, ClientVersion)
        End With

        Return Builder.ToString
    End Function

    Function Clone() As SubscribeRequest
        ' MemberwiseClone is shallow, but every member is a value type or an immutable String, so
        ' the copy shares nothing mutable. A reference-type member added later would be shared
        ' between both copies.
        Clone = DirectCast(MyBase.MemberwiseClone, SubscribeRequest)
    End Function

    ''' <summary>
    ''' Each flag from LockStatus on is defined by shifting the one before it, giving LockStatus 8,
    ''' Unsubscribe 16, and so on up to StandAloneJobs 16384. Inserting a member mid-chain renumbers
    ''' every later flag on the wire.
    ''' </summary>
    <Flags()> Public Enum StatusDetailFlags
        None = 0                                    'Undefined
        ObjChanges = 1 << 0                         'ObjectHeader in simple format
        Summary = 1 << 1                            'Summary of tasks
        Detailed = 1 << 2                           'Detailed description of tasks and states
        LockStatus = Detailed << 1                  'JobId lock status changes
        Unsubscribe = LockStatus << 1               'Unsubscribe this requestor form all future updates
        Commands = Unsubscribe << 1                 'Subscriber commands to publisher
        Publisher = Commands << 1                   'Publisher registration
        RelationStatus = Publisher << 1             'Accompany l summary/detailed method to reexamine all registered JobIds and relationships
        DBConnectInfo = RelationStatus << 1         'DB Connection Info (Can be used to configure client connections to DB)
        CommandResponses = DBConnectInfo << 1       'Command responses
        FileActions = CommandResponses << 1         'FileFileSystem Action updates
        PendingActions = FileActions << 1           'Increase level of detail & pass through SchemaV4 - update pending Destination & ClientObject actions, queue, and time delta. Cleared after *every* update
        LockStatusAll = PendingActions << 1         'Like regular lockstatus, except all jobs are included rather than only those that relate to the current job
        SchedulerActions = LockStatusAll << 1       'Standalone job only (Scheduler)
        StandAloneJobs = SchedulerActions << 1      'Only return standalone jobs and stand-alone actions part of other jobs
    End Enum

End Class

''' <summary>
''' Holds transmission statistics
''' </summary>
<System.Runtime.Serialization.DataContract()> _
Public Class TransmissionStatistics
    ''' <summary>
    ''' Field numbers 1 to 9 are fixed for protobuf-net; a new member takes 10.
    ''' </summary>
    <DataMember(Order:=1)> Public Property JobId As Guid
    <DataMember(Order:=2)> Public Property JobDisplayId As String       'Display JobId
    <DataMember(Order:=3)> Public Property URIPath As String            'Service key field
    <DataMember(Order:=4)> Public Property ReadCount As Int64
    <DataMember(Order:=5)> Public Property ReadEncodedBytes As Int64
    <DataMember(Order:=6)> Public Property ReadDataBytes As Int64
    <DataMember(Order:=7)> Public Property WriteCount As Int64
    <DataMember(Order:=8)> Public Property WriteEncodedBytes As Int64
    <DataMember(Order:=9)> Public Property WriteDataBytes As Int64

    Public Overrides Function ToString() As String
        ' Counters are Int64 and printed with n0 grouping. A Nothing JobDisplayId or URIPath
        ' prints as empty.
        Return String.Format("TransmissionStatistics JobId={0}, JobDisplayId={1}, URIPath={2}" & _
                             vbCrLf & "ReadCount={3:n0}, ReadEncodedBytes={4:n0}, ReadDataBytes={5:n0}" & _
                             vbCrLf & "WriteCount={6:n0}, WriteEncodedBytes={7:n0}, WriteDataBytes={8:n0}", _
                             JobId.ToString, JobDisplayId, URIPath, _
                             ReadCount, ReadEncodedBytes, ReadDataBytes, _
                             WriteCount, WriteEncodedBytes, WriteDataBytes)
    End Function
End Class
