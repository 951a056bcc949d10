' Window code for picking a scheduler server from the shared server list, editing the connections
' defined for it, and adding, removing or testing servers and connections. Selecting a machine
' loads its connection list, and selecting a connection goes through
' lstListeners_SelectionChanged, which first validates and saves the previous connection through
' SaveNewListenerChange and then records the new one in m_LastAgentConfig, the state most handlers
' share. SetButtonStates enables Save, Cancel and the machine combo from the shared
' configuration's DBHasChanges flag, so the machine combo is locked while changes are pending. The
' connection test runs on a BackgroundWorker and hands its result text back through
' m_TestConnectionMessage. Most methods pair MELRADEX_RoutinePush with MELRADEX_RoutinePop in a
' Finally block, so the pop runs even on Exit Sub or an exception.
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports Telerik.Windows.Controls.Input
Imports PelneVex.MFTEnums
Imports DorleTra
Imports ZendaTec
Imports System.ComponentModel
Imports DraviVex.WPFScreen
Partial Class ServerEdit
    Private Const ModuleName As String = "ServerEdit"

    ''' <summary>
    ''' Declared WithEvents so the DoWork and RunWorkerCompleted handlers below attach through their
    ''' Handles clauses. A new worker is created for each test, and it is set back to Nothing when
    ''' the window closes.
    ''' </summary>
    Dim WithEvents m_TestConnectionThread As BackgroundWorker
    ''' <summary>
    ''' Written by TestAgentConnection on the worker thread and read, then cleared, by
    ''' RunWorkerCompleted on the UI thread.
    ''' </summary>
    Dim m_TestConnectionMessage As String

    ''' <summary>
    ''' Set to the selected server's current connection id when a test starts.
    ''' </summary>
    Dim m_TestAgentConfigId As Guid
    Dim m_ClientConfigFile As String

    ''' <summary>
    ''' The connection currently shown for editing, or Nothing when none is selected. Handlers clear
    ''' it before they change the connection selection, so the selection-changed handler does not
    ''' try to validate and save a connection that is being discarded, deleted or was already saved.
    ''' </summary>
    Dim m_LastAgentConfig As ConnectionConfig = Nothing

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

     ''' <summary>
     ''' Returns the shared global server collection itself. The window sets itself as its
     ''' DataContext, so bindings read this list.
     ''' </summary>
     Public ReadOnly Property Servers As ObjectModel.ObservableCollection(Of SchedulerServiceItem)
         Get
             Return ClientConfigGlobals.g_Servers
         End Get
     End Property
    ''' <summary>
    ''' The getter masks the DiscoverOtherServices bit out of the local service item's flags, so any
    ''' nonzero result reads as True.
    ''' </summary>
    Public Property AutoDiscover As System.Nullable(Of Boolean)
        Get
            Return ClientConfigGlobals.ServiceSet.LocalServiceItem.ServiceConfigsFlags And CInt(Server_ServiceConfigsFlags.DiscoverOtherServices)

        End Get
        Set(ByVal bval As System.Nullable(Of Boolean))
            ' The setter edits the config that FindOrCreateServiceConfig returns for this
            ' computer's name. In a VB If, a Nothing value counts as False, so setting Nothing
            ' clears the bit.
            Dim agentConfig As ServiceConfig
            agentConfig = ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "", AgentConfig_Flags.Source, BindingTypes.GUI_SERVICE, EncryptionTypes.UseDefault, 0, Server_ServiceConfigsFlags.None)
            If bval Then
                agentConfig.Flags = agentConfig.Flags Or Server_ServiceConfigsFlags.DiscoverOtherServices
            Else
                agentConfig.Flags = agentConfig.Flags And Not Server_ServiceConfigsFlags.DiscoverOtherServices
            End If

            SetButtonStates()
        End Set
    End Property

#Region "standard form menu and toolbar code and handlers"


    ''' <summary>
    ''' Asks for confirmation only when Save is enabled. If the user declines, the close is
    ''' cancelled and nothing is discarded.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim myStack As Int32
        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.MainWindow_Closing")

            If HasUnsavedChanges Then
                If (Not g_WPFThemes.DisplayConfirm(MELRADEX_Msg(807) + MELRADEX_Msg(4863), Me)) Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
            ' Unsaved edits are thrown away before closing. A running connection test is then
            ' cancelled and awaited.
            DiscardChanges()
            If m_TestConnectionThread Is Nothing = False Then
                m_TestConnectionThread.CancelAsync()
                While m_TestConnectionThread.IsBusy
                    ' The empty Background-priority invoke lets queued dispatcher work run while
                    ' the UI thread waits. BackgroundWorker reports completion through the UI
                    ' thread, so without this pumping IsBusy might never turn False and the loop
                    ' could spin forever. The completion handler may therefore still show its
                    ' alert during the close.
                    Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                                                                                                        End Sub))
                    cMELRADEX.MELRADEX_Sleep(250)
                End While
                m_TestConnectionThread = Nothing

            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try

    End Sub

    ''' <summary>
    ''' Unsaved state is read from the Save button, which SetButtonStates and
    ''' txtAccessName_TextChanged keep in step with pending edits.
    ''' </summary>
    Private ReadOnly Property HasUnsavedChanges As Boolean
        Get
            Return btnSaveConfig.IsEnabled
        End Get
    End Property

    Private Sub ServerEdit_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim myStack As Int32
        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.ServerEdit_Loaded")

            ' Selecting the first server fires comboMachineName_SelectionChanged, which loads that
            ' server's connections before the bindings and theme are applied.
            LoadSchedulersOntoForm()
            Me.DataContext = Me

            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)
            g_WPFThemes.SetNonRadControlToTheme(lblAccessName)
            g_WPFThemes.SetNonRadControlToTheme(lblListenPort)
            g_WPFThemes.SetNonRadControlToTheme(lblEncryption)

            SetButtonStates()
            ' The label text and the visibility of the stand-alone jobs checkbox depend on the
            ' configured product category. In the BiDirSync case the program id is also checked.
            If ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.SyncEndpoint Then
                lblScheduler.Text = MELRADEX_Msg(6277)
            ElseIf ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.PassivePlan OrElse
              ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.ActivePlan OrElse
              ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.TriggerPoint Then

                lblScheduler.Text = "A SureSync MFT Hub service runs on this machine that will supply status. "
            ElseIf ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.BiDirSync OrElse
              cMELRADEX.MELRADEXProgramId = DorleTra.MELRADEXCommon.MELRADEXProgramIds.WTScheduler Then

                chkIncludeStandAloneJobs.Visibility = Windows.Visibility.Visible
            End If


        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try

    End Sub

    ''' <summary>
    ''' Two product categories open a web help page. All other categories open topic id "2" in the
    ''' help file named by the client configuration.
    ''' </summary>
    Private Sub ShowHelp()
        Dim myStack As Int32
        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.ShowHelp")

            If ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.SyncEndpoint Then
                Process.Start(New ProcessStartInfo("http://help.example/suresync/HelpFile_v7/#endpoint/endpoint_client/communications.htm%3FTocPath%3DEndpoint|Endpoint%2520Client|_____1"))
            Else
                If ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.SyncLockStatus Then
                    Process.Start(New ProcessStartInfo("http://help.example/suresync/HelpFile_v7/#suresync/suresync_add-ons/synclockstatus/synclockstatus_client/connections.htm%3FTocPath%3DSureSync|SureSync%2520Add-ons|SyncLockStatus|SyncLockStatus%2520Client|_____3"))
                Else

                    Dim aKeyword As String = "2"
                    System.Windows.Forms.Help.ShowHelp(Nothing, ClientConfigGlobals.g_ClientConfig.HelpNameSpace, System.Windows.Forms.HelpNavigator.TopicId, aKeyword)
                End If

            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try

    End Sub
    Private Sub CmdHelp_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ShowHelp()

    End Sub
#End Region

    ''' <summary>
    ''' Clears the selection first so that re-selecting index 0 still raises a selection change.
    ''' With an empty server list, nothing stays selected.
    ''' </summary>
    Private Sub LoadSchedulersOntoForm()
        comboMachineName.SelectedIndex = -1
        If Servers.Count > 0 Then
            comboMachineName.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnSaveConfig_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSaveConfig.Click
        Dim myStack As Int32

        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.btnSaveConfig_Click")

            ' A missing machine selection gets an alert and nothing is written. Otherwise the
            ' current connection is validated and the whole configuration database is written,
            ' even when validation had nothing to save.
            If CType(comboMachineName.SelectedItem, SchedulerServiceItem) Is Nothing Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4612), Me)
                Exit Sub
            End If
            SaveNewListenerChange()

            ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.WriteXMLDatabase()
            SetButtonStates()


        Catch ex As MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Me)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try
    End Sub


    ''' <summary>
    ''' Shared by the port and timeout controls, so either change refreshes the button states.
    ''' </summary>
    Private Sub numListenPort_ValueChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.RadRangeBaseValueChangedEventArgs) Handles numListenPort.ValueChanged, numTimeoutSeconds.ValueChanged
        SetButtonStates()
    End Sub

    Private Sub btnCancelOptions_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancelConfig.Click
        Dim myStack As Int32
        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.btnCancelOptions_Click")
            DiscardChanges()
            Me.Close()
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try
    End Sub

  
    ''' <summary>
    ''' m_LastAgentConfig is cleared before the combos are reset, so the resulting selection-changed
    ''' events do not validate or save the edits being discarded. Errors are attached and rethrown
    ''' for the caller to report.
    ''' </summary>
    Private Sub DiscardChanges()
        Dim myStack As Int32
        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.DiscardChanges")
            m_LastAgentConfig = Nothing
            ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.DiscardChanges()
            comboListeners.SelectedIndex = -1
            comboMachineName.SelectedIndex = -1
            SetButtonStates()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try
    End Sub

    ''' <summary>
    ''' Connections can be edited only while a machine is selected. Save and Cancel follow
    ''' DBHasChanges, and the machine combo is enabled only when Save is not, so pending edits must
    ''' be saved or cancelled before switching machines.
    ''' </summary>
    Private Sub SetButtonStates()

        If comboMachineName.SelectedItem Is Nothing = True Then

            stackConnections.IsEnabled = False
        Else
            stackConnections.IsEnabled = True
        End If
        btnSaveConfig.IsEnabled = ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.DBHasChanges
        btnCancelConfig.IsEnabled = btnSaveConfig.IsEnabled
        comboMachineName.IsEnabled = (btnSaveConfig.IsEnabled = False)

    End Sub

    ''' <summary>
    ''' Fills the encryption choices, then selects the first listed connection, or none when the
    ''' list is empty. That selection fires lstListeners_SelectionChanged, which loads the
    ''' connection display.
    ''' </summary>
    Private Sub LoadConfigValuesOntoForm()
        Dim myStack As Int32
        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.LoadConfigValuesOntoForm")


            comboEncryption.ItemsSource = ConnectionConfig.DisplayEncryptionTypes

            If comboListeners.Items.Count > 0 Then
                comboListeners.SelectedIndex = 0
            Else
                comboListeners.SelectedIndex = -1
            End If
            stackConnections.IsEnabled = True
            SetButtonStates()

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try


    End Sub

   
    Private Sub lstListeners_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboListeners.SelectionChanged

        Dim myStack As Int32

        Try

            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.lstListeners_SelectionChanged")

            ' The previous connection is saved before the new one is taken. If that save throws a
            ' validation error, m_LastAgentConfig still holds the previous connection, and the
            ' catch below puts the selection back on it.
            If m_LastAgentConfig Is Nothing = False Then
                SaveNewListenerChange()
            End If
            If comboListeners.SelectedValue Is Nothing = True Then
                m_LastAgentConfig = Nothing
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No connection selected for {0}", comboMachineName.Text), True, True)
                End If

            Else
                ' SelectedValue holds the ConnectionConfig object itself, and the rest of the
                ' window edits through this reference.
                m_LastAgentConfig = comboListeners.SelectedValue
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Selected connection for {0}:", comboMachineName.Text) + vbCrLf + (m_LastAgentConfig.ToString()), True, True)
                End If

            End If
            LoadListenerDisplay()

        Catch ex As MELRADEXException
            ' Validation failures show their message in an alert instead of going to the general
            ' error handler.
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, , , , 400)
            comboListeners.SelectedValue = m_LastAgentConfig
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the connection being edited and writes the configuration if anything changed.
    ''' Invalid input throws MELRADEXException, which callers show as an alert. Nothing is written
    ''' when it throws.
    ''' </summary>
    Private Sub SaveNewListenerChange()
        Dim myStack As Int32
        Dim ServerItem As SchedulerServiceItem

        ' Does nothing when no machine is selected or no connection is being edited. The checks
        ' below exit without writing when the connection belongs to another server's config or
        ' uses the automatic binding.
        ServerItem = comboMachineName.SelectedItem
        If ServerItem Is Nothing = True Then Exit Sub

        If m_LastAgentConfig Is Nothing = False Then
            Try

                myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.SaveNewListenerChange")
                With m_LastAgentConfig

                    If m_LastAgentConfig.ServiceConfigId <> ServerItem.ServiceConfig.ServiceConfigId Then Exit Sub
                  
                    If .BindingType = BindingTypes.GUI_SERVICE_AUTO Then Exit Sub
                    ' The access name is trimmed in place, so a name of only spaces becomes empty
                    ' and is rejected.
                    .AccessName = .AccessName.Trim()
                    If Len(.AccessName) = 0 Then
                        Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5705), 0)
                    End If
                    ' Only net.tcp or WS dual HTTP bindings pass. The automatic binding has
                    ' already returned above.
                    If .IsNetTcp = False AndAlso .IsWSDualHttp = False AndAlso .BindingType <> BindingTypes.GUI_SERVICE_AUTO Then
                        Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5706), 0)
                    End If
                    ' Ports must lie from 0 through 65535. For example, 70000 fails the second
                    ' test and -1 fails the first.
                    If .Port < 0 Then
                        Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5707), 0)
                    End If
                    If .Port > 65535 Then
                        Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5744) + MELRADEX_Msg(5745), 0)

                    End If
                    ' The comparison ignores case: "." and "localhost" in any case are
                    ' replaced by this computer's name.
                    If .AccessName = "." OrElse String.Equals(.AccessName, "LOCALHOST", StringComparison.OrdinalIgnoreCase) Then
                        .AccessName = MachineName.LocalMachine.ComputerName
                    End If

                    Try
                        ' The URI object is built only to check that the access name and port form
                        ' a valid net.tcp address. A name that Uri cannot parse, such as one
                        ' containing a space, ends up as a validation error.
                        Dim aURI As New Uri(String.Format("net.tcp://{0}:{1}", .AccessName, .Port))
                    Catch ex As Exception
                        Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5747), 0)
                    End Try

                    ' For a non-imported GUI_SERVICE connection to a remote machine, when
                    ' cMELRADEX.IsSureSync7 is set, CC gathers the server's other non-imported
                    ' GUI_SERVICE connections. If any exist, the user gets a warning only, and the
                    ' save goes on.
                    If cMELRADEX.IsSureSync7 AndAlso m_LastAgentConfig.BindingType = BindingTypes.GUI_SERVICE AndAlso
                                ServerItem.ComService.MachineName.ComputerNameUpper <> MachineName.LocalMachine.ComputerNameUpper AndAlso
                                (.Flags And AgentConfig_Flags.IsImport) = 0 Then

                        Dim CC = From config As ConnectionConfig In ServerItem.ServiceConfig.DestinationConfigs Where
                                  (config.BindingType = BindingTypes.GUI_SERVICE AndAlso
                                  config.AgentConfigId <> .AgentConfigId AndAlso
                                  (config.Flags And AgentConfig_Flags.IsImport) = 0) Select config

                        If CC.Count > 0 Then

                            g_WPFThemes.DisplayAlert("Defining multiple connections to a destination machine is not generally useful and may degrade performance. ")
                        End If
                    End If

                    ' The duplicate-name check, the flag updates and the write happen only when
                    ' the shared configuration reports pending changes. Otherwise only
                    ' ConnectionStatusChanged runs.
                    If ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.DBHasChanges = True Then

                        ' A non-empty result lists the services that already use this access name,
                        ' and the save is refused with those names in the message.
                        Dim ServicesUsingName As String = ServerItem.ServiceConfig.DuplicateAccessNameUse(.AccessName)
                        If Len(ServicesUsingName) > 0 Then
                            Throw New MELRADEXException(cMELRADEX, String.Format(MELRADEX_Msg(6278), ServicesUsingName) + MELRADEX_Msg(5750) + MELRADEX_Msg(5751), 0)

                        End If

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Saving changed connection for {0}:", comboMachineName.Text) + vbCrLf + (m_LastAgentConfig.ToString()), True, True)
                        End If

                        ' The connection loses its IsUnsaved mark, and the server's config is
                        ' marked as using a custom connection before the database is written.
                        .Flags = .Flags And Not AgentConfig_Flags.IsUnsaved
                        CType(comboMachineName.SelectedItem, SchedulerServiceItem).ServiceConfig.Flags = CType(comboMachineName.SelectedItem, SchedulerServiceItem).ServiceConfig.Flags Or Server_ServiceConfigsFlags.UsingCustomConnection
                        ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.WriteXMLDatabase()
                    End If

                End With

                ' Skipped on the early exits inside the With block, so status is refreshed only
                ' after a validation pass.
                ServerItem.ConnectionStatusChanged()

            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
                Throw
            Finally
                cMELRADEX.MELRADEX_RoutinePop(myStack)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' With no connection, the fields are cleared and the settings group is hidden. An
    ''' automatic-binding connection also hides the group, matching SaveNewListenerChange, which
    ''' never saves those.
    ''' </summary>
    Private Sub LoadListenerDisplay()
        Dim myStack As Int32


        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.LoadListenerDisplay")
            If m_LastAgentConfig Is Nothing Then
                txtAccessName.Text = ""
                numListenPort.Value = 0
                comboEncryption.SelectedValue = Nothing
                grpListnerConfig.Visibility = Windows.Visibility.Collapsed
                Exit Sub
            End If
            If m_LastAgentConfig.BindingType = BindingTypes.GUI_SERVICE_AUTO Then
                grpListnerConfig.Visibility = Windows.Visibility.Collapsed
            Else
                grpListnerConfig.Visibility = Windows.Visibility.Visible
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try

    End Sub

    Private Sub btnConfigAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnConfigAdd.Click
        Dim myStack As Int32
        Dim aAgentConfig As ConnectionConfig
        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.btnConfigAdd_Click")
            ' The current connection is validated and saved first. If that throws, no connection
            ' is added and the message is shown.
            SaveNewListenerChange()
            aAgentConfig = CType(comboMachineName.SelectedItem, SchedulerServiceItem).ServiceConfig.AddConnection
            ' Cleared before changing the selection, so the selection handler does not save the
            ' previous connection a second time. The new connection is then set explicitly as the
            ' one being edited.
            m_LastAgentConfig = Nothing

            comboListeners.SelectedItem = aAgentConfig
            m_LastAgentConfig = aAgentConfig
            g_WPFThemes.DisplayAlert(MELRADEX_Msg(5708) + MELRADEX_Msg(5709))
        Catch ex As MELRADEXException
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Me)


        Catch ex As Exception
            MELRADEX_AssertNotify(ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try
    End Sub

    Private Sub btnConfigRemove_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnConfigRemove.Click
        Dim myStack As Int32

        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.btnConfigRemove_Click")

            ' The removal uses m_LastAgentConfig's id, the connection the selection handler
            ' recorded, after the user confirms.
            If comboListeners.SelectedValue Is Nothing = True Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4616), Me)
                Exit Sub
            End If

            If g_WPFThemes.DisplayConfirm(MELRADEX_Msg(4617) + MELRADEX_Msg(4618), Me, , , , 400, True) = False Then
                Exit Sub
            End If

            CType(comboMachineName.SelectedItem, SchedulerServiceItem).ServiceConfig.DeleteConnection(m_LastAgentConfig.AgentConfigId)
            ' Cleared before the combo is reset, so the resulting selection change does not try to
            ' save the deleted connection.
            m_LastAgentConfig = Nothing

            comboListeners.SelectedIndex = -1
            comboListeners.SelectedValue = Nothing

        Catch ex As MELRADEXException
            g_WPFThemes.DisplayAlert(ex.Message, Me)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try

    End Sub

   

    ''' <summary>
    ''' Refreshes the button states whenever the encryption choice changes.
    ''' </summary>
    Private Sub comboEncryption_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboEncryption.SelectionChanged

        Dim myStack As Int32

        Try

            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.comboEncryption_SelectionChanged")
            SetButtonStates()

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try
    End Sub

    Private Sub comboMachineName_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboMachineName.SelectionChanged

        Dim myStack As Int32

        Try

            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.comboMachineName_SelectionChanged")
            ' The previous connection is dropped without saving. SaveNewListenerChange would
            ' refuse it anyway, because its service config no longer matches the selected machine.
            m_LastAgentConfig = Nothing
            If comboMachineName.SelectedIndex = -1 Then
                stackConnections.IsEnabled = False
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("No machine selected.", True, True)
                End If

            Else
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Selecting {0}", comboMachineName.Text), True, True)
                End If
                LoadConfigValuesOntoForm()

            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try
    End Sub

    ''' <summary>
    ''' The machine selection is cleared first. The add dialog returns the machine name, and an
    ''' empty result means the user cancelled.
    ''' </summary>
    Private Sub btnNewServer_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnNewServer.Click
        Dim myStack As Int32

        Try

            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.btnNewServer_Click")

            comboMachineName.SelectedIndex = -1

            Dim NewServerWin As New ServerAddForm
            NewServerWin.Owner = Me
            NewServerWin.Icon = Me.Icon

            Dim mName As String = ""
            Dim ScriptingMachineName As String = NewServerWin.AddNewServer(mName)

            If Len(ScriptingMachineName) = 0 Then
                Exit Sub
            End If

            ' The two flags are OR'd in again after the call, so the returned config carries them
            ' whether it was found or created.
            Dim myAgentConfig As ServiceConfig = ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.FindOrCreateServiceConfig(ScriptingMachineName, mName, AgentConfig_Flags.Source, BindingTypes.GUI_SERVICE, EncryptionTypes.UseDefault, 0, Server_ServiceConfigsFlags.UsingCustomConnection)
            myAgentConfig.Flags = myAgentConfig.Flags Or Server_ServiceConfigsFlags.UsingCustomConnection
            myAgentConfig.Flags = myAgentConfig.Flags Or Server_ServiceConfigsFlags.UsesCOM

            ' The server list is reloaded, and the new server is then selected by a
            ' case-insensitive match on computer name. If no match is found, nothing is selected.
            ClientConfigGlobals.g_ClientConfig.LoadServersList()


            For ServerCount As Int32 = 0 To comboMachineName.Items.Count - 1
                If CType(comboMachineName.Items(ServerCount), SchedulerServiceItem).ServiceConfig.ComputerName.ToUpperInvariant = myAgentConfig.ComputerName.ToUpperInvariant Then
                    comboMachineName.SelectedIndex = ServerCount
                    Exit For
                End If
            Next
            SetButtonStates()

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
            BusyIndicator.IsBusy = False
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try


    End Sub

    ''' <summary>
    ''' Pending changes are validated and written first, so the test uses the saved connection
    ''' settings. A validation error goes to the general error handler and no test starts.
    ''' </summary>
    Private Sub btnTestConnection_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnTestConnection.Click

        Dim myStack As Int32

        Try

            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.btnTestConnection_Click")

            If ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.DBHasChanges Then

                SaveNewListenerChange()
                ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.WriteXMLDatabase()
                SetButtonStates()
            End If

            With CType(comboMachineName.SelectedItem, SchedulerServiceItem)
                BusyIndicator.BusyContent = String.Format(MELRADEX_Msg(4619), .ComService.DisplayName())
                ' The busy indicator is shown on the UI thread before the worker starts. The
                ' selected server item is passed as the worker's argument.
                BusyIndicator.IsBusy = True
                m_TestAgentConfigId = .ServiceConfig.CurConnAgentConfigId
                m_TestConnectionThread = New BackgroundWorker
                m_TestConnectionThread.WorkerSupportsCancellation = True
                m_TestConnectionThread.RunWorkerAsync(comboMachineName.SelectedItem)
            End With


        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try

    End Sub

    ''' <summary>
    ''' Needs a selected server and a confirmation. The server is then removed from the shared list,
    ''' from the service set and from the configuration, and SetButtonStates refreshes Save and
    ''' Cancel afterwards.
    ''' </summary>
    Private Sub btnDeleteServer_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDeleteServer.Click

        Dim myStack As Int32, SchedulerService As SchedulerServiceItem

        Try

            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.btnDeleteServer_Click")

            SchedulerService = comboMachineName.SelectedItem
            If SchedulerService Is Nothing = True Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(2170), Me)
                comboMachineName.Focus()
                Exit Sub
            End If

            If g_WPFThemes.DisplayConfirm(String.Format(MELRADEX_Msg(6279), SchedulerService.DisplayName) + MELRADEX_Msg(4618), Me, , , , 400, True) = False Then
                Exit Sub
            End If

            g_Servers.Remove(SchedulerService)
            ClientConfigGlobals.ServiceSet.RemoveComServiceItem(SchedulerService.ComService)
            ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.DeleteServiceConfig(SchedulerService.ServiceConfig.ServiceConfigId)
            comboMachineName.SelectedIndex = -1
            SetButtonStates()
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. TestAgentConnection handles its own errors, and any exception
    ''' that still escapes is only sent to DebugNotify, so the completion handler shows whatever
    ''' message was set by then.
    ''' </summary>
    Private Sub m_TestConnectionThread_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_TestConnectionThread.DoWork
        ' BusyIndicator.IsBusy must be set to true on main thread or cannot
        '  be successful.
        Try
            If e.Argument Is Nothing Then Exit Sub
            Dim ServerItem As SchedulerServiceItem = e.Argument
            TestAgentConnection(ServerItem)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Runs on the UI thread after the worker ends, whether it finished or was cancelled. It hides
    ''' the busy indicator, shows the message and clears it for the next test.
    ''' </summary>
    Private Sub m_TestConnectionThread_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_TestConnectionThread.RunWorkerCompleted

        BusyIndicator.IsBusy = False
        g_WPFThemes.DisplayAlert(m_TestConnectionMessage, Me)
        m_TestConnectionMessage = ""

    End Sub

    ''' <summary>
    ''' Queries the service status first and stops with a failure message if that throws. Otherwise
    ''' it sends a Ping command and appends whether it succeeded.
    ''' </summary>
    Private Sub TestAgentConnection(ServerItem As SchedulerServiceItem)
        Dim MEService As ComServiceItem = Nothing

        Dim NeedsTerminate As Boolean, myStack As Int32, MELRADEXEx As MELRADEXException = Nothing, myServerName As String, DropConnections As Boolean
        Try
            myStack = cMELRADEX.MELRADEX_RoutinePush("ServerEdit.TestAgentConnection")
            m_TestConnectionMessage = ""

            MEService = ServerItem.ComService
            With MEService
                Try
                    ' Records whether the service was already connected before the test. The
                    ' Finally block uses this to drop only the connections this test opened.
                    NeedsTerminate = .StatusConnected
                    .StatusGetServiceStatus()
                Catch ex As Exception
                    MELRADEXEx = New MELRADEXException(cMELRADEX, ex)
                End Try
            End With
            ' A status failure ends the test here, and the message is built from the failure text
            ' plus the exception's message.
            If MELRADEXEx Is Nothing = False Then
                m_TestConnectionMessage = String.Format(MELRADEX_Msg(4578), MEService.DisplayName()) + MELRADEX_Msg(4624)
                If MELRADEXEx Is Nothing = False Then

                    m_TestConnectionMessage += vbCrLf + MELRADEXException.MELRADEX_ExceptionMessage(MELRADEXEx)
                End If

                Exit Sub
            End If

            MELRADEXEx = Nothing

            m_TestConnectionMessage = String.Format(MELRADEX_Msg(5374), MEService.DisplayName())
            ' Cancellation, as from closing the window, is checked between the status query and
            ' the ping, so the ping is skipped once cancellation is requested.
            If m_TestConnectionThread.CancellationPending Then
                m_TestConnectionMessage += vbCrLf + MELRADEX_Msg(4625)
                Exit Sub
            End If

            Dim CommandReq As New CommandRequest
            CommandReq.CommandType = CommandRequest.CommandTypes.Ping

            Try
                MEService.StatusSendCommand(CommandReq)
            Catch ex As Exception
                MELRADEXEx = New MELRADEXException(cMELRADEX, ex)
            End Try
            ' Whether the ping threw selects which of two messages is appended to the status line.
            If MELRADEXEx Is Nothing = False Then
                m_TestConnectionMessage += vbCrLf + MELRADEX_Msg(5375)
            Else
                m_TestConnectionMessage += vbCrLf + MELRADEX_Msg(5376)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            ' The fallback server name is used when no server item was passed. Otherwise the
            ' machine's computer name goes into the error message.
            myServerName = MELRADEX_Msg(4626)
            If ServerItem Is Nothing = False Then
                myServerName = ServerItem.ComService().MachineName.ComputerName()
            End If
            m_TestConnectionMessage = MELRADEX_Msg(2196, myServerName) + MELRADEX_Msg(2197) + cMELRADEX.MELRADEXErr_Description
        Finally
            Try
                ' Connections are dropped only for a remote service that was not connected before
                ' the test, so a connection already in use is left alone. Errors while dropping
                ' are swallowed, so the routine pop still runs.
                If MEService Is Nothing = False AndAlso MEService Is ClientConfigGlobals.ServiceSet.LocalServiceItem = False AndAlso NeedsTerminate = False Then

                    MEService.DropConnections(DropConnections)
                End If
            Catch ex As Exception
            End Try
            cMELRADEX.MELRADEX_RoutinePop(myStack)
        End Try

    End Sub
    ''' <summary>
    ''' Both checkboxes share this handler to refresh the button states.
    ''' </summary>
    Private Sub chkScheduler_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkScheduler.Click, chkIncludeStandAloneJobs.Click
        SetButtonStates()
    End Sub

    ''' <summary>
    ''' After SetButtonStates, Save and Cancel are forced on because the text changed. In the last
    ''' line, the second "=" is a comparison, so the machine combo gets False and is locked while
    ''' the edit is pending.
    ''' </summary>
    Private Sub txtAccessName_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtAccessName.TextChanged
        SetButtonStates()
        btnSaveConfig.IsEnabled = True
        btnCancelConfig.IsEnabled = True
        comboMachineName.IsEnabled = btnSaveConfig.IsEnabled = False

    End Sub

    ''' <summary>
    ''' FitOntoScreen is given the window and the resize details each time the size changes.
    ''' </summary>
    Private Sub ServerEdit_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        FitOntoScreen(Me, e)
    End Sub
End Class
