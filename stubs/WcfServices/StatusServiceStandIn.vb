' Stands in for the product's status service (ISPIStatus), which this code talks to over WCF but does not hold.
' Status published goes to every subscriber as a StatusPackage (object changes through CallbackObjectChanged);
' a command goes to the publishers through CallbackCommand and its completion back to the sender through
' CallbackCommandCompleted; configuration sent is what GetConfiguration returns.
Imports System.ServiceModel
Imports DorleTra
Imports ZendaTec

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class StatusServiceStandIn
  Implements ISPIStatus

  ''' <summary>Callbacks by ComServiceId; command senders by RequestId.</summary>
  Private ReadOnly Subscribers As New Dictionary(Of Guid, ISPIStatusCallback)
  Private ReadOnly Publishers As New Dictionary(Of Guid, ISPIStatusCallback)
  Private ReadOnly CommandSenders As New Dictionary(Of Guid, ISPIStatusCallback)
  Private Configuration As String

  Public Function Subscribe(Request As SubscribeRequest) As MELRADEXExceptionData Implements ISPIStatus.Subscribe
    SyncLock Subscribers
      Subscribers.Remove(Request.ComServiceId)
      If (Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Unsubscribe) = 0 Then Subscribers(Request.ComServiceId) = Caller(Of ISPIStatusCallback)()
    End SyncLock
    Return Nothing
  End Function

  Public Function Publish(PublisherInfo As PublisherInfo) As MELRADEXExceptionData Implements ISPIStatus.Publish
    SyncLock Publishers
      Publishers(PublisherInfo.ComServiceId) = Caller(Of ISPIStatusCallback)()
    End SyncLock
    ' Only the parts the publisher flags as changed are passed on.
    Dim P As PublisherInfo = PublisherInfo.Clone(PublisherInfo.StatusChange)
    Dim Pkg As New StatusPackage With {.PublisherType = P.PublisherType, .PublisherMachine = P.PublisherMachine, .JobId = P.JobId,
      .DBGuid = P.DBGuid, .ScheduleId = P.ScheduleId, .DBConnectInfo = P.DBConnectInfo, .JobStatus = P.JobStatus,
      .JobStatistics = P.JobStatistics, .RelationStatistics = P.RelationStatistics, .FileActionStatuses = P.FileActionStatuses,
      .PendingActions = P.PendingActions, .QueuedForRetry = P.QueuedForRetry, .LockStatuses = P.LockStatuses,
      .ScanSubFolder = P.ScanSubFolder, .Messages = P.Messages, .StatusChange = P.StatusChange, .Flags = P.Flags,
      .RuleSetId = P.RuleSetId, .JobStatisticsL = P.JobStatisticsL}
    Send(Subscribers, Sub(Id, C)
                        C.CallbackStatusPackages({Pkg}, Id)
                        If P.ObjectChange IsNot Nothing Then C.CallbackObjectChanged(P.ObjectChange, Id)
                      End Sub)
    Return Nothing
  End Function

  Public Function SendCommand(CommandRequest As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommand
    SyncLock CommandSenders
      CommandSenders(CommandRequest.RequestId) = Caller(Of ISPIStatusCallback)()
    End SyncLock
    Send(Publishers, Sub(Id, C) C.CallbackCommand(CommandRequest, Id))
    Return Nothing
  End Function

  Public Function SendCommandCompletion(CommandResponse As CommandRequest) As MELRADEXExceptionData Implements ISPIStatus.SendCommandCompletion
    Dim Sender As ISPIStatusCallback = Nothing
    SyncLock CommandSenders
      If CommandSenders.TryGetValue(CommandResponse.RequestId, Sender) Then CommandSenders.Remove(CommandResponse.RequestId)
    End SyncLock
    If Sender IsNot Nothing Then Sender.CallbackCommandCompleted(CommandResponse, CommandResponse.ComServiceId)
    Return Nothing
  End Function

  Public Function TraceRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIStatus.TraceRequest
    Return Nothing
  End Function

  Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As StatusServiceStatus Implements ISPIStatus.GetServiceStatus
    Return New StatusServiceStatus With {.ServiceVersionString = GetType(WcfStandIn).Assembly.GetName().Version.ToString(), .CurrentUTCTime = Date.UtcNow, .ServiceStartTime = WcfStandIn.Started}
  End Function

  Public Function SendConfiguration(Config As String) As MELRADEXExceptionData Implements ISPIStatus.SendConfiguration
    Configuration = Config
    Return Nothing
  End Function

  Public Function GetConfiguration(Options As Integer) As String Implements ISPIStatus.GetConfiguration
    Return Configuration
  End Function

  ''' <summary>A restarted service has no one registered.</summary>
  Public Sub RestartService(AuthKey As String) Implements ISPIStatus.RestartService
    For Each D As Dictionary(Of Guid, ISPIStatusCallback) In {Subscribers, Publishers, CommandSenders}
      SyncLock D
        D.Clear()
      End SyncLock
    Next
  End Sub

  ' Not reached by the callers (no relay on the bus).
  Public Function MergeConfig(ConnectionDB As String, JobDisplayId As String, Options As Integer) As MELRADEXExceptionData Implements ISPIStatus.MergeConfig
    Throw New NotSupportedException()
  End Function
  Public Function GetCurrentUserSecurityGroups(ByRef Groups As String) As MELRADEXExceptionData Implements ISPIStatus.GetCurrentUserSecurityGroups
    Throw New NotSupportedException()
  End Function
End Class
