' Holds WPF binding converters that turn bound values into display values: a Visual into a small
' bitmap through WPFScreen.RenderToBitmap, byte counts and second counts into text, a number into
' a greater-than flag, integers and dates into formatted strings, and a Boolean into a Visibility.
' Each class handles one conversion. Some accept loose input and fall back to a default, while
' others let conversion exceptions reach the binding. Only FormatByteCountConverter,
' IntegerFormatConverter and DateFormatConverter convert back; the others throw
' NotSupportedException.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization
Imports DorleTra

''' <summary>
''' Convert a visual to an ImageSource of the specified height/with
''' </summary>
Public Class ImageFromVisualConverter
    Implements System.Windows.Data.IValueConverter
    ''' <summary>
    ''' The parameter, if given, must be a two-element Short array holding height then width; any
    ''' other length keeps the 32 by 32 default. Any exception, such as a value that is not a
    ''' Visual, is passed to MELRADEX_AssertNotify and Nothing is returned.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
               ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim response As Object = Nothing
        Try
            Dim visualToConvert As System.Windows.Media.Visual = CType(value, System.Windows.Media.Visual)
            Dim pHeight As Integer = 32
            Dim pWidth As Integer = 32
            If Not parameter Is Nothing Then
                ' This is a direct cast, so a XAML string or an Integer array throws here and is
                ' handled by the Catch below.
                Dim shorts() As Short = CType(parameter, Short())
                If shorts.Length = 2 Then
                    pHeight = CInt(shorts(0))
                    pWidth = CInt(shorts(1))
                End If
            End If
            ' RenderToBitmap takes width before height, the reverse of the parameter array's
            ' order. With no pixel format given, the overload that supplies Pbgra32 is used.
            response = WPFScreen.RenderToBitmap(visualToConvert, pWidth, pHeight, 96, 96)
        Catch ex As Exception
            Call MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
        Return response
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
               ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

<ValueConversion(GetType(Long), GetType(String))> _
Public Class FormatByteCountConverter
    Implements IValueConverter

    ''' <summary>
    ''' CLng accepts any numeric type or numeric string and rounds fractions to even, so 2.5 becomes
    ''' 2 before formatting.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim Bytes As Long = CLng(value)
        Return MELRADEXMsgManager4.cMELRADEX.MELRADEX_FormatByteCount(Bytes, False, False, False)
    End Function

    ''' <summary>
    ''' Parses either a plain number or a number followed by a unit. Units are tested in the order
    ''' bytes, KB, MB, GB, ignoring case, and the first unit found decides the multiplier. If the
    ''' text before the unit is not numeric, the conversion throws.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim returnValue As Object
        Dim stringvalue As String = CStr(value)
        If IsNumeric(stringvalue) Then
            returnValue = CLng(stringvalue)
        Else
            Dim pos As Integer
            ' InStr is 1-based and returns 0 when the unit is absent, so Left(pos - 1) takes
            ' everything before the unit. For "512 bytes", pos is 5, Left gives "512 ", and Trim
            ' leaves 512.
            If InStr(stringvalue, "bytes", CompareMethod.Text) > 0 Then
                pos = InStr(stringvalue, "bytes", CompareMethod.Text)
                returnValue = CLng(Trim(Left(stringvalue, pos - 1)))
            ElseIf InStr(stringvalue, "KB", CompareMethod.Text) > 0 Then
                pos = InStr(stringvalue, "KB", CompareMethod.Text)
                ' Binary multiples: "1.5 KB" gives 1.5 * 1024 = 1536. CLng rounds any fraction
                ' left after scaling.
                returnValue = CLng(CDec(Trim(Left(stringvalue, pos - 1))) * 1024)
            ElseIf InStr(stringvalue, "MB", CompareMethod.Text) > 0 Then
                pos = InStr(stringvalue, "MB", CompareMethod.Text)
                ' 1048576 is 1024 squared, so "2 MB" gives 2097152.
                returnValue = CLng(CDec(Trim(Left(stringvalue, pos - 1))) * 1048576)
            ElseIf InStr(stringvalue, "GB", CompareMethod.Text) > 0 Then
                pos = InStr(stringvalue, "GB", CompareMethod.Text)
                ' 1073741824 is 1024 cubed.
                returnValue = CLng(CDec(Trim(Left(stringvalue, pos - 1))) * 1073741824)
            Else
                ' Text without a recognised unit, including an empty string or "TB", becomes 0
                ' rather than an error.
                returnValue = 0L
            End If
        End If
        Return returnValue
    End Function

End Class

<ValueConversion(GetType(Object), GetType(Boolean))> _
Public Class NumberGreaterConverter
    Implements IValueConverter
 
    ''' <summary>
    ''' The comparison is strict, so a value equal to the parameter yields False. A string parameter
    ''' from XAML such as "10" is converted to Double by CType.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim val As Double = CType(value, Double)
        Dim cmp As Double = CType(parameter, Double)
        If val > cmp Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function

End Class


<ValueConversion(GetType(Integer), GetType(String))> _
Public Class IntegerFormatConverter
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Only a boxed Integer is formatted; a Long, a String or Nothing gives an empty string. With a
    ''' format parameter such as "N0", 1234 becomes "1,234" under an en-US binding culture. An
    ''' invalid format string falls back to the plain ToString.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse (Not TypeOf value Is Integer) Then Return ""
        Dim intValue As Integer = CType(value, Integer)
        If parameter Is Nothing OrElse (Not TypeOf parameter Is String) Then Return intValue.ToString
        Dim formatString As String = CType(parameter, String)
        Try
            Return intValue.ToString(formatString, culture)
        Catch ex As Exception
            Return intValue.ToString
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Remember this method must convert the string back into the type of integer
        If value Is Nothing OrElse (Not TypeOf value Is String) Then Return 0
        Dim stringValue As String = CType(value, String)
        Dim intvalue As Integer = 0
        ' This parses with the current culture, not the binding culture. Integer allows a sign and
        ' surrounding spaces, and AllowThousands accepts group separators, so " -1,234" gives -1234
        ' under en-US.
        If Integer.TryParse(stringValue, Globalization.NumberStyles.Integer Or Globalization.NumberStyles.AllowThousands, CultureInfo.CurrentCulture, intvalue) Then Return intvalue
        ' When parsing fails, the original string is returned unchanged instead of an Integer.
        Return value
    End Function
End Class

<ValueConversion(GetType(DateTime), GetType(String))> _
Public Class DateFormatConverter
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Mirrors IntegerFormatConverter. Without a string parameter, DateTime.ToString uses the
    ''' current culture rather than the binding culture.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse (Not TypeOf value Is DateTime) Then Return ""
        Dim dValue As DateTime = CType(value, DateTime)
        If parameter Is Nothing OrElse (Not TypeOf parameter Is String) Then Return dValue.ToString
        Dim formatString As String = CType(parameter, String)
        Try
            Return dValue.ToString(formatString, culture)
        Catch ex As Exception
            Return dValue.ToString
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing OrElse (Not TypeOf value Is String) Then Return DateTime.MinValue
        Dim datevalue As DateTime
        ' Unlike IntegerFormatConverter.ConvertBack, this parses with the binding culture.
        ' Unparseable text and non-string input both give DateTime.MinValue.
        If DateTime.TryParse(value.ToString, culture, DateTimeStyles.None, datevalue) Then
            Return datevalue
        Else
            Return DateTime.MinValue
        End If
    End Function
End Class


Public Class BooleanToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A missing or non-Boolean value leaves the element shown. False collapses it, so it takes
        ' no layout space.
        If value Is Nothing OrElse (Not TypeOf value Is Boolean) Then Return Visibility.Visible
        If CType(value, Boolean) Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

Public Class DurationFromSecondsConverter
    Implements IValueConverter

    ''' <summary>
    ''' A null value, a value CDbl cannot convert, and zero seconds all produce an empty string. A
    ''' failed conversion leaves elapsedTime at its default of 0, which the check below catches.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return ""
        Dim elapsedTime As Double
        Try
            elapsedTime = CDbl(value)
        Catch ex As Exception
        End Try
        If elapsedTime = 0 Then Return ""
        Return MELRADEXMsgManager4.cMELRADEX.MELRADEX_FormatDuration(elapsedTime, True, True, False)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
