' Modal dialog that either collects one line of text (DisplayPrompt) or asks for OK or OK/Cancel
' (DisplayMessage). Each display method sets the title, owner, maximum height, width, icon and
' button captions, then blocks in ShowDialog and reads DialogResult once it returns. Only the OK
' handler sets DialogResult to True, so any other way of closing counts as a refusal. The theme
' passed to the constructor is applied when the window initializes. Each call is wrapped in a
' routine push and pop on the shared common object, and exceptions are logged instead of rethrown.
Imports System.Windows
Imports System.Windows.Media

Public Class DialogWindow
    Const ModuleName As String = "DialogWindow"
    ''' <summary>
    ''' Theme applied to the window and input box by the Initialized handler.
    ''' </summary>
    Private m_WPFTheme As WPFTheme

    Public Function DisplayPrompt(ByVal Message As String, Optional ByVal Owner As Window = Nothing, Optional ByVal IconContent As ImageSource = Nothing, Optional ByVal DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner, Optional ByVal Header As String = Nothing, Optional ByVal Width As Integer = 500, Optional ByVal DefaultValue As String = "") As String
        Dim PopRtn As Integer
        Dim DialogOutcome As String = ""

        Try
            PopRtn = cMELRADEX.MELRADEX_RoutinePush("DialogWindow.DisplayPrompt", -2)

            ' Len treats Nothing and "" alike, so either one falls back to the product name.
            If Len(Header) = 0 Then
                Title = cMELRADEX.ProductName
            Else
                Title = Header
            End If

            ' This sets only the window's owner; the parameter stays Nothing, so the height below
            ' is taken from the primary screen.
            If Owner Is Nothing AndAlso Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing AndAlso Application.Current.MainWindow.IsVisible Then Me.Owner = Application.Current.MainWindow

            If Owner IsNot Nothing Then
                Me.Owner = Owner
                ' Leaves 300 units of the owner's screen free; for example, a 1040-high working
                ' area gives a MaxHeight of 740.
                MaxHeight = (WPFScreen.GetScreenFromElement(Owner).WorkingArea.Height - 300)
            Else
                MaxHeight = (WPFScreen.Primary.WorkingArea.Height - 300)
            End If
            Me.Width = Width

            If IconContent IsNot Nothing Then Icon = IconContent

            WindowStartupLocation = DialogStartupLocation

            txtMessage.Text = Message
            btnNoCancel.Content = MELRADEX_Msg(3)
            btnOKYes.Content = MELRADEX_Msg(6271)
            txtInputArea.Text = DefaultValue
            txtInputArea.Visibility = Windows.Visibility.Visible

            ShowDialog()

            ' Cancel, the close box and an exception all leave DialogResult not True, so the reply
            ' is "".
            If DialogResult.GetValueOrDefault(False) Then
                DialogOutcome = If(txtInputArea.Text, "")
            Else
                DialogOutcome = ""
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)

        Finally
            ' Runs even after an error, so the log always records the prompt together with its
            ' reply, which is "" when it failed.
            cMELRADEX.cMELRADEXLog.InsertMsg("DisplayPrompt: " & Message & vbCrLf & "Reply: " & DialogOutcome, True, True)
            ' Pairs with the push above; if the push itself threw, PopRtn is still 0.
            cMELRADEX.MELRADEX_RoutinePop(PopRtn)

        End Try
        Return DialogOutcome
    End Function

    ''' <summary>
    ''' Shows Message without the input box: OK alone, or OK and Cancel when Confirm. True only when OK closed it.
    ''' </summary>
    Friend Function DisplayMessage(ByVal Message As String, ByVal Owner As Window, ByVal IconContent As ImageSource, ByVal DialogStartupLocation As WindowStartupLocation, ByVal Header As String, ByVal Width As Integer, ByVal Confirm As Boolean, ByVal DefaultToNo As Boolean) As Boolean
        Dim PopRtn As Integer
        Dim DialogOutcome As Boolean = False

        Try
            PopRtn = cMELRADEX.MELRADEX_RoutinePush("DialogWindow.DisplayMessage", -2)

            If Len(Header) = 0 Then
                Title = cMELRADEX.ProductName
            Else
                Title = Header
            End If

            ' Unlike DisplayPrompt, this replaces the parameter, so the main window's screen sets
            ' the height limit.
            If Owner Is Nothing AndAlso Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing AndAlso Application.Current.MainWindow.IsVisible Then Owner = Application.Current.MainWindow

            If Owner IsNot Nothing Then
                Me.Owner = Owner
                MaxHeight = (WPFScreen.GetScreenFromElement(Owner).WorkingArea.Height - 300)
            Else
                MaxHeight = (WPFScreen.Primary.WorkingArea.Height - 300)
            End If
            Me.Width = Width

            If IconContent IsNot Nothing Then Icon = IconContent

            WindowStartupLocation = DialogStartupLocation

            txtMessage.Text = Message
            txtInputArea.Visibility = Windows.Visibility.Collapsed
            btnOKYes.Content = MELRADEX_Msg(6271)
            btnNoCancel.Content = MELRADEX_Msg(3)
            If Confirm Then
                btnNoCancel.Visibility = Windows.Visibility.Visible
            Else
                btnNoCancel.Visibility = Windows.Visibility.Collapsed
            End If
            ' Enter presses whichever button is default; with DefaultToNo it counts as a refusal.
            btnOKYes.IsDefault = Not DefaultToNo
            btnNoCancel.IsDefault = DefaultToNo
            cMELRADEX.cMELRADEXLog.InsertMsg("DisplayMessage: " & Message, True, True)

            ShowDialog()

            ' True only when btnOKYes_Click ran.
            DialogOutcome = DialogResult.GetValueOrDefault(False)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(PopRtn)

        End Try
        Return DialogOutcome
    End Function

    Private Sub btnOKYes_Click(sender As Object, e As RoutedEventArgs) Handles btnOKYes.Click
        DialogResult = True
        Close()
    End Sub

    Private Sub btnNoCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnNoCancel.Click
        ' Closes without setting DialogResult, so the callers read False.
        Close()
    End Sub

    Private Sub DialogWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        m_WPFTheme.SetWindowToTheme(Me)
        m_WPFTheme.SetNonRadControlToTheme(txtInputArea)
    End Sub

    Public Sub New(ByVal WPFTheme As WPFTheme)

        ' The Initialized handler reads m_WPFTheme, so it is assigned before InitializeComponent.
        m_WPFTheme = WPFTheme

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
End Class
