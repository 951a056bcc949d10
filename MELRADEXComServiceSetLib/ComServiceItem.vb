Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXComConfigLib
Imports PelneVex.MFTEnums
Imports RalveTec
Imports ZendaTec

''' <summary>
''' The client of one computer's status service (ISPIStatus) over duplex net.tcp, with a
''' MELRADEXStatusBus as the callback object. It connects on first use and again after a loss;
''' a failed call drops the connection and raises ConnectionLost on the set.
''' </summary>
Public Class ComServiceItem
    Private Const ModuleName As String = "ComServiceItem"
    Friend Const StatusServiceName As String = "MELRADEXStatus"

    Private ReadOnly m_Set As ComServiceSet
    Private ReadOnly m_AccessName As String
    Private m_Factory As DuplexChannelFactory(Of ISPIStatus)
    Private m_Channel As ISPIStatus
    Private m_Lost As Boolean

    Public ReadOnly Property ComServiceId As Guid = Guid.NewGuid
    Public ReadOnly Property ComServerName As String
    Public Property AutoDiscovered As Boolean

    Friend Sub New(ServiceSet As ComServiceSet, ComputerName As String, AccessName As String)
        m_Set = ServiceSet
        ComServerName = ComputerName
        m_AccessName = AccessName
    End Sub

    Public ReadOnly Property ComServerNameUpper As String
        Get
            Return ComServerName.ToUpperInvariant()
        End Get
    End Property

    Public ReadOnly Property MachineName As MachineName
        Get
            Return New MachineName With {.ComputerName = ComServerName}
        End Get
    End Property

    Public Function DisplayName() As String
        Return ComServerName
    End Function

    ''' <summary>This computer's config in the set's configuration, or Nothing.</summary>
    Friend ReadOnly Property Config As ServiceConfig
        Get
            Return m_Set.clsMELRADEXComConfig.ServiceConfigList().FirstOrDefault(Function(s) s.ComputerName.ToUpperInvariant() = ComServerNameUpper)
        End Get
    End Property

    ''' <summary>The flags of this computer's config as they stand now; None without a config.</summary>
    Public ReadOnly Property ServiceConfigsFlags As Server_ServiceConfigsFlags
        Get
            Dim MyConfig = Config
            Return If(MyConfig Is Nothing, Server_ServiceConfigsFlags.None, MyConfig.Flags)
        End Get
    End Property

    ''' <summary>True from a ConnectionLost until the item connects again.</summary>
    Friend ReadOnly Property IsLost As Boolean
        Get
            Return m_Lost
        End Get
    End Property

    Public ReadOnly Property StatusConnected As Boolean
        Get
            Dim Channel = m_Channel
            Return Channel IsNot Nothing AndAlso CType(Channel, ICommunicationObject).State = CommunicationState.Opened
        End Get
    End Property

    ''' <summary>
    ''' The open channel, connecting first when needed: by the config's current net.tcp
    ''' connection (else its first), or by the access name on the default port.
    ''' </summary>
    Private Function StatusChannel() As ISPIStatus
        SyncLock Me
            If StatusConnected Then Return m_Channel
            DropConnections(False)
            Dim MyConfig = Config, Conn As ConnectionConfig = Nothing
            If MyConfig IsNot Nothing Then
                Dim NetTcp = MyConfig.DestinationConfigs.Where(Function(c) c.IsNetTcp).ToList()
                Conn = If(NetTcp.FirstOrDefault(Function(c) c.AgentConfigId = MyConfig.CurConnAgentConfigId), NetTcp.FirstOrDefault())
            End If
            Dim Address = String.Format("net.tcp://{0}:{1}/{2}", If(Conn Is Nothing, m_AccessName, Conn.AccessName),
                                        If(Conn Is Nothing OrElse Conn.Port = 0, ComServiceSet.DefaultStatusPort, Conn.Port), StatusServiceName)
            Dim Binding As New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Integer.MaxValue}
            Binding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
            m_Factory = New DuplexChannelFactory(Of ISPIStatus)(New InstanceContext(New MELRADEXStatusBus), Binding, New EndpointAddress(Address))
            m_Channel = m_Factory.CreateChannel()
            CType(m_Channel, ICommunicationObject).Open()
            AddHandler CType(m_Channel, ICommunicationObject).Faulted, Sub() Lost(New CommunicationException(Address))
            If Conn IsNot Nothing Then MyConfig.CurConnAgentConfigId = Conn.AgentConfigId
            Dim Recovered = m_Lost
            m_Lost = False
            m_Set.OnConnected(Me, Recovered)
            Return m_Channel
        End SyncLock
    End Function

    ''' <summary>Drops the connection and raises ConnectionLost once per loss.</summary>
    Private Sub Lost(ex As Exception)
        DropConnections(False)
        If m_Lost Then Return
        m_Lost = True
        m_Set.OnConnectionLost(Me, New MELRADEXException(m_Set.Common, ex))
    End Sub

    ''' <summary>
    ''' Runs one call. A transport failure drops the connection (ConnectionLost) and is thrown as a
    ''' MELRADEXException; an error the service returns is thrown as one too.
    ''' </summary>
    Private Function StatusCall(Of T)(ServiceCall As Func(Of ISPIStatus, T)) As T
        Dim Result As T
        Try
            Result = ServiceCall(StatusChannel())
        Catch ex As Exception When (TypeOf ex Is CommunicationException AndAlso Not TypeOf ex Is FaultException) OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is Net.Sockets.SocketException
            Lost(ex)
            Throw New MELRADEXException(m_Set.Common, ex)
        End Try
        Dim Reported = TryCast(Result, MELRADEXExceptionData)
        If Reported IsNot Nothing Then Throw Reported.CreateMELRADEXException(m_Set.Common)
        Return Result
    End Function

    ''' <summary>Subscribes this program (ComServiceId, this machine) with the request's details.</summary>
    Public Sub StatusSubscribe(Request As SubscribeRequest)
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = m_Set.Common.MELRADEX_RoutinePush(Me.ModuleName & ".StatusSubscribe", -2)
            Request.ComServiceId = ComServiceId
            Request.SubscriberType = m_Set.Common.MELRADEXProgramId
            If Len(Request.RequestorMachine) = 0 Then Request.RequestorMachine = DorleTra.MachineName.LocalMachine.ComputerName
            StatusCall(Function(c) c.Subscribe(Request))
        Catch ex As Exception
            m_Set.Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Set.Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Sub

    Public Function StatusGetServiceStatus() As StatusServiceStatus
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = m_Set.Common.MELRADEX_RoutinePush(Me.ModuleName & ".StatusGetServiceStatus", -2)
            Return StatusCall(Function(c) c.GetServiceStatus(Guid.Empty, m_Set.Common.MELRADEXProgramId, DorleTra.MachineName.LocalMachine.ComputerName, MELRADEXCommon.MELRADEX_ProductVersion(), 0))
        Catch ex As Exception
            m_Set.Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Set.Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Function

    Public Sub StatusSendCommand(Request As CommandRequest)
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = m_Set.Common.MELRADEX_RoutinePush(Me.ModuleName & ".StatusSendCommand", -2)
            StatusCall(Function(c) c.SendCommand(Request))
        Catch ex As Exception
            m_Set.Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Set.Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Sub

    Friend Function StatusGetConfiguration(Options As CommandRequest.GetConfigurationOptions) As String
        Return StatusCall(Function(c) c.GetConfiguration(Options))
    End Function

    ''' <summary>Closes the connection; with RaiseConnectionLost the set hears of it as a loss.</summary>
    Public Sub DropConnections(Optional RaiseConnectionLost As Boolean = False)
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = m_Set.Common.MELRADEX_RoutinePush(Me.ModuleName & ".DropConnections", -2)
            SyncLock Me
                Dim Channel = CType(m_Channel, ICommunicationObject)
                m_Channel = Nothing
                If Channel IsNot Nothing Then
                    Try
                        If Channel.State = CommunicationState.Opened Then Channel.Close(TimeSpan.FromSeconds(2)) Else Channel.Abort()
                    Catch ex As Exception
                        ' A channel that does not close is aborted; its failure goes to the trace.
                        m_Set.Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
                        Channel.Abort()
                    End Try
                End If
                m_Factory?.Abort()
                m_Factory = Nothing
            End SyncLock
            If RaiseConnectionLost Then Lost(New CommunicationException(ComServerName))
        Catch ex As Exception
            m_Set.Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            m_Set.Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Sub
End Class
