' Wraps a Windows Forms Screen so WPF code can find the monitor under a window or element and read
' its bounds in WPF units. Pixel rectangles are scaled by the ratio between WPF's primary work
' area and the Forms primary working area, and that single ratio is applied to every monitor.
' FitOntoScreen uses GetScreenFrom and WorkingArea to cap a window's size and move it back inside
' that area. RenderToBitmap, which ImageFromVisualConverter calls, draws a Visual into a
' fixed-size RenderTargetBitmap. Every lookup creates a new wrapper around the Screen it finds.
Imports System.Windows

Public Class WPFScreen

    ''' <summary>
    ''' Set once by the constructor; every property reads through it.
    ''' </summary>
    Private m_Screen As Forms.Screen

    ''' <summary>
    ''' Returns fresh wrappers in the order Forms.Screen.AllScreens reports them.
    ''' </summary>
    Public Shared Function AllScreens() As List(Of WPFScreen)
        Dim res As New List(Of WPFScreen)
        For Each screen As Forms.Screen In Forms.Screen.AllScreens
            res.Add(New WPFScreen(screen))
        Next
        Return res
    End Function

    Public Shared Function GetScreenFrom(ByVal window As Window) As WPFScreen
        Dim windowInteropHelper As New System.Windows.Interop.WindowInteropHelper(window)
        ' Screen.FromHandle picks the monitor holding the largest part of the window.
        Dim screen As Forms.Screen = Forms.Screen.FromHandle(windowInteropHelper.Handle)
        Return New WPFScreen(screen)
    End Function

    Public Shared Function GetScreenFromElement(ByVal Element As FrameworkElement) As WPFScreen
        Dim win As Window = FindParentWindow(Element)
        ' An element that is not hosted in a Window falls back to the primary monitor.
        If win Is Nothing Then Return WPFScreen.Primary
        Return GetScreenFrom(win)
    End Function

    Public Shared Function FindParentWindow(ByVal Element As FrameworkElement) As Window
        Dim win As Window = Nothing
        While Not Element Is Nothing
            If TypeOf Element Is Window Then
                win = CType(Element, Window)
                Exit While
            End If
            ' The walk follows the logical Parent chain, and it stops with Nothing as soon as a
            ' parent is not a FrameworkElement.
            Element = TryCast(Element.Parent, FrameworkElement)
        End While
        Return win
    End Function

    Public Shared ReadOnly Property Primary() As WPFScreen
        Get
            Return New WPFScreen(Forms.Screen.PrimaryScreen)
        End Get
    End Property

    Friend Sub New(ByVal screen As Forms.Screen)
        m_Screen = screen
    End Sub

    Public ReadOnly Property DeviceBounds() As Windows.Rect
        Get
            Dim rect As System.Drawing.Rectangle = m_Screen.Bounds
            ' Forms gives device pixels; multiplying by the primary scale gives WPF units. At 150%
            ' scaling, a primary working area of 1920 pixels maps to 1280 WPF units, so the scale
            ' is 0.667 and a monitor at X = 1920 is reported at X = 1280.
            Return New Windows.Rect(rect.X * PrimaryScreenXScale, rect.Y * PrimaryScreenYScale, _
                                    rect.Width * PrimaryScreenXScale, rect.Height * PrimaryScreenYScale)
        End Get
    End Property

    Public Shared Function PrimaryScreenXScale() As Double
        ' SystemParameters.WorkArea is in device-independent units and Forms WorkingArea is in
        ' pixels, so the ratio is 1.0 at 96 DPI.
        Return SystemParameters.WorkArea().Width / Forms.Screen.PrimaryScreen.WorkingArea.Width
    End Function

    Public Shared Function PrimaryScreenYScale() As Double
        Return SystemParameters.WorkArea().Height / Forms.Screen.PrimaryScreen.WorkingArea.Height
    End Function

    Public ReadOnly Property WorkingArea() As Windows.Rect
        Get
            Dim rect As System.Drawing.Rectangle = m_Screen.WorkingArea
            Return New Windows.Rect(rect.X * PrimaryScreenXScale, rect.Y * PrimaryScreenYScale, _
                                rect.Width * PrimaryScreenXScale, rect.Height * PrimaryScreenYScale)
        End Get
    End Property

    ''' <summary>
    ''' Copies the rectangle without scaling, unlike DeviceBounds and WorkingArea.
    ''' </summary>
    Private Function GetRect(ByVal value As System.Drawing.Rectangle) As Windows.Rect
        Return New Windows.Rect(value.X, value.Y, value.Width, value.Height)
    End Function

    ' Is this the primary monitor.
    Public ReadOnly Property IsPrimary() As Boolean
        Get
            Return m_Screen.Primary
        End Get
    End Property

    ' The device name associated with a monitor.
    Public ReadOnly Property DeviceName() As String
        Get
            Return m_Screen.DeviceName
        End Get
    End Property

    ''' <summary>
    ''' An owned window is fitted to its owner's monitor. Sizes are capped at the working area, then
    ''' the position is corrected. A top or left edge outside the area snaps to its start, and an
    ''' overhanging bottom or right edge is pulled back. With area top 0 and height 1040, a window
    ''' at Top 900 with Height 300 moves to Top 740.
    ''' </summary>
    Public Shared Sub FitOntoScreen(ByVal win As Window)
        Dim TargetForm As Window = win
        If Not win.Owner Is Nothing Then TargetForm = win.Owner
        Dim workingArea As Windows.Rect = GetScreenFrom(TargetForm).WorkingArea
        ' A window sized to its content that already fills the working area's height, or its width
        ' below, is left untouched.
        If (win.SizeToContent = Windows.SizeToContent.Height OrElse win.SizeToContent = Windows.SizeToContent.WidthAndHeight) AndAlso win.Height = workingArea.Height Then Exit Sub
        If (win.SizeToContent = Windows.SizeToContent.Width OrElse win.SizeToContent = Windows.SizeToContent.WidthAndHeight) AndAlso win.Width = workingArea.Width Then Exit Sub
        win.MaxHeight = workingArea.Height
        win.MaxWidth = workingArea.Width
        If win.Height > workingArea.Height Then
            ' MinHeight is lowered first because WPF lets a larger MinHeight override Height,
            ' which would undo the shrink.
            If win.MinHeight > workingArea.Height Then win.MinHeight = workingArea.Height
            win.Height = workingArea.Height
            win.Top = workingArea.Top
        End If
        If win.Width > workingArea.Width Then
            If win.MinWidth > workingArea.Width Then win.MinWidth = workingArea.Width
            win.Width = workingArea.Width
            win.Left = workingArea.Left
        End If
        If win.Top < workingArea.Top OrElse win.Top > workingArea.Bottom Then win.Top = workingArea.Top
        If win.Left < workingArea.Left OrElse win.Left > workingArea.Right Then win.Left = workingArea.Left
        If win.Top + win.Height > workingArea.Top + workingArea.Height Then win.Top = workingArea.Bottom - win.Height
        If win.Left + win.Width > workingArea.Left + workingArea.Width Then win.Left = workingArea.Right - win.Width
    End Sub

    ''' <summary>
    ''' For a SizeChanged handler: it uses the window's own monitor rather than its owner's, and it
    ''' works from e.NewSize instead of the Height and Width properties.
    ''' </summary>
    Public Shared Sub FitOntoScreen(ByVal win As Window, ByVal e As System.Windows.SizeChangedEventArgs)
        Dim workingArea As Windows.Rect = GetScreenFrom(win).WorkingArea
        If (win.SizeToContent = Windows.SizeToContent.Height OrElse win.SizeToContent = Windows.SizeToContent.WidthAndHeight) AndAlso e.NewSize.Height = workingArea.Height Then Exit Sub
        If (win.SizeToContent = Windows.SizeToContent.Width OrElse win.SizeToContent = Windows.SizeToContent.WidthAndHeight) AndAlso e.NewSize.Width = workingArea.Width Then Exit Sub
        win.MaxHeight = workingArea.Height
        win.MaxWidth = workingArea.Width
        Dim Height As Double = e.NewSize.Height
        Dim Width As Double = e.NewSize.Width
        If Height > workingArea.Height Then
            If win.MinHeight > workingArea.Height Then win.MinHeight = workingArea.Height
            win.Height = workingArea.Height
            win.Top = workingArea.Top
        End If
        If Width > workingArea.Width Then
            If win.MinWidth > workingArea.Width Then win.MinWidth = workingArea.Width
            win.Width = workingArea.Width
            win.Left = workingArea.Left
        End If

        If win.Top < workingArea.Top OrElse win.Top > workingArea.Bottom Then win.Top = workingArea.Top
        If win.Left < workingArea.Left OrElse win.Left > workingArea.Right Then win.Left = workingArea.Left

        ' The local Height from e.NewSize is used here, so the bottom-edge correction matches the
        ' size that triggered the event.
        If win.Top + Height > workingArea.Top + workingArea.Height Then win.Top = workingArea.Bottom - Height
        If win.Left + Width > workingArea.Left + workingArea.Width Then win.Left = workingArea.Right - Width

    End Sub

    ''' <summary>
    ''' Render a visual image to a bitmap
    ''' </summary>
    ''' <param name="ItemToRender">The visual type representing the object to be drqwn</param>
    ''' <param name="PixelWidth">The pixel width to be drawn</param>
    ''' <param name="PixelHeight">The pixel height to be drawn</param>
    ''' <param name="PixelFormat">The pixel format to draw</param>
    ''' <param name="DPI_X">The Dots per Inch for the X Axis</param>
    ''' <param name="DPI_Y">The Dots Per Inch for the Y Axis</param>
    ''' <returns>A bitmap to the MS rendering specifications</returns>
    Public Shared Function RenderToBitmap(ByVal ItemToRender As System.Windows.Media.Visual, _
                                          ByVal PixelWidth As Integer, ByVal PixelHeight As Integer, _
                                          ByVal PixelFormat As System.Windows.Media.PixelFormat, _
                                          Optional ByVal DPI_X As Double = 96, Optional ByVal DPI_Y As Double = 96 _
                                          ) As System.Windows.Media.Imaging.BitmapSource
        ' GetDescendantBounds returns Rect.Empty for a visual that draws nothing; in that case a
        ' 32 by 32 area is used so the rectangle below has a size.
        Dim bounds As Windows.Rect = Windows.Media.VisualTreeHelper.GetDescendantBounds(ItemToRender)
        If bounds = Windows.Rect.Empty Then
            bounds = New Windows.Rect(0, 0, 32, 32)
        End If
        ' The bitmap size comes from the caller, not from the bounds. At 96 DPI, content larger
        ' than PixelWidth by PixelHeight is clipped, and smaller content leaves the rest
        ' transparent.
        Dim rtb As Windows.Media.Imaging.RenderTargetBitmap = New Windows.Media.Imaging.RenderTargetBitmap( _
            PixelWidth, PixelHeight, _
            DPI_X, _
            DPI_Y, _
             PixelFormat _
            )
        Dim dv As New Windows.Media.DrawingVisual()
        Using ctx As Windows.Media.DrawingContext = dv.RenderOpen()
            Dim vb As New Windows.Media.VisualBrush(ItemToRender)
            ' Drawing through a VisualBrush into a rectangle of the content's size at the origin
            ' copies the visual at its own size and removes its bounds offset.
            ctx.DrawRectangle(vb, Nothing, New Windows.Rect(New Windows.Point(), bounds.Size))
        End Using
        ' Rendering the DrawingVisual rather than the item itself keeps the item's offset and
        ' transform within its parent out of the bitmap.
        rtb.Render(DirectCast(dv, Windows.Media.Visual))
        Return rtb
    End Function

    ''' <summary>
    ''' Render a visual image to a bitmap (using the default PixelFmt which is setup for the Windows Background)
    ''' </summary>
    ''' <param name="ItemToRender">The visual type representing the object to be drqwn</param>
    ''' <param name="PixelWidth">The pixel width to be drawn</param>
    ''' <param name="PixelHeight">The pixel height to be drawn</param>
    ''' <param name="DPI_X">The Dots per Inch for the X Axis</param>
    ''' <param name="DPI_Y">The Dots Per Inch for the Y Axis</param>
    ''' <returns>A bitmap to the MS rendering specifications</returns>
    Public Shared Function RenderToBitmap(ByVal ItemToRender As System.Windows.Media.Visual, _
                                          ByVal PixelWidth As Integer, ByVal PixelHeight As Integer, _
                                          Optional ByVal DPI_X As Double = 96, Optional ByVal DPI_Y As Double = 96 _
                                          ) As System.Windows.Media.Imaging.BitmapSource
        ' Pbgra32 is the pixel format that RenderTargetBitmap accepts.
        Return RenderToBitmap(ItemToRender, PixelWidth, PixelHeight, Windows.Media.PixelFormats.Pbgra32, DPI_X, DPI_Y)
    End Function
End Class
