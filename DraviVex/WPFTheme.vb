Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports Telerik.Windows.Controls

''' <summary>
''' The look shared by the program's windows (system colours), and the alerts,
''' confirmations and error notices, shown through DialogWindow.
''' </summary>
Public Class WPFTheme
    Private m_Application As Application

    ''' <summary>MELRADEXCommon becomes this library's shared instance. The look is the system's (the caller names no theme).</summary>
    Public Sub New(ByVal MELRADEXCommon As DorleTra.MELRADEXCommon, ByVal Application As Application, ByVal ThemeName As String)
        cMELRADEX = MELRADEXCommon
        m_Application = Application
    End Sub

    ' Nothing follows the theme's resource, so a change of system colours shows at once; any other value is set as given.
    Private Shared Sub ApplyValue(ByVal Element As FrameworkElement, ByVal Prop As DependencyProperty, ByVal Value As Object, ByVal ThemeKey As Object)
        If Value Is Nothing Then Element.SetResourceReference(Prop, ThemeKey) Else Element.SetValue(Prop, Value)
    End Sub

    Public Sub SetWindowToTheme(ByVal Window As Window)
        ApplyValue(Window, Control.BackgroundProperty, Nothing, SystemColors.ControlBrushKey)
        ApplyValue(Window, Control.ForegroundProperty, Nothing, SystemColors.ControlTextBrushKey)
    End Sub

    ''' <summary>Text boxes take the window colours, other controls keep their background and take the control text colour.</summary>
    Public Sub SetNonRadControlToTheme(ByVal Control As Control)
        If TypeOf Control Is Primitives.TextBoxBase Then
            ApplyValue(Control, Control.BackgroundProperty, Nothing, SystemColors.WindowBrushKey)
            ApplyValue(Control, Control.ForegroundProperty, Nothing, SystemColors.WindowTextBrushKey)
        Else
            ApplyValue(Control, Control.ForegroundProperty, Nothing, SystemColors.ControlTextBrushKey)
        End If
    End Sub

    Public Sub SetRadTabTheme(ByVal Tab As RadTabControl)
        ApplyValue(Tab, Control.BackgroundProperty, Nothing, SystemColors.ControlBrushKey)
        ApplyValue(Tab, Control.ForegroundProperty, Nothing, SystemColors.ControlTextBrushKey)
    End Sub

    Public Sub SetRadGridviewTheme(ByVal Grid As RadGridView)
        ApplyValue(Grid, Control.BackgroundProperty, Nothing, SystemColors.WindowBrushKey)
        ApplyValue(Grid, Control.ForegroundProperty, Nothing, SystemColors.WindowTextBrushKey)
        ApplyValue(Grid, DataGrid.AlternatingRowBackgroundProperty, Nothing, SystemColors.ControlLightBrushKey)
    End Sub

    ''' <summary>
    ''' Each Apply flag sets the panel's background, its text colour or its font (both inherited by its children) to the
    ''' value given, or to the theme's when that value is Nothing.
    ''' </summary>
    Public Sub SetPanelToTheme(ByVal Panel As Panel, Optional ByVal Background As Brush = Nothing, Optional ByVal Foreground As Brush = Nothing, Optional ByVal FontFamily As FontFamily = Nothing,
                               Optional ByVal ApplyBackground As Boolean = True, Optional ByVal ApplyForeground As Boolean = True, Optional ByVal ApplyFont As Boolean = False)
        If ApplyBackground Then ApplyValue(Panel, Panel.BackgroundProperty, Background, SystemColors.ControlBrushKey)
        If ApplyForeground Then ApplyValue(Panel, TextElement.ForegroundProperty, Foreground, SystemColors.ControlTextBrushKey)
        If ApplyFont Then ApplyValue(Panel, TextElement.FontFamilyProperty, FontFamily, SystemFonts.MessageFontFamilyKey)
    End Sub

    ''' <summary>Shows Message with an OK button; from another thread it is shown on the application's thread.</summary>
    Public Sub DisplayAlert(ByVal Message As String, Optional ByVal Owner As Window = Nothing, Optional ByVal IconContent As ImageSource = Nothing, Optional ByVal DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner, Optional ByVal Header As String = Nothing, Optional ByVal Width As Integer = 500)
        If m_Application IsNot Nothing AndAlso Not m_Application.Dispatcher.CheckAccess() Then
            m_Application.Dispatcher.Invoke(Sub() DisplayAlert(Message, Owner, IconContent, DialogStartupLocation, Header, Width))
            Exit Sub
        End If
        Call New DialogWindow(Me).DisplayMessage(Message, Owner, IconContent, DialogStartupLocation, Header, Width, False, False)
    End Sub

    ''' <summary>True only when OK closed the dialog. DefaultToNo makes Enter choose Cancel.</summary>
    Public Function DisplayConfirm(ByVal Message As String, Optional ByVal Owner As Window = Nothing, Optional ByVal IconContent As ImageSource = Nothing, Optional ByVal DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner, Optional ByVal Header As String = Nothing, Optional ByVal Width As Integer = 500, Optional ByVal DefaultToNo As Boolean = False) As Boolean
        Return New DialogWindow(Me).DisplayMessage(Message, Owner, IconContent, DialogStartupLocation, Header, Width, True, DefaultToNo)
    End Function

    ''' <summary>Saves the exception as the thread's error (logged) and shows its text.</summary>
    Public Sub DebugNotify(ByVal ex As Exception, Optional ByVal Owner As Window = Nothing, Optional ByVal Desc As String = "", Optional ByVal Suffix As String = "")
        cMELRADEX.MELRADEX_ErrAttach(Desc:=Desc, Exception:=ex, Suffix:=Suffix)
        DisplayAlert(cMELRADEX.MELRADEXErr_Description, Owner)
    End Sub
End Class
