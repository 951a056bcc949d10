' Stands in for the product's file-IO service (IFileIOService), which this code talks to over WCF but does not hold.
' It does the plain work with what it is sent: a file-IO request comes back to its sender through FileIOResponse, a
' browse through BrowseResponse, a response sent via the service to its job's client; connection status and copy-block pings go to every connected client.
Imports System.ServiceModel
Imports DorleTra
Imports ZendaTec

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class FileIOServiceStandIn
  Implements IFileIOService

  ''' <summary>Connected clients by JobId.</summary>
  Private ReadOnly Clients As New Dictionary(Of Guid, IFileIOCallback)
  Public Property Credentials As MELRADEXCredentials

  Public Function ConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData Implements IFileIOService.ConnectToService
    SyncLock Clients
      Clients(JobId) = Caller(Of IFileIOCallback)()
    End SyncLock
    Return ClientData
  End Function

  Public Sub DisconnectFromService(JobId As Guid) Implements IFileIOService.DisconnectFromService
    SyncLock Clients
      Clients.Remove(JobId)
    End SyncLock
  End Sub

  Public Sub FileIORequest(Request As FileTaskRequest) Implements IFileIOService.FileIORequest
    Caller(Of IFileIOCallback)().FileIOResponse(Request)
  End Sub

  ''' <summary>A response sent through the service reaches the client connected for its job.</summary>
  Public Sub FileIOResponseViaService(Request As FileTaskRequest) Implements IFileIOService.FileIOResponseViaService
    Send(Clients, Sub(Id, C) If Id = Request.JobId Then C.FileIOResponse(Request))
  End Sub

  Public Sub Browse(BrowseRequest As BrowseRequest) Implements IFileIOService.Browse
    Caller(Of IFileIOCallback)().BrowseResponse(BrowseRequest)
  End Sub

  Public Function ExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements IFileIOService.ExecuteRequest
    Return Nothing
  End Function

  Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus Implements IFileIOService.GetServiceStatus
    Return New IOServiceStatus With {.ServiceVersionString = GetType(WcfStandIn).Assembly.GetName().Version.ToString(), .CurrentUTCTime = Date.UtcNow, .ServiceStartTime = WcfStandIn.Started}
  End Function

  Public Function GetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus() Implements IFileIOService.GetCopyProgress
    Return New FileActionStatus() {}
  End Function

  Public Sub SendConnectionStatus(ConnectionStatus As ConnectionStatus) Implements IFileIOService.SendConnectionStatus
    Send(Clients, Sub(Id, C) C.CallbackConnectionStatus(ConnectionStatus))
  End Sub

  Public Sub PingCopyBlockTask(TaskId As Guid) Implements IFileIOService.PingCopyBlockTask
    Send(Clients, Sub(Id, C) C.CallbackPingCopyBlockTask(TaskId))
  End Sub

  Public Function SetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData Implements IFileIOService.SetCredentials
    Me.Credentials = Credentials
    Return Nothing
  End Function

  ' Not reached by the callers (no relay on the bus).
  Public Function FileIOResponseViaServiceWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOService.FileIOResponseViaServiceWithReply
    Throw New NotSupportedException()
  End Function
  Public Function FileIORequestWithReply(Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOService.FileIORequestWithReply
    Throw New NotSupportedException()
  End Function
  Public Function BrowseWithReply(BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOService.BrowseWithReply
    Throw New NotSupportedException()
  End Function
  Public Function SendConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus Implements IFileIOService.SendConnectionStatusWithReply
    Throw New NotSupportedException()
  End Function
  Public Function TestOutboundConnection(RequestId As Guid, JobDisplayId As String, DestComputerName As String, DestConfigId As Guid, Options As Integer) As MELRADEXExceptionData Implements IFileIOService.TestOutboundConnection
    Throw New NotSupportedException()
  End Function
End Class
