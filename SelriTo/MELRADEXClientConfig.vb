Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports System.Windows.Media
Imports System.Windows.Threading
Imports DorleTra
Imports DraviVex
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib

''' <summary>
''' The objects the client program shares with these dialogs; MELRADEXClientConfig.New sets them to the program's own.
''' </summary>
Friend Module ClientConfigGlobals
    Friend g_Servers As ObservableCollection(Of SchedulerServiceItem)
    Friend ServiceSet As ComServiceSet
    Friend g_ClientConfig As MELRADEXClientConfig
    Friend g_WPFThemes As WPFTheme
End Module

Public Class BalloonTip
    Public Enum TipTypes
        Action
        Warning
    End Enum
End Class

''' <summary>
''' A client program's connection settings: its server list, the server connections dialog and the tray balloons.
''' </summary>
Public Class MELRADEXClientConfig
    Private Const ModuleName As String = "MELRADEXClientConfig"
    Private m_NotifyIcon As NotifyIcon
    Private m_Dispatcher As Dispatcher

    Public Property ClientAppIcon As ImageSource

    ''' <summary>The program's compiled help file, next to the program.</summary>
    Public ReadOnly Property HelpNameSpace As String
        Get
            Return IO.Path.ChangeExtension(Reflection.Assembly.GetEntryAssembly().Location, ".chm")
        End Get
    End Property

    ''' <summary>The program's objects become the ones the dialogs here use, so both see the same server list and service set.</summary>
    Public Sub New(ByVal Common As MELRADEXCommon, ByVal ServiceSet As ComServiceSet, ByVal Themes As WPFTheme, ByVal Servers As ObservableCollection(Of SchedulerServiceItem),
                   ByVal NotifyIcon As NotifyIcon, ByVal Dispatcher As Dispatcher, ByVal ClientAppIcon As ImageSource)
        cMELRADEX = Common
        ClientConfigGlobals.ServiceSet = ServiceSet
        g_WPFThemes = Themes
        g_Servers = Servers
        g_ClientConfig = Me
        m_NotifyIcon = NotifyIcon
        m_Dispatcher = Dispatcher
        Me.ClientAppIcon = ClientAppIcon
    End Sub

    Public Sub ConfigureConnections()
        Dim Editor As New ServerEdit
        Editor.Icon = ClientAppIcon
        Editor.ShowDialog()
    End Sub

    ''' <summary>
    ''' Rebuilds g_Servers from configured services that have a scheduler. Existing entries are
    ''' reused, so their state is kept.
    ''' </summary>
    Public Sub LoadServersList()

      Dim MELRADEX_Routine As Integer

      Try
        MELRADEX_Routine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & "LoadServersList", -2)

        '  Make servers list from configured components
        Dim MyServersList As List(Of SchedulerServiceItem) = New List(Of SchedulerServiceItem)

        Dim ServiceConfigList As List(Of MELRADEXComConfigLib.ServiceConfig) = ServiceSet.clsMELRADEXComConfig.ServiceConfigList

        For Each config As ServiceConfig In ServiceConfigList
          If config.HasScheduler Then
            ' Look for existing configured service in SchedulerServiceItem List .Component.ComServerName
            Dim bAdd As Boolean = False
            SyncLock g_Servers
            For Each Scheduler As SchedulerServiceItem In g_Servers
              ' Matches on upper-case computer name, so names differing only in case map to one
              ' entry.
              If Scheduler.ComService.ComServerNameUpper = config.ComputerName.ToUpperInvariant() Then
                MyServersList.Add(Scheduler)
                bAdd = True
                Exit For
              End If
            Next
            End SyncLock
            '  If not in list then add to list as untested
            If bAdd = False Then
              Dim Scheduler As SchedulerServiceItem
              Dim Service As ComServiceItem = ServiceSet.FindOrCreateServiceItem(config.ComputerName, "", PelneVex.MFTEnums.AgentConfig_Flags.Server)
              Scheduler = New SchedulerServiceItem(config, Service)
              MyServersList.Add(Scheduler)
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Adding Scheduler: " & Scheduler.ToString, True, True)
            End If
          End If
        Next

        MyServersList.Sort()

        g_Servers.Clear()
        For Each scheduler As SchedulerServiceItem In MyServersList
          g_Servers.Add(scheduler)
        Next

        ServiceSet.clsMELRADEXComConfig.WriteXMLDatabase()
      Catch ex As Exception
        MELRADEX_AssertErrAttach(ex)
        ' Logged here and then rethrown, so AppInit notifies the user and returns False.
        Throw
      Finally
        cMELRADEX.MELRADEX_RoutinePop(MELRADEX_Routine)
      End Try
    End Sub

    ''' <summary>Shows a tray balloon for Seconds; from another thread it is shown on the program's dispatcher.</summary>
    Public Sub DisplayBalloonTip(ByVal Text As String, ByVal Seconds As Integer, ByVal Title As String, ByVal Icon As ToolTipIcon, Optional ByVal TipType As BalloonTip.TipTypes = BalloonTip.TipTypes.Action)
        If Not m_Dispatcher.CheckAccess() Then
            m_Dispatcher.BeginInvoke(Sub() DisplayBalloonTip(Text, Seconds, Title, Icon, TipType))
            Exit Sub
        End If
        m_NotifyIcon.ShowBalloonTip(Seconds * 1000, Title, Text, Icon)
    End Sub
End Class
