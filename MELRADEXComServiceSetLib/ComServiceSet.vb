Imports DorleTra
Imports MELRADEXComConfigLib
Imports PelneVex.MFTEnums
Imports RalveTec
Imports ZendaTec

''' <summary>
''' The services a client program talks to, one ComServiceItem per computer, over the connections
''' kept in its MELRADEXComConfig. Status packages that the services push to this program's
''' callback object (MELRADEXStatusBus) come out of the StatusPackages event.
''' </summary>
Public Class ComServiceSet
    Implements IDisposable

    Private Const ModuleName As String = "ComServiceSet"
    ''' <summary>The status service's port when a connection's Port is 0.</summary>
    Public Const DefaultStatusPort As Integer = 9502
    ''' <summary>Seconds between ListenForAnnouncements rounds, and between tries of the lost connections.</summary>
    Public Shared AnnouncementSeconds As Integer = 10

    Public Event AgentDiscovered(ServiceItem As ComServiceItem)
    Public Event ConnectionEstablished(ServiceItem As ComServiceItem)
    Public Event ConnectionLost(ServiceItem As ComServiceItem, MELRADEXEx As MELRADEXException, ServiceName As String)
    Public Event ConnectionRecovered(ServiceItem As ComServiceItem, ServiceName As String)
    Public Event StatusPackages(StatusPackages() As StatusPackage, ComServiceId As Guid)

    Friend ReadOnly Common As MELRADEXCommon
    Public ReadOnly Property clsMELRADEXComConfig As MELRADEXComConfig
    Private ReadOnly m_Items As New Dictionary(Of Guid, ComServiceItem)
    Private ReadOnly m_Disposed As New Threading.ManualResetEvent(False)
    Private ReadOnly m_OnStatusPackages As MELRADEXStatusBus.CallbackStatusPackagesDelegate = AddressOf OnStatusPackages

    Public Sub New(Common As MELRADEXCommon, ComConfig As MELRADEXComConfig)
        Me.Common = Common
        clsMELRADEXComConfig = ComConfig
        MELRADEXStatusBus.ptrCallbackStatusPackages = CType([Delegate].Combine(MELRADEXStatusBus.ptrCallbackStatusPackages, m_OnStatusPackages), MELRADEXStatusBus.CallbackStatusPackagesDelegate)
        ' Each lost item that answers again raises ConnectionEstablished as it connects.
        Threading.Tasks.Task.Factory.StartNew(Sub() PollServices(Function(i) i.IsLost, Nothing), Threading.Tasks.TaskCreationOptions.LongRunning)
    End Sub

    Default Public ReadOnly Property Item(ComServiceId As Guid) As ComServiceItem
        Get
            SyncLock m_Items
                Dim Found As ComServiceItem = Nothing
                m_Items.TryGetValue(ComServiceId, Found)
                Return Found
            End SyncLock
        End Get
    End Property

    Private Function Items() As List(Of ComServiceItem)
        SyncLock m_Items
            Return m_Items.Values.ToList()
        End SyncLock
    End Function

    ''' <summary>This machine's service.</summary>
    Public ReadOnly Property LocalServiceItem As ComServiceItem
        Get
            Return FindOrCreateServiceItem(MachineName.LocalMachine.ComputerName)
        End Get
    End Property

    ''' <summary>
    ''' The item for this computer (name compared without case), made when missing. AccessName is
    ''' the name to reach it by when its config has no connection. The item does not connect yet.
    ''' </summary>
    Public Function FindOrCreateServiceItem(ComputerName As String, Optional AccessName As String = "", Optional AgentFlags As AgentConfig_Flags = AgentConfig_Flags.Server) As ComServiceItem
        SyncLock m_Items
            Dim Found As ComServiceItem = m_Items.Values.FirstOrDefault(Function(i) i.ComServerNameUpper = ComputerName.ToUpperInvariant())
            If Found Is Nothing Then
                Found = New ComServiceItem(Me, ComputerName, If(Len(AccessName) = 0, ComputerName, AccessName))
                m_Items.Add(Found.ComServiceId, Found)
            End If
            Return Found
        End SyncLock
    End Function

    Public Sub RemoveComServiceItem(ServiceItem As ComServiceItem)
        If ServiceItem Is Nothing Then Return
        SyncLock m_Items
            m_Items.Remove(ServiceItem.ComServiceId)
        End SyncLock
        ServiceItem.DropConnections(False)
    End Sub

    ''' <summary>
    ''' Asks every service that answers which machines run schedulers
    ''' (GetConfiguration(Schedulers): their names, comma-separated) and returns their items,
    ''' with the answering services whose config has the Scheduler flag.
    ''' </summary>
    Public Function LocateSchedulers() As List(Of ComServiceItem)
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = Common.MELRADEX_RoutinePush(Me.ModuleName & ".LocateSchedulers", -2)
            Dim Schedulers As New List(Of ComServiceItem)
            For Each Service In Items()
                Dim Names As String
                Try
                    Names = Service.StatusGetConfiguration(CommandRequest.GetConfigurationOptions.Schedulers)
                Catch ex As Exception
                    ' A service that does not answer is passed over; its failure goes to the trace.
                    Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
                    Continue For
                End Try
                If (Service.ServiceConfigsFlags And Server_ServiceConfigsFlags.Scheduler) <> 0 AndAlso Not Schedulers.Contains(Service) Then Schedulers.Add(Service)
                For Each Name In If(Names, "").Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim Scheduler = FindOrCreateServiceItem(Name)
                    If Not Schedulers.Contains(Scheduler) Then Schedulers.Add(Scheduler)
                Next
            Next
            Return Schedulers
        Catch ex As Exception
            Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Function

    ''' <summary>
    ''' Runs until Dispose. WS-Discovery announcements do not work under Mono, so each round this
    ''' asks every known service that is not connected (this machine's among them) for its status,
    ''' and raises AgentDiscovered for each that has come online since. One with no config of its
    ''' own counts as auto-discovered.
    ''' </summary>
    Public Sub ListenForAnnouncements()
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = Common.MELRADEX_RoutinePush(Me.ModuleName & ".ListenForAnnouncements", -2)
            FindOrCreateServiceItem(MachineName.LocalMachine.ComputerName)
            PollServices(Function(i) Not i.StatusConnected, Sub(Service)
                                                                 Service.AutoDiscovered = Service.Config Is Nothing
                                                                 RaiseEvent AgentDiscovered(Service)
                                                             End Sub)
        Catch ex As Exception
            Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            Common.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Runs until Dispose: every AnnouncementSeconds asks the chosen services for their status,
    ''' which connects them, and hands each that answers to Answered (when given).
    ''' </summary>
    Private Sub PollServices(Chosen As Func(Of ComServiceItem, Boolean), Answered As Action(Of ComServiceItem))
        Do
            For Each Service In Items().Where(Chosen)
                Try
                    Service.StatusGetServiceStatus()
                    Answered?.Invoke(Service)
                Catch ex As Exception
                    ' A service that does not answer is passed over until the next round; its failure goes to the trace.
                    Common.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
                End Try
            Next
        Loop Until m_Disposed.WaitOne(AnnouncementSeconds * 1000)
    End Sub

    Friend Sub OnConnected(ServiceItem As ComServiceItem, Recovered As Boolean)
        ' A new channel holds no subscription yet, so each connection is an established one.
        If Recovered Then RaiseEvent ConnectionRecovered(ServiceItem, ComServiceItem.StatusServiceName)
        RaiseEvent ConnectionEstablished(ServiceItem)
    End Sub

    Friend Sub OnConnectionLost(ServiceItem As ComServiceItem, MELRADEXEx As MELRADEXException)
        RaiseEvent ConnectionLost(ServiceItem, MELRADEXEx, ComServiceItem.StatusServiceName)
    End Sub

    ''' <summary>Only packages for this set's items are passed on.</summary>
    Private Sub OnStatusPackages(Packages() As StatusPackage, ComServiceId As Guid)
        If Item(ComServiceId) IsNot Nothing Then RaiseEvent StatusPackages(Packages, ComServiceId)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Disposed.Set()
        MELRADEXStatusBus.ptrCallbackStatusPackages = CType([Delegate].Remove(MELRADEXStatusBus.ptrCallbackStatusPackages, m_OnStatusPackages), MELRADEXStatusBus.CallbackStatusPackagesDelegate)
        For Each Service In Items()
            Service.DropConnections(False)
        Next
    End Sub
End Class
