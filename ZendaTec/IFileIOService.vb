Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports ProtoBuf.ServiceModel

''' <summary>
''' Service interface for file IO requests from clients
''' </summary>
''' <remarks></remarks>
<ServiceContract(Namespace:="http://BravaDor.com/FileIOService", CallbackContract:=GetType(IFileIOCallback))> _
<ServiceKnownType(GetType(ShellObject))> _
<ServiceKnownType(GetType(SPISQLServer))> _
<ServiceKnownType(GetType(MELRADEXSqlBackupFile))> _
<ServiceKnownType(GetType(MELRADEXSqlDatabase))> _
<ServiceKnownType(GetType(SqlFileItem))> _
<ServiceKnownType(GetType(CloudObject))> _
Public Interface IFileIOService

    'Establish a GuId with the service session
    'Note JobId, JobDisplayId, DBGuid, MachineName and UserId are also in the FileIOConnectData parameter
    <OperationContract()> Function ConnectToService(ByVal Type As Int32, ByVal AccessName As String, _
                                                    ByVal JobId As Guid, ByVal JobDisplayId As String, _
                                                    ByVal ClientData As FileIOConnectData) As FileIOConnectData

    ''' <summary>
    ''' There is no IsOneWay here, so this is two-way: the call returns only after the service has
    ''' handled it, and faults reach the caller.
    ''' </summary>
    <OperationContract()> Sub DisconnectFromService(ByVal JobId As Guid)

    'Clients call this to send a response back to services
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub FileIOResponseViaService(ByVal Request As FileTaskRequest)
    ''' <summary>
    ''' Each one-way operation has a WithReply twin. The one-way form returns once the message is
    ''' sent and cannot report failure, so callers needing confirmation must use the twin.
    ''' </summary>
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function FileIOResponseViaServiceWithReply(ByVal Request As FileTaskRequest) _
        As FileTaskRequestReply

    'Clients can issue a request to the service ("Callback" concept may not be supported by other transports)
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub FileIORequest(ByVal Request As FileTaskRequest)
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function FileIORequestWithReply(ByVal Request As FileTaskRequest) As FileTaskRequestReply

    'Issue generic trace request
    <OperationContract(), ProtoBehavior()> Function ExecuteRequest(ByVal Request As RequestTrace) As DorleTra.MELRADEXExceptionData

    'Get service status
    <OperationContract(), ProtoBehavior()> Function GetServiceStatus(ByVal JobId As Guid, ByVal ProgramType As Integer, _
                                                    ByVal RequestorMachine As String) As IOServiceStatus

    'Get Progress on file actions
    <OperationContract(), ProtoBehavior()> Function GetCopyProgress(ByVal CopyProgressRequest As CopyProgressRequest) As FileActionStatus()

    'Execute a browse request
    <OperationContract(IsOneWay:=True)> Sub Browse(ByVal BrowseRequest As BrowseRequest)
    ''' <summary>
    ''' Like the browse callbacks, this pair has no ProtoBehavior, so BrowseRequest must stay
    ''' serializable by the default data contract serializer on both sides.
    ''' </summary>
    <OperationContract(IsOneWay:=False)> Function BrowseWithReply(ByVal BrowseRequest As BrowseRequest) As FileTaskRequestReply

    'Send status of all connections to the service (permits antivirus package to access storage connections)
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub SendConnectionStatus(ByVal ConnectionStatus As ConnectionStatus)
    ''' <summary>
    ''' The reply is a ConnectionStatus rather than a FileTaskRequestReply, matching
    ''' CallbackConnectionStatusWithReply.
    ''' </summary>
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function SendConnectionStatusWithReply(ByVal ConnectionStatus As ConnectionStatus) As ConnectionStatus

    'Ping copy block task to ensure it's executing (passthrough to scheduler service)
    <OperationContract()> Sub PingCopyBlockTask(ByVal TaskId As Guid)

    'Set storage credentials - submits to FileIO Service which submits to Hub
    <OperationContract()> Function SetCredentials(ByVal Credentials As MELRADEXCredentials) As DorleTra.MELRADEXExceptionData

    'Test Outbound connection (or loopback - src & dest are the same)
    <OperationContract(), ProtoBehavior()> Function TestOutboundConnection(ByVal RequestId As Guid, _
                                                          ByVal JobDisplayId As String, _
                                                          ByVal DestComputerName As String, _
                                                          ByVal DestConfigId As Guid, _
                                                          ByVal Options As Integer) As DorleTra.MELRADEXExceptionData

End Interface
