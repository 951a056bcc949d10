Imports DorleTra.MELRADEXCommon
Imports MELRADEXComConfigLib
Imports DraviVex
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports DorleTra

''' <summary>
''' A modal dialog that asks for a computer name and an access name for a new server, rejects
''' unusable input, and returns the accepted pair to its caller. AddNewServer opens the window with
''' ShowDialog and waits; the save handler normalizes and checks both text boxes and, only when
''' every check passes, stores them in the two fields and closes the window. After the dialog
''' returns, AddNewServer reads those fields, so cancelling or closing the window yields empty
''' strings. Each handler pairs a routine push with a pop in Finally, so the pop runs even when an
''' exception is reported.
''' </summary>
Friend Class ServerAddForm
    Const ModuleName As String = "ServerAddForm"

    ''' <summary>
    ''' Set only by btnSaveAdd_Click after all checks pass; staying empty is how a caller of
    ''' AddNewServer tells a cancel from a save.
    ''' </summary>
    Dim m_ServerName As String = ""
    Dim m_AccessName As String = ""
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ServerAddForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Const RoutineName As String = ModuleName & ".ServerAddForm_Loaded"
        Dim lRoutineActive As Integer
        Try
            lRoutineActive = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)
            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

            ' For these three product categories the intro text is replaced; any other category
            ' keeps the text set in the window markup.
            If (ServiceSet.clsMELRADEXComConfig.ProductCategory =
                ProductCategories.FileMonitor OrElse
                ServiceSet.clsMELRADEXComConfig.ProductCategory =
                ProductCategories.FBS3 OrElse
                ServiceSet.clsMELRADEXComConfig.ProductCategory =
                ProductCategories.FBS2
                ) Then
                lblIntro1.Text = "You should only add machines that will be running a SureSync MFT Hub service. These are the machines that are running your jobs and, hence, have job status available. "
            End If

            txtComputerName.Focus()

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lRoutineActive)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the computer name and sets AccessName by reference; ShowDialog blocks until the
    ''' window closes, and both results are empty unless the user saved.
    ''' </summary>
    Function AddNewServer(ByRef AccessName As String) As String
        Const RoutineName As String = ModuleName & ".AddNewServer"
        Dim lRoutineActive As Integer
        AccessName = ""

        Try
            lRoutineActive = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)
            ShowDialog()
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            ' Assigned in Finally, so the caller still receives the fields' current values when
            ' ShowDialog raised an error that was reported.
            AddNewServer = m_ServerName
            AccessName = m_AccessName
            cMELRADEX.MELRADEX_RoutinePop(lRoutineActive)
        End Try
    End Function

    Private Sub btnSaveAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAdd.Click
        Const RoutineName As String = ModuleName & ".btnSaveAdd_Click"
        Dim lRoutineActive As Integer
        Dim bDuplicateComputer As Boolean
        Dim sDuplicateServerName As String

        Try
            lRoutineActive = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

            ' The trimmed text, with any leading UNC prefix removed, is written back into the box,
            ' so the checks and the saved value match what the user sees; for example "  \\SRV01 "
            ' becomes "SRV01".
            txtComputerName.Text = txtComputerName.Text.Trim()

            If txtComputerName.Text.StartsWith("\\") Then
                txtComputerName.Text = txtComputerName.Text.Substring(2)
            End If

            If Len(txtComputerName.Text) = 0 Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4672), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If

            txtAccessName.Text = txtAccessName.Text.Trim()

            ' Determine whether to let them add this particular computer
            bDuplicateComputer = False
            ' Case-insensitive match against the computer name of each server already in
            ' g_Servers, so "srv01" is rejected when "SRV01" is listed.
            For Each Server As SchedulerServiceItem In g_Servers
                If (Server.ComService.MachineName.ComputerName.Equals(txtComputerName.Text, StringComparison.InvariantCultureIgnoreCase)) Then
                    bDuplicateComputer = True
                    Exit For
                End If
            Next

            If bDuplicateComputer Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(6272) & MELRADEX_Msg(6273), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If

            ' A dot suggests a dotted host or address rather than a plain computer name; the user
            ' must confirm, and declining leaves the dialog open for editing.
            If txtComputerName.Text.Contains(".") Then
                If Not g_WPFThemes.DisplayConfirm(
                    MELRADEX_Msg(6274) &
                    MELRADEX_Msg(6275) &
                    MELRADEX_Msg(6276), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                    Exit Sub
                End If
            End If

            ' An empty access name defaults to the computer name, and "." or "localhost" in any
            ' case becomes the local computer name, both before the format check below.
            If Len(txtAccessName.Text) = 0 Then
                txtAccessName.Text = txtComputerName.Text
            End If

            If txtAccessName.Text = "." OrElse txtAccessName.Text.ToUpperInvariant = "LOCALHOST" Then
                txtAccessName.Text = MachineName.LocalMachine.ComputerName
            End If

            ' Validate the accessname is in a valid DNS format.  We cannot bind to a RadWatermarkTextbox, and thus
            ' we cannot use Silverlight validation
            Dim bValidAccessName As Boolean

            bValidAccessName = False
            ' The format check parses a net.tcp address built as host:port; if Uri rejects the
            ' host, the exception is attached quietly rather than shown, the flag stays False, and
            ' the alert below explains the problem.
            Try
                Dim testUri As New Uri(String.Format("net.tcp://{0}:{1}", Me.txtAccessName.Text, 80))
                bValidAccessName = True
            Catch ex As Exception
                cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, Nothing, Nothing, ex, "")
            End Try

            If Not bValidAccessName Then
                g_WPFThemes.DisplayAlert($"Your Access name of '{Me.txtAccessName.Text}' is not in a valid format. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If

            ' And let them add it if it's not a duplicate and is of the correct format.
            Dim pCurConfig As DBAgentConfig = ServiceSet.clsMELRADEXComConfig.CloneConfigDataset

            With pCurConfig
                ' Are we being asked to add a server that is already in the config file?
                Dim bAgentAlreadyInConfig = From s In .ServiceConfigs
                                            Join a In .AgentConfigs On
                                            s.ServiceConfigId Equals a.ServiceConfigId
                                            Where (s.ComputerName.ToUpper <> txtComputerName.Text.ToUpper) AndAlso
                                                  (a.AccessName.ToUpper = txtAccessName.Text.ToUpper)
                                            Select s.ComputerName
                ' FirstOrDefault gives Nothing when there is no match, and Len of Nothing is 0, so
                ' the alert is shown only for a real conflict.
                sDuplicateServerName = bAgentAlreadyInConfig.FirstOrDefault
                If Len(sDuplicateServerName) > 0 Then
                    g_WPFThemes.DisplayAlert($"Your Access name of '{Me.txtAccessName.Text}' is already in use by the computer '{sDuplicateServerName}'. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Sub
                End If
            End With


            ' Reached only when every check passes; Close ends ShowDialog, and AddNewServer then
            ' returns these two values.
            m_ServerName = txtComputerName.Text
            m_AccessName = txtAccessName.Text

            Me.Close()
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lRoutineActive)
        End Try
    End Sub

    ''' <summary>
    ''' Closes without setting the fields, so AddNewServer returns empty strings.
    ''' </summary>
    Private Sub btnCancelAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelAdd.Click
        Const RoutineName As String = ModuleName & ".btnCancelAdd_Click"
        Dim lRoutineActive As Integer

        Try
            lRoutineActive = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)
            Me.Close()
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lRoutineActive)
        End Try
    End Sub

    Private Sub ServerAddForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

    ''' <summary>
    ''' Prefills the access name from the computer name when the access box is empty, applying the
    ''' same trimming and UNC prefix removal as the save handler; a typed access name is never
    ''' overwritten, and errors here go to DebugNotify instead of a critical notice.
    ''' </summary>
    Private Sub txtComputerName_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtComputerName.LostFocus
        Const RoutineName As String = ModuleName & ".txtComputerName_LostFocus"
        Dim lRoutineActive As Integer

        Try
            lRoutineActive = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)
            Dim sComputerName As String = txtComputerName.Text.Trim()
            If sComputerName.StartsWith("\\") Then sComputerName = sComputerName.Substring(2)
            If Len(txtAccessName.Text) = 0 Then txtAccessName.Text = sComputerName
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(lRoutineActive)
        End Try
    End Sub
End Class
