' Routes each service call and callback through a replaceable delegate slot, so the code that does
' the real work is plugged in at run time. Each class has one shared instance, a set of shared
' delegate properties, shared methods that forward outgoing calls to those delegates, and instance
' methods that implement a callback interface and forward incoming calls the same way. The
' instance is what gets handed out as the callback object. The delegates are shared, so every
' caller and every callback goes through one set of handlers for the whole program. Each delegate
' must be assigned before its method is first called, because the forwarding methods invoke it
' without any check.
Imports ZendaTec
Imports DorleTra

''' <summary>
''' Sends file I/O service calls out through shared delegates whose names start with ptr. Its single
''' shared instance receives IFileIOCallback calls and passes each one to its own delegate.
''' </summary>
Public Class SPIIOBus
    Implements ZendaTec.IFileIOCallback

    ''' <summary>
    ''' Created by the type initializer before any shared member is first used. It has no fields of
    ''' its own, so one instance serves every callback and all handling lives in the shared
    ''' delegates.
    ''' </summary>
    Private Shared _CallbackFileIO As SPIIOBus = New SPIIOBus()

    ''' <summary>
    ''' Hand this instance to whatever needs an IFileIOCallback object. Because the delegates it
    ''' calls are shared, it behaves the same as any other instance would.
    ''' </summary>
    Public Shared ReadOnly Property CallbackFileIO As SPIIOBus
        Get
            Return _CallbackFileIO
        End Get
    End Property

    ''' <summary>
    ''' The delegate types in this first group match the shared outgoing methods below, one type per
    ''' method, so a handler is assigned with exactly the signature it will be called with.
    ''' </summary>
    Public Delegate Sub BrowseDelegate(ByVal BrowseRequest As ZendaTec.BrowseRequest)
    Public Delegate Function ConnectToServiceDelegate(ByVal Type As Integer,
                                                         ByVal AccessName As String,
                                                         ByVal JobId As Guid,
                                                         ByVal JobDisplayId As String,
                                                         ByVal ClientData As ZendaTec.FileIOConnectData) _
                                             As ZendaTec.FileIOConnectData
    Public Delegate Sub DisconnectFromServiceDelegate(ByVal JobId As Guid)
    Public Delegate Function ExecuteRequestDelegate(ByVal Request As ZendaTec.RequestTrace) As DorleTra.MELRADEXExceptionData
    Public Delegate Sub FileIORequestDelegate(ByVal Request As ZendaTec.FileTaskRequest)
    Public Delegate Sub FileIOResponseViaServiceDelegate(ByVal Request As ZendaTec.FileTaskRequest)
    Public Delegate Function GetCopyProgressDelegate(ByVal CopyProgressRequest As ZendaTec.CopyProgressRequest) As ZendaTec.FileActionStatus()
    Public Delegate Function GetServiceStatusDelegate(ByVal JobId As Guid, ByVal ProgramType As Integer, ByVal RequestorMachine As String) As ZendaTec.IOServiceStatus
    Public Delegate Sub PingCopyBlockTaskDelegate(ByVal TaskId As Guid)
    Public Delegate Sub SendConnectionStatusDelegate(ByVal ConnectionStatus As ZendaTec.ConnectionStatus)
    Public Delegate Function SetCredentialsDelegate(ByVal Credentials As ZendaTec.MELRADEXCredentials) _
                                            As DorleTra.MELRADEXExceptionData

    ''' <summary>
    ''' These delegate types serve the IFileIOCallback side. They are kept apart from the outgoing
    ''' types, so each direction is wired through its own property.
    ''' </summary>
    Public Delegate Sub BrowseResponseDelegate(ByVal BrowseRequest As ZendaTec.BrowseRequest)
    Public Delegate Sub CallbackConnectionStatusDelegate(ByVal ConnectionStatus As ZendaTec.ConnectionStatus)
    Public Delegate Sub FileIORequestViaCallbackDelegate(ByVal Request As ZendaTec.FileTaskRequest)
    Public Delegate Sub FileIOResponseDelegate(ByVal Request As ZendaTec.FileTaskRequest)
    Public Delegate Sub CallbackPingCopyBlockTaskDelegate(ByVal TaskId As Guid)

    ''' <summary>
    ''' This delegate is invoked only from UpdateHubServer, whose name differs from its property,
    ''' ptrUpdateServer.
    ''' </summary>
    Public Delegate Sub UpdateServerDelegate(ByVal ComputerName As String)

    ''' <summary>
    ''' Every slot starts as Nothing and is shared across the program, so assigning one replaces the
    ''' handler for every later call. A method whose slot is still Nothing throws
    ''' NullReferenceException when called.
    ''' </summary>
    Public Shared Property ptrBrowse As BrowseDelegate
    Public Shared Property ptrConnectToService As ConnectToServiceDelegate
    Public Shared Property ptrDisconnectFromService As DisconnectFromServiceDelegate
    Public Shared Property ptrExecuteRequest As ExecuteRequestDelegate
    Public Shared Property ptrFileIORequest As FileIORequestDelegate
    Public Shared Property ptrFileIOResponseViaService As FileIOResponseViaServiceDelegate
    Public Shared Property ptrGetCopyProgress As GetCopyProgressDelegate
    Public Shared Property ptrGetServiceStatus As GetServiceStatusDelegate
    Public Shared Property ptrPingCopyBlockTask As PingCopyBlockTaskDelegate
    Public Shared Property ptrSendConnectionStatus As SendConnectionStatusDelegate
    Public Shared Property ptrSetCredentials As SetCredentialsDelegate
    Public Shared Property ptrBrowseResponse As BrowseResponseDelegate
    Public Shared Property ptrCallbackConnectionStatus As CallbackConnectionStatusDelegate
    Public Shared Property ptrFileIORequestViaCallback As FileIORequestViaCallbackDelegate
    Public Shared Property ptrFileIOResponse As FileIOResponseDelegate
    Public Shared Property ptrCallbackPingCopyBlockTask As CallbackPingCopyBlockTaskDelegate
    Public Shared Property ptrUpdateServer As UpdateServerDelegate

    ''' <summary>
    ''' Each shared method below passes its arguments unchanged to the matching delegate and returns
    ''' that delegate's result. It adds no checks, retries or error handling, so any exception from
    ''' the handler reaches the caller.
    ''' </summary>
    Public Shared Sub Browse(ByVal BrowseRequest As ZendaTec.BrowseRequest)
        ptrBrowse.Invoke(BrowseRequest)
    End Sub
    Public Shared Function ConnectToService(ByVal Type As Integer,
                                                     ByVal AccessName As String,
                                                     ByVal JobId As Guid,
                                                     ByVal JobDisplayId As String,
                                                     ByVal ClientData As ZendaTec.FileIOConnectData) _
                                                    As ZendaTec.FileIOConnectData
        ' Whatever FileIOConnectData the handler returns, including Nothing, goes straight back to
        ' the caller, and ClientData is passed on as given.
        Return ptrConnectToService.Invoke(Type, AccessName, JobId, JobDisplayId, ClientData)
    End Function
    Public Shared Sub DisconnectFromService(ByVal JobId As Guid)
        ptrDisconnectFromService.Invoke(JobId)
    End Sub
    ''' <summary>
    ''' The returned MELRADEXExceptionData comes only from the handler in ptrExecuteRequest; this
    ''' class never builds one itself.
    ''' </summary>
    Public Shared Function ExecuteRequest(ByVal Request As ZendaTec.RequestTrace) As DorleTra.MELRADEXExceptionData
        Return ptrExecuteRequest.Invoke(Request)
    End Function
    Public Shared Sub FileIORequest(ByVal Request As ZendaTec.FileTaskRequest)
        ptrFileIORequest.Invoke(Request)
    End Sub
    Public Shared Sub FileIOResponseViaService(ByVal Request As ZendaTec.FileTaskRequest)
        ptrFileIOResponseViaService.Invoke(Request)
    End Sub
    ''' <summary>
    ''' The array returned is the handler's own, and an empty or Nothing result is passed on as it
    ''' is.
    ''' </summary>
    Public Shared Function GetCopyProgress(ByVal CopyProgressRequest As ZendaTec.CopyProgressRequest) As ZendaTec.FileActionStatus()
        Return ptrGetCopyProgress.Invoke(CopyProgressRequest)
    End Function
    Public Shared Function GetServiceStatus(ByVal JobId As Guid, ByVal ProgramType As Integer, ByVal RequestorMachine As String) As ZendaTec.IOServiceStatus
        Return ptrGetServiceStatus.Invoke(JobId, ProgramType, RequestorMachine)
    End Function
    Public Shared Sub PingCopyBlockTask(ByVal TaskId As Guid)
        ptrPingCopyBlockTask.Invoke(TaskId)
    End Sub
    Public Shared Sub SendConnectionStatus(ByVal ConnectionStatus As ZendaTec.ConnectionStatus)
        ptrSendConnectionStatus.Invoke(ConnectionStatus)
    End Sub
    Public Shared Function SetCredentials(ByVal Credentials As ZendaTec.MELRADEXCredentials) As DorleTra.MELRADEXExceptionData
        Return ptrSetCredentials.Invoke(Credentials)
    End Function

    ''' <summary>
    ''' Incoming IFileIOCallback calls start here on the shared instance and go to the ptr delegate
    ''' with the same name, so whatever is assigned to ptrBrowseResponse decides what happens when a
    ''' BrowseResponse arrives.
    ''' </summary>
    Public Sub BrowseResponse(ByVal BrowseRequest As ZendaTec.BrowseRequest) Implements ZendaTec.IFileIOCallback.BrowseResponse
        ptrBrowseResponse.Invoke(BrowseRequest)
    End Sub
    Public Sub CallbackConnectionStatus(ByVal ConnectionStatus As ZendaTec.ConnectionStatus) Implements ZendaTec.IFileIOCallback.CallbackConnectionStatus
        ptrCallbackConnectionStatus.Invoke(ConnectionStatus)
    End Sub
    Public Sub FileIORequestViaCallback(ByVal Request As ZendaTec.FileTaskRequest) Implements ZendaTec.IFileIOCallback.FileIORequestViaCallback
        ptrFileIORequestViaCallback.Invoke(Request)
    End Sub
    Public Sub FileIOResponse(ByVal Request As ZendaTec.FileTaskRequest) Implements ZendaTec.IFileIOCallback.FileIOResponse
        ptrFileIOResponse.Invoke(Request)
    End Sub
    ''' <summary>
    ''' This implements IFileIOCallback.CallbackPingCopyBlockTask and invokes ptrCallbackPingCopyBlockTask.
    ''' The shared PingCopyBlockTask method uses ptrPingCopyBlockTask instead, so the two directions
    ''' can be handled separately.
    ''' </summary>
    Public Sub CallbackPingCopyBlockTask(ByVal TaskId As Guid) Implements ZendaTec.IFileIOCallback.CallbackPingCopyBlockTask
        ptrCallbackPingCopyBlockTask.Invoke(TaskId)
    End Sub

    ''' <summary>
    ''' Each WithReply member reuses the plain callback and then returns Nothing, so the sender
    ''' always gets Nothing as the reply whatever the handler did. An exception from the handler
    ''' still propagates.
    ''' </summary>
    Function BrowseResponseWithReply(ByVal BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOCallback.BrowseResponseWithReply
        BrowseResponse(BrowseRequest)
        Return Nothing
    End Function

    ''' <summary>
    ''' The status passed in is not echoed back; the reply is Nothing regardless of the handler.
    ''' </summary>
    Function CallbackConnectionStatusWithReply(ByVal ConnectionStatus As ConnectionStatus) As ConnectionStatus Implements IFileIOCallback.CallbackConnectionStatusWithReply
        CallbackConnectionStatus(ConnectionStatus)
        Return Nothing
    End Function

    ''' <summary>
    ''' The reply string is always Nothing, because CallbackPingCopyBlockTaskDelegate gives the
    ''' handler no way to return text.
    ''' </summary>
    Function CallbackPingCopyBlockTaskWithReply(ByVal TaskId As Guid) As String Implements IFileIOCallback.CallbackPingCopyBlockTaskWithReply
        CallbackPingCopyBlockTask(TaskId)
        Return Nothing
    End Function

    Function FileIORequestViaCallbackWithReply(ByVal Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOCallback.FileIORequestViaCallbackWithReply
        FileIORequestViaCallback(Request)
        Return Nothing
    End Function

    Function FileIOResponseWithReply(ByVal Request As FileTaskRequest) As FileTaskRequestReply Implements IFileIOCallback.FileIOResponseWithReply
        FileIOResponse(Request)
        Return Nothing
    End Function

    ''' <summary>
    ''' UpdateHubServer forwards ComputerName to ptrUpdateServer, which must be set before the first
    ''' call.
    ''' </summary>
    Public Shared Sub UpdateHubServer(ByVal ComputerName As String)
        ptrUpdateServer.Invoke(ComputerName)
    End Sub
End Class

''' <summary>
''' Follows the same pattern as SPIIOBus, for the journal callback interface. Shared methods forward
''' outgoing calls to ptr delegates, and the shared instance implements ISPIFileJrnlCallback for
''' incoming calls. Its delegate types and properties are separate from those of SPIIOBus even where
''' the names match, such as ptrExecuteRequest, so setting one class's handler leaves the other's
''' unset.
''' </summary>
Public Class MELRADEXJrnlBus
    Implements ZendaTec.ISPIFileJrnlCallback

    ''' <summary>
    ''' This single instance is handed out as the ISPIFileJrnlCallback object. It holds no fields,
    ''' so all routing comes from the shared delegates.
    ''' </summary>
    Private Shared _CallbackJrnl As MELRADEXJrnlBus = New MELRADEXJrnlBus()

    Public Shared ReadOnly Property CallbackJrnl As MELRADEXJrnlBus
        Get
            Return _CallbackJrnl
        End Get
    End Property


    Public Delegate Sub ExchangeLockListsDelegate(ByVal LockList As ZendaTec.LockList)
    Public Delegate Function ExecuteRequestDelegate(ByVal Request As ZendaTec.RequestTrace) _
                                                            As DorleTra.MELRADEXExceptionData
    ''' <summary>
    ''' Unlike SPIIOBus.GetServiceStatusDelegate, this one also takes ClientVersionString and
    ''' ClientFlags and returns JrnlServiceStatus, so handlers for the two buses are not
    ''' interchangeable.
    ''' </summary>
    Public Delegate Function GetServiceStatusDelegate(ByVal JobId As Guid, ByVal ProgramType As Integer, _
                                                Byval RequestorMachine as String, _
                                                Byval ClientVersionString As String, _
                                                Byval ClientFlags As Integer) As ZendaTec.JrnlServiceStatus
    Public Delegate Function QueueRequestDelegate(ByVal Request As ZendaTec.RequestMonitor) _
                                                As DorleTra.MELRADEXExceptionData

    Public Delegate Sub CallbackLockListDelegate(ByVal LockList As ZendaTec.LockList)
    ''' <summary>
    ''' This is the only callback delegate here that returns a value. The Boolean from the handler
    ''' goes back to the sender unchanged through CallbackMonitorEvents.
    ''' </summary>
    Public Delegate Function CallbackMonitorEventsDelegate(ByVal ResponseMon As ZendaTec.ResponseMonitorEvents) As Boolean
    Public Delegate Sub CallbackQueryJournalDelegate(ByVal ResponseQuery As ZendaTec.ResponseQueryJournal)
    Public Delegate Sub CallbackResponseDelegate(ByVal ResponseReq As ZendaTec.ResponseToRequest)

    Public Shared Property ptrExchangeLockLists As ExchangeLockListsDelegate
    Public Shared Property ptrExecuteRequest As ExecuteRequestDelegate
    Public Shared Property ptrGetServiceStatus As GetServiceStatusDelegate
    Public Shared Property ptrQueueRequest As QueueRequestDelegate
    Public Shared Property ptrCallbackLockList As CallbackLockListDelegate
    Public Shared Property ptrCallbackMonitorEvents As CallbackMonitorEventsDelegate
    Public Shared Property ptrCallbackQueryJournal As CallbackQueryJournalDelegate
    Public Shared Property ptrCallbackResponse As CallbackResponseDelegate

    ''' <summary>
    ''' Outgoing journal calls pass their arguments to the matching delegate and return its result
    ''' unchanged. A slot left at Nothing makes the call throw NullReferenceException.
    ''' </summary>
    Public Shared Sub ExchangeLockLists(ByVal LockList As ZendaTec.LockList)
        ptrExchangeLockLists.Invoke(LockList)
    End Sub
    Public Shared Function ExecuteRequest(ByVal Request As ZendaTec.RequestTrace) As DorleTra.MELRADEXExceptionData
        Return ptrExecuteRequest.Invoke(Request)
    End Function
    Public Shared Function GetServiceStatus(ByVal JobId As Guid, ByVal ProgramType As Integer, _
                                                Byval RequestorMachine As String, _
                                                Byval ClientVersionString As String, _
                                                Byval ClientFlags As Integer) As ZendaTec.JrnlServiceStatus
        ' All five arguments are passed on in the order they were received.
        Return ptrGetServiceStatus.Invoke(JobId, ProgramType, RequestorMachine, ClientVersionString, ClientFlags)
    End Function
    Public Shared Function QueueRequest(ByVal Request As ZendaTec.RequestMonitor) As DorleTra.MELRADEXExceptionData
        Return ptrQueueRequest.Invoke(Request)
    End Function

    ''' <summary>
    ''' Incoming ISPIFileJrnlCallback calls on the shared instance are routed to the ptrCallback
    ''' delegate with the same name.
    ''' </summary>
    Public Sub CallbackLockList(ByVal LockList As ZendaTec.LockList) Implements ZendaTec.ISPIFileJrnlCallback.CallbackLockList
        ptrCallbackLockList.Invoke(LockList)
    End Sub
    ''' <summary>
    ''' This callback has no WithReply variant in this class; its own Boolean result already goes
    ''' back to the sender.
    ''' </summary>
    Public Function CallbackMonitorEvents(ByVal ResponseMon As ZendaTec.ResponseMonitorEvents) As Boolean Implements ZendaTec.ISPIFileJrnlCallback.CallbackMonitorEvents
        Return ptrCallbackMonitorEvents.Invoke(ResponseMon)
    End Function
    Public Sub CallbackQueryJournal(ByVal ResponseQuery As ZendaTec.ResponseQueryJournal) Implements ZendaTec.ISPIFileJrnlCallback.CallbackQueryJournal
        ptrCallbackQueryJournal.Invoke(ResponseQuery)
    End Sub
    Public Sub CallbackResponse(ByVal ResponseReq As ZendaTec.ResponseToRequest) Implements ZendaTec.ISPIFileJrnlCallback.CallbackResponse
        ptrCallbackResponse.Invoke(ResponseReq)
    End Sub

    ''' <summary>
    ''' As in SPIIOBus, the WithReply forms call the plain callback and always answer Nothing, so a
    ''' sender learns only whether the call threw.
    ''' </summary>
    Function CallbackLockListWithReply(ByVal LockList As LockList) As String Implements ISPIFileJrnlCallback.CallbackLockListWithReply
        CallbackLockList(LockList)
        Return Nothing
    End Function

    Function CallbackQueryJournalWithReply(ByVal ResponseQuery As ResponseQueryJournal) As String Implements ISPIFileJrnlCallback.CallbackQueryJournalWithReply
        CallbackQueryJournal(ResponseQuery)
        Return Nothing
    End Function

    Function CallbackResponseWithReply(ByVal ResponseReq As ResponseToRequest) As String Implements ISPIFileJrnlCallback.CallbackResponseWithReply
        CallbackResponse(ResponseReq)
        Return Nothing
    End Function
End Class
