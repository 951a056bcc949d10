' Stands in for Telerik UI for WPF (Telerik.Windows.Controls): the watermark text box, the numeric up-down and the
' busy indicator, built on TextBox and Grid.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>A TextBox that shows WatermarkContent, greyed, while it holds no text.</summary>
Public Class RadWatermarkTextBox
    Inherits TextBox

    Private m_Watermark As Object
    Private m_TextBackground As Brush

    Public Property WatermarkContent As Object
        Get
            Return m_Watermark
        End Get
        Set(value As Object)
            m_Watermark = value
            ShowWatermark()
        End Set
    End Property

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        ShowWatermark()
    End Sub

    Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
        MyBase.OnTextChanged(e)
        ShowWatermark()
    End Sub

    Private Sub ShowWatermark()
        If Not IsInitialized Then Exit Sub
        If m_TextBackground Is Nothing Then m_TextBackground = If(Background, Brushes.White)
        If Text.Length = 0 AndAlso m_Watermark IsNot Nothing Then
            Background = New VisualBrush(New TextBlock With {.Text = m_Watermark.ToString(), .Foreground = Brushes.Gray, .Background = m_TextBackground}) With
                {.Stretch = Stretch.None, .AlignmentX = AlignmentX.Left}
        Else
            Background = m_TextBackground
        End If
    End Sub
End Class

Public Class RadRangeBaseValueChangedEventArgs
    Inherits EventArgs
End Class

''' <summary>A TextBox holding a number kept between Minimum and Maximum (whole when IsInteger); Up and Down step it by one.</summary>
Public Class RadNumericUpDown
    Inherits TextBox

    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double?), GetType(RadNumericUpDown),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValuePropertyChanged, AddressOf CoerceValueProperty))

    ''' <summary>
    ''' The event arguments here are empty, unlike Telerik's RadRangeBaseValueChangedEventArgs,
    ''' which carry the old and the new value.
    ''' </summary>
    Public Event ValueChanged As EventHandler(Of RadRangeBaseValueChangedEventArgs)
    Public Property Minimum As Double = Double.MinValue
    Public Property Maximum As Double = Double.MaxValue
    Public Property IsInteger As Boolean

    Public Property Value As Double?
        Get
            Return CType(GetValue(ValueProperty), Double?)
        End Get
        Set(value As Double?)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Private Shared Function CoerceValueProperty(d As DependencyObject, baseValue As Object) As Object
        Dim Box As RadNumericUpDown = CType(d, RadNumericUpDown)
        If baseValue Is Nothing Then Return Nothing
        Dim Number As Double = Math.Min(Math.Max(CDbl(baseValue), Box.Minimum), Box.Maximum)
        Return If(Box.IsInteger, Math.Round(Number), Number)
    End Function

    Private Shared Sub OnValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Box As RadNumericUpDown = CType(d, RadNumericUpDown)
        Box.ShowValue()
        Box.OnValueChanged()
    End Sub

    Private Sub OnValueChanged()
        RaiseEvent ValueChanged(Me, New RadRangeBaseValueChangedEventArgs)
    End Sub

    Private Sub ShowValue()
        Text = If(Value.HasValue, Value.Value.ToString(), "")
    End Sub

    ' Typed text becomes the Value when the box loses focus; text that is not a number goes back to the Value.
    Protected Overrides Sub OnLostFocus(e As RoutedEventArgs)
        MyBase.OnLostFocus(e)
        Dim Typed As Double
        If Text.Trim().Length = 0 Then
            Value = Nothing
        ElseIf Double.TryParse(Text, Typed) Then
            Value = Typed
        End If
        ShowValue()
    End Sub

    ''' <summary>
    ''' The Up and Down keys are the only way to step the value here; Telerik's RadNumericUpDown
    ''' also shows spin buttons that do the same.
    ''' </summary>
    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        MyBase.OnPreviewKeyDown(e)
        If e.Key = Key.Up OrElse e.Key = Key.Down Then
            Value = If(Value, 0) + If(e.Key = Key.Up, 1, -1)
            e.Handled = True
        End If
    End Sub
End Class

''' <summary>A Grid whose content is covered, and so blocked, by BusyContent while IsBusy is True.</summary>
Public Class RadBusyIndicator
    Inherits Grid

    Private ReadOnly m_Busy As New ContentPresenter With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly m_Cover As New Border With {.Background = New SolidColorBrush(Color.FromArgb(&HA0, &HFF, &HFF, &HFF)), .Visibility = Visibility.Collapsed, .Child = m_Busy}

    Public Sub New()
        Panel.SetZIndex(m_Cover, 1)
        Children.Add(m_Cover)
    End Sub

    Public Property BusyContent As Object
        Get
            Return m_Busy.Content
        End Get
        Set(value As Object)
            m_Busy.Content = value
        End Set
    End Property

    Public Property IsBusy As Boolean
        Get
            Return m_Cover.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            m_Cover.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property
End Class
