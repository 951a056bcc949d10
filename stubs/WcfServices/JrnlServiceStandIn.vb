' Stands in for the product's journal/monitor service (ISPIFileJrnl), which this code talks to over WCF but does not
' hold. A lock list sent comes back to its sender through CallbackLockList; requests are taken and answered with no error.
Imports System.ServiceModel
Imports DorleTra
Imports ZendaTec

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class JrnlServiceStandIn
  Implements ISPIFileJrnl

  Public Function QueueRequest(Request As RequestMonitor) As MELRADEXExceptionData Implements ISPIFileJrnl.QueueRequest
    Return Nothing
  End Function

  Public Sub ExchangeLockLists(LockList As LockList) Implements ISPIFileJrnl.ExchangeLockLists
    Caller(Of ISPIFileJrnlCallback)().CallbackLockList(LockList)
  End Sub

  Public Function ExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData Implements ISPIFileJrnl.ExecuteRequest
    Return Nothing
  End Function

  Public Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String, ClientVersionString As String, ClientFlags As Integer) As JrnlServiceStatus Implements ISPIFileJrnl.GetServiceStatus
    Return New JrnlServiceStatus With {.ServiceVersionString = GetType(WcfStandIn).Assembly.GetName().Version.ToString(), .CurrentUTCTime = Date.UtcNow, .ServiceStartTime = WcfStandIn.Started}
  End Function

  ' Not reached by the callers (no relay on the bus).
  Public Function ExchangeLockListsWithReply(LockList As LockList) As String Implements ISPIFileJrnl.ExchangeLockListsWithReply
    Throw New NotSupportedException()
  End Function
End Class
