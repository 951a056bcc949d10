' WPF binding converter that shows stored UTC times as local time and turns edited local times
' back into UTC.
Imports System
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Imports Microsoft.Win32

Imports DraviVex.MELRADEXMsgManager4

<ValueConversion(GetType(DateTime), GetType(DateTime))> _
Public Class UTCTimeToLocalTimeConverter
    Implements IValueConverter

    Public Sub New()
        Return
    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CDate accepts any convertible value; a date of unspecified kind is taken as UTC, so
        ' 12:00 in a UTC+2 zone shows as 14:00.
        Return CDate(value).ToLocalTime()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Reverses Convert: an unspecified kind is taken as local, so 14:00 in that zone goes back
        ' to 12:00.
        Return CDate(value).ToUniversalTime
    End Function
End Class
