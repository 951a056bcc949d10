#Region "Option Defines"
Option Explicit On
Option Strict On
#End Region

'Interface to MELRADEXFileJrnl service
' Scheduler service keeps track of all scheduled tasks and transfers
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports DorleTra.MELRADEXCommon
Imports System
Imports ProtoBuf.ServiceModel

''' <summary>
''' Service interface to MELRADEXFileJrnl service
''' </summary>
<ServiceContract(Namespace:="http://BravaDor.com/MELRADEXFileJrnl", CallbackContract:=GetType(ISPIFileJrnlCallback))> _
Public Interface ISPIFileJrnl

    'Queue Monitor request returning object with config info. Config objects flow from Client to MonitorDaemon,
    ' MonitorDaemon queues event monitor for file system, and MonitorDaemon returns message body when FS event occurs.
    <OperationContract(), ProtoBehavior()> Function QueueRequest(ByVal Request As RequestMonitor) As DorleTra.MELRADEXExceptionData

    'Return a list of locked JobId's to another Scheduler instance. The other Scheduler instances uses this list to release jobs which are erroneously
    ' marked as in use due to the database 'server disconnecting - restarting, or similar event
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function ExchangeLockListsWithReply(ByVal LockList As LockList) As String
    ''' <summary>
    ''' One-way twin of ExchangeLockListsWithReply. It returns as soon as the list is sent, so the
    ''' sender gets no String back and no fault if the receiver fails.
    ''' </summary>
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub ExchangeLockLists(ByVal LockList As LockList)

    'Generic trace request (equivalent to Scheduler) for InstallShield User Admin to run Jobs manually
    <OperationContract(), ProtoBehavior()> Function ExecuteRequest(ByVal Request As RequestTrace) As DorleTra.MELRADEXExceptionData

    'Status Service Status
    <OperationContract(), ProtoBehavior()> Function GetServiceStatus(ByVal JobId As Guid, ByVal ProgramType As Integer, _
                                                    ByVal RequestorMachine As String, ByVal ClientVersionString As String, _
                                                    ByVal ClientFlags As Integer) As JrnlServiceStatus

End Interface

'Callback allows me to avoid disconecting the java client who is maintaining his
' socket open on one direction based on a security issue with FTP
' So I add the second direction based on each agent having the same job ID
Public Interface ISPIFileJrnlCallback

    'Invoke this method to trigger - JobId, EventType, File, ReleaseKey, CallbackKey, MachineName
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function CallbackMonitorEvents(ByVal ResponseMon As ResponseMonitorEvents) As Boolean

    'Callback client to request file system root folder contents
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub CallbackQueryJournal(ByVal ResponseQuery As ResponseQueryJournal)
    ''' <summary>
    ''' Unlike CallbackMonitorEvents, which exists only as a two-way call returning Boolean, the
    ''' remaining callbacks come in one-way and WithReply pairs. The WithReply form blocks until the
    ''' client returns a String.
    ''' </summary>
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function CallbackQueryJournalWithReply(ByVal ResponseQuery As ResponseQueryJournal) As String

    'Callback client to send responses to requests
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub CallbackResponse(ByVal ResponseReq As ResponseToRequest)
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function CallbackResponseWithReply(ByVal ResponseReq As ResponseToRequest) As String

    'Callback to send lock lists (from a different service's iteration) and receive them back (so both services can update lock from database and do an IsLocked call)
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub CallbackLockList(ByVal LockList As LockList)
    ''' <summary>
    ''' Lock lists travel in both directions, inbound through ExchangeLockLists and back out through
    ''' this callback, both using the same LockList container.
    ''' </summary>
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function CallbackLockListWithReply(ByVal LockList As LockList) As String

End Interface
