#Region "Option Defines"
Option Explicit On
Option Strict On
#End Region

'Interface to the GlueService (between Scheduler & Publisher). FileIOService calls this to execute requests spawned by Publisher.
' Scheduler service communicates with actual MFT tasks and the database
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports DorleTra.MELRADEXCommon
Imports System
Imports ProtoBuf.ServiceModel

''' <summary>
''' Service interface between MFTSchedulerService and MELRADEXHubService service
''' </summary>
<System.ServiceModel.ServiceContract(Namespace:="http://BravaDor.com/MELRADEXHub", CallbackContract:=GetType(ISPIHubCallback))> _
Public Interface ISPIHub

    'MFT API entry points through FileIOService ********
    'Issue generic trace request
    <OperationContract(), ProtoBehavior()> Function TraceRequest(ByVal Request As RequestTrace) As DorleTra.MELRADEXExceptionData

    'Update FileFileSystem item & schedule state (proactive state to Scheduler alerting of future routing actions)
    <OperationContract(), ProtoBehavior()> Function FileStatusRequest(ByVal Request As MFTFileStatusRequest) As DorleTra.MELRADEXExceptionData

    'Update & Notify SQL server of status changes (MFTComRunState, queue state & run times, FileFileSystem state & froutes, progress bar, etc)
    <OperationContract(), ProtoBehavior()> Function UIUpdates(ByVal MFTDBUpdates As MFTDBUpdates) As DorleTra.MELRADEXExceptionData

    'Status service status (return state of status service without connecting)
    <OperationContract(), ProtoBehavior()> Function GetServiceStatus(ByVal JobId As Guid, ByVal ProgramType As Integer, _
                                                    ByVal RequestorMachine As String, ByVal ClientVersionString As String, _
                                                    ByVal ClientFlags As Integer) As StatusServiceStatus

    '*******************************************************************************************************

End Interface

'Callback to avoid sockets being shut down for password-protected FTP destination in some cases
Public Interface ISPIHubCallback

    ''' <summary>
    ''' ISPIHubCallback is named as the CallbackContract of ISPIHub, so it needs no ServiceContract
    ''' attribute of its own. Both forms carry the ComServiceId alongside the package. This one-way
    ''' form returns once sent and gives the service no sign of client failure.
    ''' </summary>
    <OperationContract(IsOneWay:=True), ProtoBehavior()> Sub CallbackStatuses(ByVal FileStatusPkg As MFTFileStatusPkg, ByVal ComServiceId As Guid)
    ''' <summary>
    ''' The two-way form blocks the service until the client returns its String, and client faults
    ''' surface at the service.
    ''' </summary>
    <OperationContract(IsOneWay:=False), ProtoBehavior()> Function CallbackStatusesWithReply(ByVal FileStatusPkg As MFTFileStatusPkg, ByVal ComServiceId As Guid) As String

End Interface
