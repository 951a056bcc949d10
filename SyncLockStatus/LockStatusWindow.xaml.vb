' A tray-resident WPF window that shows scheduler servers, active locks and options, taken from
' shared global collections and the machine's service configuration. The constructor sets up
' logging and themes, builds the tray icon and its menu, and runs the application initializer. It
' exits the application if that initializer fails. Closing or minimizing the window only hides it,
' unless the Shared ShutDown flag is set first. Each tray action refreshes the connection users,
' renews the status subscription when needed, and then shows the window on the matching tab.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports SelriTo
Imports MELRADEXComConfigLib
Imports PelneVex.MFTEnums
Imports DraviVex
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports DorleTra
Imports DalvaTix

Public Class LockStatusWindow
    Private Const ModuleName As String = "LockStatusWindow"

#Region "Props"
    Friend WithEvents NotifyIcon As System.Windows.Forms.NotifyIcon
    ''' <summary>
    ''' Context menu for the tray icon. BuildNotifyIcon fills it and attaches it to NotifyIcon.
    ''' </summary>
    Private WithEvents m_NotifyMenu As New System.Windows.Forms.ContextMenuStrip

    ''' <summary>
    ''' Exposes the global server collection so XAML bindings can reach it once the constructor sets
    ''' DataContext to this window.
    ''' </summary>
    Public ReadOnly Property Servers As ObservableCollection(Of SchedulerServiceItem)
        Get
            Return g_Servers
        End Get
    End Property

    Public Property UseAutoDiscover As Boolean
        Get
            ' Each read finds or creates the server config for this machine, keyed by named-pipe
            ' binding and passphrase encryption, so reading the property can also create that
            ' entry.
            Return ServiceSet.clsMELRADEXComConfig.FindOrCreateServiceConfig(Environment.MachineName, "",
                                     AgentConfig_Flags.Server,
                                     BindingTypes.NetNamedPipe, EncryptionTypes.Passphrase, 0, Server_ServiceConfigsFlags.None).DiscoverOtherServices
        End Get
        Set(value As Boolean)
            Dim NewConfig As ServiceConfig
            NewConfig = ServiceSet.clsMELRADEXComConfig.FindOrCreateServiceConfig(Environment.MachineName, "",
                                     AgentConfig_Flags.Server,
                                     BindingTypes.NetNamedPipe, EncryptionTypes.Passphrase, 0, Server_ServiceConfigsFlags.None)
            ' The XML database is written only when the flag really changes, so setting the
            ' current value does no disk write.
            If value <> NewConfig.DiscoverOtherServices Then
                NewConfig.DiscoverOtherServices = value
                ServiceSet.clsMELRADEXComConfig.WriteXMLDatabase()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the global lock list for binding, in the same way as Servers.
    ''' </summary>
    Public ReadOnly Property LockList As ObservableCollection(Of LockStatusRec)
        Get
            Return g_LockList
        End Get
    End Property

    ''' <summary>
    ''' Shared flag read by MainWindow_Closing. Only when it is True does a close go through instead
    ''' of hiding the window to the tray.
    ''' </summary>
    Friend Shared Property ShutDown As Boolean

    ''' <summary>
    ''' Zero means not yet loaded from the registry. The getter then loads it lazily.
    ''' </summary>
    Private _PopUpDisplayTime As Integer
    Public Property PopUpDisplayTime As Integer
        Get
            If _PopUpDisplayTime = 0 Then
                ' Reads the per-user registry value, with 4 when the value is missing. A stored
                ' value below 3, for example 2, is replaced by 4 in memory but not written back.
                _PopUpDisplayTime = CInt(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\BravaDor\SyncLockStatus", "PopUpDisplayTime", 4))
                If _PopUpDisplayTime < 3 Then
                    _PopUpDisplayTime = 4
                End If
            End If
            Return _PopUpDisplayTime
        End Get
        Set(value As Integer)
            ' Zero, negative and unchanged values are ignored. A value of 1 or 2 is kept and
            ' stored as given, because the under-3 clamp only applies when the value is read from
            ' the registry.
            If value = _PopUpDisplayTime OrElse value <= 0 Then Return
            _PopUpDisplayTime = value
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\BravaDor\SyncLockStatus", "PopUpDisplayTime", _PopUpDisplayTime)
        End Set
    End Property

#End Region

#Region "Initialization"

    Public Sub New()
        ' Names the UI thread so it can be told apart in the log output.
        System.Threading.Thread.CurrentThread.Name = "Main Thread"
        cMELRADEX = New MELRADEXCommon("SyncLockStatus", MELRADEXCommon.ProductIds.SyncLockStatus9, MELRADEX_ProductVersion, MELRADEX_AssemblyFileVersion, True, MELRADEXCommon.MELRADEXProgramIds.SyncLockStatus)
        cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
        cMELRADEX.cMELRADEXLog.LogFileNamePrefix = "SyncLockStatus"
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", -2)
            ' The theme object is created before InitializeComponent, but tabStatus only exists
            ' after it, so SetRadTabTheme must come after.
            g_WPFThemes = New WPFTheme(cMELRADEX, Application.Current, "")
            g_LockStatusWindow = Me
            InitializeComponent()
            g_WPFThemes.SetRadTabTheme(tabStatus)
            ' The window starts hidden. It appears only when a tray action shows it.
            Me.Hide()
            ' The tray icon is built before AppInit because AppInit receives NotifyIcon as an
            ' argument.
            BuildNotifyIcon()
            Dim InitctlSync As New SyncLockStatusAppInitialize
            If InitctlSync.AppInit(NotifyIcon, Dispatcher, Icon) Then
                ' If logging is already active after init, the trace toggle is set to checked so
                ' it matches the real log state.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cmdTrace.IsChecked = True
                    cmdTrace.Content = MELRADEX_Msg(5363)
                End If
            Else
                ' If AppInit fails, the rest of setup is skipped, including the taskbar, icon and
                ' DataContext settings, and the program ends as through Shutdown.
                ShutDown = True
                Application.Current.Shutdown()
                Return
            End If
            ' Keeps the window out of the taskbar, so the tray icon is the only way to reach it.
            Me.ShowInTaskbar = False
            Me.NotifyIcon.Visible = True
            Me.DataContext = Me
        Catch ex As System.Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try

    End Sub

    Private Sub LockStatusWindow_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LockStatusWindow_Closed", -2)
            ' The service set is disposed and cleared before the tray icon is removed. Setting it
            ' to Nothing stops later code from using the disposed instance.
            If Not ServiceSet Is Nothing Then
                ServiceSet.Dispose()
                ServiceSet = Nothing
            End If
            If NotifyIcon IsNot Nothing Then
                ' The icon is hidden before Dispose so it does not linger in the notification area
                ' after exit.
                NotifyIcon.Visible = False
                NotifyIcon.Dispose()
            End If
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
            ' cMELRADEX is disposed after RoutinePop, because the pop still uses it. No handler
            ' that pushes a routine can run after this point.
            cMELRADEX.Dispose()
            cMELRADEX = Nothing
        End Try
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MainWindow_Closing", -2)
            ' Without the ShutDown flag, closing is cancelled and the window is hidden, so the
            ' user's close button only sends it back to the tray.
            If Not ShutDown Then
                e.Cancel = True
                Me.Hide()
            Else
                ' On a real shutdown the close waits one second before going on.
                cMELRADEX.MELRADEX_Sleep(1000, False)
            End If
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try

    End Sub

#End Region

#Region "Display Selection"

    Private Sub MenuDisplayServers_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MenuServerItem_Click", -2)
            ' The subscription is renewed only when UpdateConnectionUsers returns True. It then
            ' runs before the window is shown. The other tray handlers follow the same order.
            If UpdateConnectionUsers() Then
                ReSubscribeToStatus()
            End If
            tabServers.IsSelected = True
            Me.Visibility = Visibility.Visible
            Me.WindowState = WindowState.Normal
            Me.Activate()
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try

    End Sub

    Private Sub LockStatusWindow_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LockStatusWindow_Loaded", -2)
            ' The theme is applied when the window loads. The three tab headers then copy
            ' tabStatus's foreground, so they share the themed colour.
            g_WPFThemes.SetWindowToTheme(Me)
            tabLocks.Foreground = tabStatus.Foreground
            tabServers.Foreground = tabStatus.Foreground
            tabOptions.Foreground = tabStatus.Foreground
            g_WPFThemes.SetRadGridviewTheme(gridActiveLocks)
            g_WPFThemes.SetRadGridviewTheme(ServerGridView)
            g_WPFThemes.SetPanelToTheme(panelOptions, Nothing, Nothing, Nothing, True, True, False)
            ' Moves or resizes the window as needed so it fits on a visible screen.
            WPFScreen.FitOntoScreen(Me)
        Catch ex As System.Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try

    End Sub

    Private Sub MainWindow_StateChanged(sender As System.Object, e As System.EventArgs) Handles Me.StateChanged
        ' Minimizing hides the window, and it returns to the tray the same way a close does.
        If Me.WindowState = Windows.WindowState.Minimized Then
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Same refresh-then-show sequence as the servers entry, but it selects the locks tab.
    ''' </summary>
    Private Sub MenuDisplayLocks_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MenuItemLocks_Click", -2)
            If UpdateConnectionUsers() Then
                ReSubscribeToStatus()
            End If
            tabLocks.IsSelected = True
            Me.Visibility = Visibility.Visible
            Me.WindowState = WindowState.Normal
            Me.Activate()
        Catch ex As System.Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence again, selecting the options tab.
    ''' </summary>
    Private Sub MenuDisplayOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MenuItemOptions_Click", -2)
            If UpdateConnectionUsers() Then
                ReSubscribeToStatus()
            End If
            tabOptions.IsSelected = True
            Me.Visibility = Visibility.Visible
            Me.WindowState = WindowState.Normal
            Me.Activate()
        Catch ex As System.Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try
    End Sub

#End Region

#Region "ShutDown"

    ''' <summary>
    ''' Wired both to the cmdShutdown button and, in BuildNotifyIcon, to the tray menu's last item.
    ''' </summary>
    Private Sub MenuShutdown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdShutdown.Click
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MenuItemShutdown_Click", -2)
            ' The flag must be set before Shutdown, because Shutdown closes the window. If the
            ' flag were still False, MainWindow_Closing would cancel that close.
            ShutDown = True
            Application.Current.Shutdown()
        Catch ex As System.Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try
    End Sub

#End Region

#Region "System Tray Icon"

    Private Sub BuildNotifyIcon()
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".BuildNotifyIcon", -2)
            NotifyIcon = New System.Windows.Forms.NotifyIcon
            ' The icon comes from the LockStatusResources resource set embedded in the executing
            ' assembly, found by using the assembly's own name as a prefix.
            Dim rs As New System.Resources.ResourceManager(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".LockStatusResources", System.Reflection.Assembly.GetExecutingAssembly)
            NotifyIcon.Icon = CType(rs.GetObject("SyncLockStatus16"), System.Drawing.Icon)

            ' The menu items are WinForms ToolStrip items, so their handlers are attached with
            ' AddHandler rather than Handles. Items appear in the order servers, locks, options,
            ' shutdown.
            Dim MenuItem As New System.Windows.Forms.ToolStripMenuItem(MELRADEX_Msg(5364))
            MenuItem.ToolTipText = MELRADEX_Msg(5365)
            AddHandler MenuItem.Click, AddressOf MenuDisplayServers_Click
            m_NotifyMenu.Items.Add(MenuItem)

            MenuItem = New System.Windows.Forms.ToolStripMenuItem(MELRADEX_Msg(5366))
            MenuItem.ToolTipText = MELRADEX_Msg(5367)
            AddHandler MenuItem.Click, AddressOf MenuDisplayLocks_Click
            m_NotifyMenu.Items.Add(MenuItem)

            MenuItem = New System.Windows.Forms.ToolStripMenuItem(MELRADEX_Msg(2940))
            MenuItem.ToolTipText = MELRADEX_Msg(5368)
            AddHandler MenuItem.Click, AddressOf MenuDisplayOptions_Click
            m_NotifyMenu.Items.Add(MenuItem)

            MenuItem = New System.Windows.Forms.ToolStripMenuItem(MELRADEX_Msg(5369))
            MenuItem.ToolTipText = MELRADEX_Msg(5370)
            AddHandler MenuItem.Click, AddressOf MenuShutdown_Click
            m_NotifyMenu.Items.Add(MenuItem)

            NotifyIcon.ContextMenuStrip = m_NotifyMenu
            ' Makes the icon visible here already. The constructor sets Visible again after
            ' AppInit succeeds.
            NotifyIcon.Visible = True
        Catch ex As System.Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try

    End Sub
#End Region

#Region "Trace"

    Private Sub TraceButton_Click(sender As Object, e As RoutedEventArgs) Handles cmdTrace.Click
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush( _
                ModuleName & ".TraceButton_Click",
                -2)
            ' The sender is cast to the toggle button. Its new checked state decides whether
            ' logging starts or stops, and the caption is changed to match.
            Dim Butt As RadToggleButton = CType(sender, RadToggleButton)
            If Butt.IsChecked Then
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                Butt.Content = MELRADEX_Msg(5371)
            Else
                cMELRADEX.cMELRADEXLog.LogStop()
                Butt.Content = MELRADEX_Msg(5372)
            End If
        Catch ex As System.Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try
    End Sub

#End Region

#Region "Interactive Tasks"

    ''' <summary>
    ''' A double-click on the tray icon acts like the locks menu entry. It refreshes, renews the
    ''' subscription when needed, and opens the locks tab.
    ''' </summary>
    Private Sub NotifyIcon_DoubleClick(sender As Object, e As System.EventArgs) Handles NotifyIcon.DoubleClick
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".NotifyIcon_DoubleClick", -2)
            If UpdateConnectionUsers() Then
                ReSubscribeToStatus()
            End If
            tabLocks.IsSelected = True
            Me.Visibility = Visibility.Visible
            Me.WindowState = WindowState.Normal
            Me.Activate()
        Catch ex As System.Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try

    End Sub

#End Region

#Region "Help"

    ''' <summary>
    ''' One handler serves both help buttons, and both open the same general help page.
    ''' </summary>
    Private Sub cmdHelpComm_Click(sender As Object, e As RoutedEventArgs) Handles cmdHelpComm.Click, cmdHelpOptions.Click
        Process.Start(New ProcessStartInfo("http://www.vendor.example/suresync/HelpFile_v7/#suresync/suresync_add-ons/synclockstatus/synclockstatus_client/what_is_the_synclockstatus_client.htm%3FTocPath%3DSureSync|SureSync%2520Add-ons|SyncLockStatus|SyncLockStatus%2520Client|_____1"))
    End Sub
    Private Sub ShowHelp()
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ShowHelp", -2)
            ' The page is chosen by the Name of the selected tab. Any tab other than tabServers or
            ' tabOptions, including the locks tab, gets the locks page.
            Select Case CType(tabStatus.SelectedItem, RadTabItem).Name
                Case "tabServers"
                    Process.Start(New ProcessStartInfo("http://www.vendor.example/suresync/HelpFile_v7/#suresync/suresync_add-ons/synclockstatus/synclockstatus_client/connections.htm%3FTocPath%3DSureSync|SureSync%2520Add-ons|SyncLockStatus|SyncLockStatus%2520Client|_____3"))
                Case "tabOptions"
                    Process.Start(New ProcessStartInfo("http://www.vendor.example/suresync/HelpFile_v7/#suresync/suresync_add-ons/synclockstatus/synclockstatus_client/options.htm%3FTocPath%3DSureSync|SureSync%2520Add-ons|SyncLockStatus|SyncLockStatus%2520Client|_____5"))
                Case Else
                    Process.Start(New ProcessStartInfo("http://www.vendor.example/suresync/HelpFile_v7/#suresync/suresync_add-ons/synclockstatus/synclockstatus_client/locks.htm%3FTocPath%3DSureSync|SureSync%2520Add-ons|SyncLockStatus|SyncLockStatus%2520Client|_____4"))
            End Select
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try
    End Sub

    ''' <summary>
    ''' Command handler that defers to ShowHelp, so the page still follows the selected tab.
    ''' </summary>
    Private Sub CmdHelp_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ShowHelp()
    End Sub

#End Region

#Region "Connections"

    Private Sub btnConnections_Click(sender As Object, e As RoutedEventArgs) Handles btnConnections.Click
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".btnConnections_Click", -2)
            g_ClientConfig.ClientAppIcon = Icon
            ' The client config gets this window's icon before its connection dialog runs.
            g_ClientConfig.ConfigureConnections()
            ' After configuration, scheduler discovery runs as a long-running task so the UI
            ' thread is not blocked. ServiceSet is read when the task runs, not when it is queued.
            Task.Factory.StartNew(Sub() ServiceSet.LocateSchedulers(), TaskCreationOptions.LongRunning)
        Catch ex As Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try
    End Sub

#End Region

#Region "UIStuff"

    Private Sub chkDiscover_Click(sender As Object, e As RoutedEventArgs) Handles chkDiscover.Click
        Dim CallID As Integer
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".chkDiscover_Click", -2)
            ' Shows an alert whenever the discovery checkbox is clicked, whether it was checked or
            ' unchecked.
            g_WPFThemes.DisplayAlert(MELRADEX_Msg(5718), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        Catch ex As System.Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try
    End Sub

    Private Sub cmdCkUpdates_Click(sender As Object, e As RoutedEventArgs) Handles cmdCkUpdates.Click
        Dim CallID As Integer
        Dim Msg As String = ""
        Try
            CallID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".btnCkUpdates_Click", -2)
            ' Exit Sub inside Try still runs Finally. Msg is still empty there, so no second alert
            ' is shown, and IsEnabled and the cursor are reset even though they were never
            ' changed.
            If Not My.Computer.Network.IsAvailable Then
                g_WPFThemes.DisplayAlert("You are not currently connected to a network. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If
            ' The window is disabled and shows a wait cursor during the version check. Finally
            ' undoes both whether the check succeeds or throws.
            IsEnabled = False
            Cursor = Cursors.Wait
            Using LatestVersionNumbers As New MELRADEXLicense(cMELRADEX)
                Dim NewVerAvailable As Boolean
                ' The MELRADEXLicense instance is disposed by Using as soon as the report text has
                ' been returned. The result is shown later, in Finally.
                Msg = LatestVersionNumbers.ReportOnLatestVersion(NewVerAvailable, MELRADEX_ProductVersion, False)
            End Using
        Catch ex As Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            ' On failure the exception is logged through AssertErrAttach instead of a critical
            ' box. Msg is replaced with a connection-failure text, so Finally still shows one
            ' alert.
            Msg = "Unable to connect to the BravaDor servers to determine the latest product versions. " & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            ' Only a non-empty message is displayed, so the early no-network exit shows just its
            ' own alert.
            If Msg <> "" Then
                g_WPFThemes.DisplayAlert(Msg, Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            End If
            IsEnabled = True
            Cursor = Cursors.Arrow
            cMELRADEX.MELRADEX_RoutinePop(CallID)
        End Try
    End Sub

#End Region
End Class
