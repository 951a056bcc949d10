' Connects status traffic to handler code supplied at run time, holding one shared delegate per
' operation and forwarding each call through it. Outgoing requests (subscribe, trace, publish,
' commands, configuration, service status, restart) are Shared methods that invoke their matching
' delegate and hand back its result. Incoming callbacks arrive on an instance that implements
' ISPIStatusCallback and relay to their delegates in the same way. The WithReply callbacks reuse
' the plain ones and return Nothing. All state lives in the Shared delegate fields, so a handler
' must be assigned through its ptr property before its method is first called, because Invoke on
' an unassigned delegate throws NullReferenceException.
Imports DorleTra
Imports ZendaTec


''' <summary>
''' The class only routes calls and holds no logic of its own, so what each operation does depends
''' entirely on the delegate assigned to it at run time.
''' </summary>
Public Class MELRADEXStatusBus
    Implements ISPIStatusCallback
    ''' <summary>
    ''' For Function delegates combined into a multicast chain, Invoke runs every target but returns
    ''' only the last one's result. Earlier MELRADEXExceptionData values are lost.
    ''' </summary>
    Public Delegate Function SubscribeDelegate(ByVal Request As SubscribeRequest) As MELRADEXExceptionData

    Public Delegate Function TraceRequestDelegate(ByVal Request As RequestTrace) As MELRADEXExceptionData

    Public Delegate Function PublishDelegate(ByVal PublisherInfo As PublisherInfo) As MELRADEXExceptionData

    Public Delegate Function SendCommandDelegate(ByVal CommandRequest As CommandRequest) As MELRADEXExceptionData

    Public Delegate Function SendCommandResponseDelegate(ByVal CommandRequest As CommandRequest) As _
        MELRADEXExceptionData

    ''' <summary>
    ''' The five values reach the handler unchanged and in the same order, and its
    ''' StatusServiceStatus is returned to the caller as is.
    ''' </summary>
    Public Delegate Function GetServiceStatusDelegate(ByVal JobId As Guid, ByVal ProgramType As Integer, _
                                                      ByVal RequestorMachine As String, _
                                                      ByVal ClientVersionString As String, _
                                                      ByVal ClientFlags As Integer) As StatusServiceStatus

    Public Delegate Function SendConfigurationDelegate(ByVal Config As String) As MELRADEXExceptionData

    Public Delegate Function GetConfigurationDelegate(ByVal Options As Integer) As String

    Public Delegate Sub RestartServiceDelegate(ByVal AuthKey As String)

    Public Delegate Sub CallbackCommandDelegate(ByVal CommandRequest As CommandRequest, _
                                                ByVal ComServiceId As System.Guid)

    Public Delegate Sub CallbackCommandCompletedDelegate(ByVal CommandRequest As CommandRequest, _
                                                         ByVal ComServiceId As System.Guid)

    Public Delegate Sub CallbackStatusPublisherRequestDelegate(ByVal StatusNeedChangeInfo As PublisherRequest)

    Public Delegate Sub CallbackStatusPackagesDelegate(ByVal StatusPackages() As StatusPackage, _
                                                       ByVal ComServiceId As System.Guid)

    Public Delegate Sub CallbackObjectChangedDelegate(ByVal ObjectChange As ObjectChange, _
                                                      ByVal ComServiceId As System.Guid)

    ''' <summary>
    ''' The only callback whose handler result is passed back to the caller; every other callback
    ''' either returns nothing or returns Nothing.
    ''' </summary>
    Public Delegate Function CallbackLicenseUpdateDelegate(ByVal ServiceLicenses As LicenseUpdate) As LicenseUpdate

    ''' <summary>
    ''' Maps a machine name to a callback object; the bus forwards this lookup and keeps no record
    ''' of what it returns.
    ''' </summary>
    Public Delegate Function GetServiceCallbackDelegate(ByVal MachineName As String) As ISPIStatusCallback


    ''' <summary>
    ''' Built once when the type is initialized and returned unchanged by CallbackStatus. Its
    ''' callbacks read only shared fields, so it behaves the same as any other instance would.
    ''' </summary>
    Private Shared _CallbackStatus As New MELRADEXStatusBus
    ''' <summary>
    ''' The ptr properties read and write these fields without checks or locking. Assigning replaces
    ''' the previous handler instead of adding to it, so several handlers need Delegate.Combine
    ''' before assignment, with the return rule described above. Assigning Nothing clears a handler,
    ''' and the next call to it then fails.
    ''' </summary>
    Private Shared _ptrSubscribe As SubscribeDelegate
    Private Shared _ptrTraceRequest As TraceRequestDelegate
    Private Shared _ptrPublish As PublishDelegate
    Private Shared _ptrSendCommand As SendCommandDelegate
    Private Shared _ptrSendCommandResponse As SendCommandResponseDelegate
    Private Shared _ptrGetServiceStatus As GetServiceStatusDelegate
    Private Shared _ptrSendConfiguration As SendConfigurationDelegate
    Private Shared _ptrGetConfiguration As GetConfigurationDelegate
    Private Shared _ptrRestartService As RestartServiceDelegate
    Private Shared _ptrCallbackCommand As CallbackCommandDelegate
    Private Shared _ptrCallbackCommandCompleted As CallbackCommandCompletedDelegate
    Private Shared _ptrCallbackLicenseUpdate As CallbackLicenseUpdateDelegate
    Private Shared _ptrCallbackObjectChanged As CallbackObjectChangedDelegate
    Private Shared _ptrCallbackStatusPackages As CallbackStatusPackagesDelegate
    Private Shared _ptrCallbackStatusPublisherRequest As CallbackStatusPublisherRequestDelegate

    Private Shared _ptrGetServiceCallback As GetServiceCallbackDelegate

    ''' <summary>
    ''' The key goes to the handler unexamined, so any check on it must be done by the assigned
    ''' handler.
    ''' </summary>
    Public Shared Sub RestartService(ByVal AuthKey As String)
        ptrRestartService.Invoke(AuthKey)
    End Sub

    Public Shared Function GetConfiguration(ByVal Options As Integer) As String
        Return ptrGetConfiguration.Invoke(Options)
    End Function

    ''' <summary>
    ''' Whatever MELRADEXExceptionData the handler returns, Nothing included, reaches the caller
    ''' unchanged; the bus does not inspect it.
    ''' </summary>
    Public Shared Function SendConfiguration(ByVal Config As String) As MELRADEXExceptionData
        Return ptrSendConfiguration.Invoke(Config)
    End Function

    ''' <summary>
    ''' Once the handler returns, the bus is done with the request, since it keeps no copy and no
    ''' pending state.
    ''' </summary>
    Public Shared Function SendCommand(ByVal CommandRequest As CommandRequest) As MELRADEXExceptionData
        Return ptrSendCommand.Invoke(CommandRequest)
    End Function

    ''' <summary>
    ''' Routed through ptrSendCommandResponse, as no delegate is named for completion, so code
    ''' wiring up this path must set that property.
    ''' </summary>
    Public Shared Function SendCommandCompletion(ByVal CommandResponse As CommandRequest) As MELRADEXExceptionData
        Return ptrSendCommandResponse.Invoke(CommandResponse)
    End Function

    Public Shared Function GetServiceStatus(ByVal JobId As System.Guid, _
                                            ByVal ProgramType As Integer, _
                                            ByVal RequestorMachine As String, _
                                            ByVal ClientVersionString As String, _
                                            ByVal ClientFlags As Integer) As StatusServiceStatus

        Return ptrGetServiceStatus.Invoke(JobId, ProgramType, RequestorMachine, ClientVersionString, ClientFlags)
    End Function

    ''' <summary>
    ''' Each forwarding method reads its property at the moment of the call, so replacing a handler
    ''' affects later calls without re-registering anything.
    ''' </summary>
    Public Shared Function Subscribe(ByVal Request As SubscribeRequest) As MELRADEXExceptionData
        Return ptrSubscribe.Invoke(Request)
    End Function


    ''' <summary>
    ''' Like every outgoing operation, this has no fallback if the handler throws; the exception
    ''' reaches the caller directly.
    ''' </summary>
    Public Shared Function TraceRequest(ByVal Request As RequestTrace) As MELRADEXExceptionData
        Return ptrTraceRequest.Invoke(Request)
    End Function

    Public Shared Function Publish(ByVal PublisherInfo As PublisherInfo) As MELRADEXExceptionData
        Return ptrPublish.Invoke(PublisherInfo)
    End Function

    ''' <summary>
    ''' Gives callers the shared instance to register as an ISPIStatusCallback target, so incoming
    ''' calls reach the shared delegates.
    ''' </summary>
    Public Shared ReadOnly Property CallbackStatus() As MELRADEXStatusBus
        Get
            Return _CallbackStatus
        End Get
    End Property

    ''' <summary>
    ''' Each ptr property wraps one private field with no added behavior. Reading one returns the
    ''' current delegate, which a caller can save and restore or combine with its own before
    ''' assigning it back.
    ''' </summary>
    Public Shared Property ptrSubscribe() As SubscribeDelegate
        Get
            Return _ptrSubscribe
        End Get
        Set(ByVal value As SubscribeDelegate)
            _ptrSubscribe = value
        End Set
    End Property

    Public Shared Property ptrTraceRequest() As TraceRequestDelegate
        Get
            Return _ptrTraceRequest
        End Get
        Set(ByVal value As TraceRequestDelegate)
            _ptrTraceRequest = value
        End Set
    End Property

    Public Shared Property ptrPublish() As PublishDelegate
        Get
            Return _ptrPublish
        End Get
        Set(ByVal value As PublishDelegate)
            _ptrPublish = value
        End Set
    End Property

    Public Shared Property ptrSendCommand() As SendCommandDelegate
        Get
            Return _ptrSendCommand
        End Get
        Set(ByVal value As SendCommandDelegate)
            _ptrSendCommand = value
        End Set
    End Property

    Public Shared Property ptrSendCommandResponse() As SendCommandResponseDelegate
        Get
            Return _ptrSendCommandResponse
        End Get
        Set(ByVal value As SendCommandResponseDelegate)
            _ptrSendCommandResponse = value
        End Set
    End Property

    Public Shared Property ptrGetServiceStatus() As GetServiceStatusDelegate
        Get
            Return _ptrGetServiceStatus
        End Get
        Set(ByVal value As GetServiceStatusDelegate)
            _ptrGetServiceStatus = value
        End Set
    End Property

    Public Shared Property ptrSendConfiguration() As SendConfigurationDelegate
        Get
            Return _ptrSendConfiguration
        End Get
        Set(ByVal value As SendConfigurationDelegate)
            _ptrSendConfiguration = value
        End Set
    End Property

    Public Shared Property ptrGetConfiguration() As GetConfigurationDelegate
        Get
            Return _ptrGetConfiguration
        End Get
        Set(ByVal value As GetConfigurationDelegate)
            _ptrGetConfiguration = value
        End Set
    End Property

    Public Shared Property ptrRestartService() As RestartServiceDelegate
        Get
            Return _ptrRestartService
        End Get
        Set(ByVal value As RestartServiceDelegate)
            _ptrRestartService = value
        End Set
    End Property

    Public Shared Property ptrCallbackCommand() As CallbackCommandDelegate
        Get
            Return _ptrCallbackCommand
        End Get
        Set(ByVal value As CallbackCommandDelegate)
            _ptrCallbackCommand = value
        End Set
    End Property

    Public Shared Property ptrCallbackCommandCompleted() As CallbackCommandCompletedDelegate
        Get
            Return _ptrCallbackCommandCompleted
        End Get
        Set(ByVal value As CallbackCommandCompletedDelegate)
            _ptrCallbackCommandCompleted = value
        End Set
    End Property

    ''' <summary>
    ''' Reassigning this while a license update is in progress does not affect that call, since
    ''' Invoke already holds the old delegate.
    ''' </summary>
    Public Shared Property ptrCallbackLicenseUpdate() As CallbackLicenseUpdateDelegate
        Get
            Return _ptrCallbackLicenseUpdate
        End Get
        Set(ByVal value As CallbackLicenseUpdateDelegate)
            _ptrCallbackLicenseUpdate = value
        End Set
    End Property

    Public Shared Property ptrCallbackObjectChanged() As CallbackObjectChangedDelegate
        Get
            Return _ptrCallbackObjectChanged
        End Get
        Set(ByVal value As CallbackObjectChangedDelegate)
            _ptrCallbackObjectChanged = value
        End Set
    End Property

    Public Shared Property ptrCallbackStatusPackages() As CallbackStatusPackagesDelegate
        Get
            Return _ptrCallbackStatusPackages
        End Get
        Set(ByVal value As CallbackStatusPackagesDelegate)
            _ptrCallbackStatusPackages = value
        End Set
    End Property

    Public Shared Property ptrCallbackStatusPublisherRequest() As CallbackStatusPublisherRequestDelegate
        Get
            Return _ptrCallbackStatusPublisherRequest
        End Get
        Set(ByVal value As CallbackStatusPublisherRequestDelegate)
            _ptrCallbackStatusPublisherRequest = value
        End Set
    End Property

    Public Shared Property ptrGetServiceCallback() As GetServiceCallbackDelegate
        Get
            Return _ptrGetServiceCallback
        End Get
        Set(ByVal value As GetServiceCallbackDelegate)
            _ptrGetServiceCallback = value
        End Set
    End Property


    ''' <summary>
    ''' An instance method that still uses shared state: whichever instance the platform calls, the
    ''' same handler runs.
    ''' </summary>
    Public Sub CallbackCommand(ByVal CommandRequest As CommandRequest, _
                               ByVal ComServiceID As Guid) Implements ISPIStatusCallback.CallbackCommand
        ptrCallbackCommand.Invoke(CommandRequest, ComServiceID)
    End Sub

    Public Sub CallbackCommandCompleted(ByVal CommandRequest As CommandRequest, _
                                        ByVal ComServiceID As System.Guid) _
        Implements ISPIStatusCallback.CallbackCommandCompleted
        ptrCallbackCommandCompleted.Invoke(CommandRequest, ComServiceID)
    End Sub

    ''' <summary>
    ''' The LicenseUpdate passed in goes straight to the handler, and the handler's reply is
    ''' returned as is; the bus neither merges nor validates it.
    ''' </summary>
    Public Function CallbackLicenseUpdate(ByVal ServiceLicenses As LicenseUpdate) As LicenseUpdate _
        Implements ISPIStatusCallback.CallbackLicenseUpdate
        Return ptrCallbackLicenseUpdate.Invoke(ServiceLicenses)
    End Function

    Public Sub CallbackObjectChanged(ByVal ObjectChange As ObjectChange, _
                                     ByVal ComServiceID As System.Guid) _
        Implements ISPIStatusCallback.CallbackObjectChanged
        ptrCallbackObjectChanged.Invoke(ObjectChange, ComServiceID)
    End Sub

    ''' <summary>
    ''' The array reference itself is passed on, so the handler sees the caller's array, including
    ''' any changes made to its elements.
    ''' </summary>
    Public Sub CallbackStatusPackages(ByVal StatusPackages() As StatusPackage, _
                                      ByVal ComServiceID As System.Guid) _
        Implements ISPIStatusCallback.CallbackStatusPackages
        ptrCallbackStatusPackages.Invoke(StatusPackages, ComServiceID)
    End Sub

    ''' <summary>
    ''' The argument name suggests the publisher is asked to change, but the bus only relays the
    ''' PublisherRequest; acting on it is up to the handler.
    ''' </summary>
    Public Sub CallbackStatusPublisherRequest(ByVal StatusNeedChangeInfo As PublisherRequest) _
        Implements ISPIStatusCallback.CallbackStatusPublisherRequest
        ptrCallbackStatusPublisherRequest.Invoke(StatusNeedChangeInfo)
    End Sub

    Function MergeConfigCallback(ByVal ConnectionDB As String, ByVal JobDisplayId As String, ByVal Options As Integer) As MELRADEXExceptionData Implements ISPIStatusCallback.MergeConfigCallback
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' temp is never assigned, so the reply is always Nothing. Calling the plain callback on Me
    ''' means this path and the interface's plain path run the same delegate, so both stay in step
    ''' when a handler is replaced.
    ''' </summary>
    Function CallbackCommandCompletedWithReply(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandCompletedWithReply
        Dim temp As String = Nothing
        CallbackCommandCompleted(CommandRequest,ComServiceId)
        Return temp
    End Function

    ''' <summary>
    ''' Any exception from the command handler propagates before the return, so a caller gets either
    ''' an exception or a Nothing reply.
    ''' </summary>
    Function CallbackCommandWithReply(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackCommandWithReply
        Dim temp As String = Nothing
        CallbackCommand(CommandRequest,ComServiceId)

        Return temp

    End Function

    ''' <summary>
    ''' The change notice reaches the same object-changed handler as the plain callback, and no
    ''' reply text is produced.
    ''' </summary>
    Function CallbackObjectChangedWithReply(ByVal ObjectChange As ObjectChange, ByVal ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackObjectChangedWithReply
        Dim temp As String = Nothing
        CallbackObjectChanged(ObjectChange,ComServiceId)
        Return temp
    End Function

    ''' <summary>
    ''' The status packages are passed by reference through both calls, so the handler sees the
    ''' caller's original array.
    ''' </summary>
    Function CallbackStatusPackagesWithReply(ByVal StatusPackages() As StatusPackage, ByVal ComServiceId As Guid) As String Implements ISPIStatusCallback.CallbackStatusPackagesWithReply
        Dim temp As String = Nothing
        CallbackStatusPackages(StatusPackages,ComServiceId)
        Return temp
    End Function

    ''' <summary>
    ''' Returns Nothing once the publisher-request handler finishes, so a caller cannot tell success
    ''' apart from an empty reply.
    ''' </summary>
    Function CallbackStatusPublisherRequestWithReply(ByVal StatusNeedChangeInfo As PublisherRequest) As String Implements ISPIStatusCallback.CallbackStatusPublisherRequestWithReply
        Dim temp As String = Nothing
        CallbackStatusPublisherRequest(StatusNeedChangeInfo)
        Return temp
    End Function

    ''' <summary>
    ''' Nothing is cached, so each call runs the handler again, and a Nothing result from it is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function GetServiceCallback(ByVal MachineName As String) As ISPIStatusCallback
        Dim temp As ISPIStatusCallback = ptrGetServiceCallback.Invoke(MachineName)
        Return temp
    End Function

End Class
