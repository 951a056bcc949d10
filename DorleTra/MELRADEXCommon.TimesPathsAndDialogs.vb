' Holds shared helpers of the common class. It reads the user's locale settings from the Windows
' API into fields once. It then uses them to localize time formats and durations, converts times
' between UTC and local time, splits and joins file paths, parses delimited fields, packs integers
' into longs, formats byte counts, and shows message and input boxes that also log.
' MELRADEX_LocaleInitialize fills fields such as the time separator and the 24-hour flag, then
' sets Initialized; LocalizeTimeFormat and MELRADEX_FormatDuration call it first so they never
' read unfilled locale fields. Routines that can fail pair MELRADEX_RoutinePush with
' MELRADEX_RoutinePop in a Finally block and attach errors before rethrowing.
Option Compare Binary
Option Infer Off
Option Strict On
Imports System.Runtime.InteropServices


Partial Public Class MELRADEXCommon
    Implements IDisposable

    ''' <summary>
    ''' Initialize locale information (fetch CPanel information)
    ''' </summary>
    ''' <param name="ReInit">Reload values if true</param>
    Public Sub MELRADEX_LocaleInitialize(Optional ByVal ReInit As Boolean = False)
        ' Runs once per object unless ReInit is True. Initialized is set only at the very end, so
        ' an exception partway through leaves it False and the next call reads every setting
        ' again.
        If (Initialized = False) OrElse (ReInit = True) Then
            TimeZoneInfo.Initialize()
            tzDifferential = GetTimeZoneInformation(TimeZoneInfo)

            ' Each buffer is passed with its own length as capacity. MELRADEX_CstrToVBstr then
            ' cuts the result at the null the API writes after the value.
            Dim sLocale As String = New String(Chr(0), 32)
            Dim LcType As LocaleTypes

            LcType = LocaleTypes.LOCALE_ILANGUAGE   'Get language Id
            ' LOCALE_ILANGUAGE comes back as hexadecimal digits, which is why the value goes
            ' through MELRADEX_HexToInteger rather than Val.
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            sLocale = Trim(MELRADEX_CstrToVBstr(sLocale))

            LocaleLangId = MELRADEX_HexToInteger(sLocale)
            ' The language id keeps the primary language in its low 10 bits and the sublanguage
            ' above them: a returned "0409" gives 1033, so primary 9 and sublanguage 1.
            LocalePrimaryLangId = LocaleLangId Mod 1024
            LocaleSubLangId = LocaleLangId \ 1024

            sLocale = New String(Chr(0), 32)
            LcType = LocaleTypes.LOCALE_ITIME
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            ' Only the first character is read: "1" sets the 24-hour flag and "0" clears it.
            ' Because a single digit is taken, no cut at the null is needed.
            Locale24HrClock = (CDbl(Left(sLocale, 1)) = 1)

            sLocale = New String(Chr(0), 32)
            LcType = LocaleTypes.LOCALE_STIME
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            LocaleTimeSeparator = Trim(MELRADEX_CstrToVBstr(sLocale))

            sLocale = New String(Chr(0), 32)
            LcType = LocaleTypes.LOCALE_STHOUSAND
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            sThousand = Trim(MELRADEX_CstrToVBstr(sLocale))

            ' Buffers here are sized to the longest value plus its null: two characters hold a
            ' one-character separator, three hold up to two digits.
            sLocale = StrDup(2, " ")
            LcType = LocaleTypes.LOCALE_SDECIMAL
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            LocaleDecimalSeparator = Trim(MELRADEX_CstrToVBstr(sLocale))

            sLocale = StrDup(3, " ")
            LcType = LocaleTypes.LOCALE_IDIGITS
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            ' Val reads the leading number and gives 0 for an empty result, so a call that writes
            ' nothing yields 0 digits rather than an exception.
            iDigits = CShort(Val(Trim(MELRADEX_CstrToVBstr(sLocale))))

            sLocale = StrDup(3, " ")
            LcType = LocaleTypes.LOCALE_ICURRDIGITS
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            iCurrDigits = CShort(Val(Trim(MELRADEX_CstrToVBstr(sLocale))))

            sLocale = StrDup(2, " ")
            LcType = LocaleTypes.LOCALE_ILZERO
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            ' Any nonzero value means numbers show a leading zero before the decimal separator.
            fLeadZeros = (Val(Trim(MELRADEX_CstrToVBstr(sLocale))) <> 0)

            sLocale = StrDup(2, " ")
            LcType = LocaleTypes.LOCALE_INEGNUMBER
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            iNegNumber = CShort(Val(Trim(MELRADEX_CstrToVBstr(sLocale))))

            sLocale = StrDup(3, " ")
            LcType = LocaleTypes.LOCALE_INEGCURR
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            iNegCurrency = CShort(Val(Trim(MELRADEX_CstrToVBstr(sLocale))))

            sLocale = StrDup(4, " ")
            LcType = LocaleTypes.LOCALE_IFIRSTDAYOFWEEK
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            ' Unlike the fields above, this converts with CInt without Trim or Val, so the buffer
            ' must hold a plain number once cut at the null.
            Locale1stWeekday = CInt(MELRADEX_CstrToVBstr(sLocale))

            ' A locale's day name may take up to 80 characters with its null, as "lun." already
            ' needs 5, so each name gets a buffer of that size.
            sLocale = StrDup(80, " ")
            LcType = LocaleTypes.LOCALE_SABBREVDAYNAME1
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            ' The seven abbreviated names land in array slots 0 to 6, in the order of the
            ' SABBREVDAYNAME1 to SABBREVDAYNAME7 constants.
            LocaleAbbrWeekdays(0) = Trim(MELRADEX_CstrToVBstr(sLocale))

            sLocale = StrDup(80, " ")
            LcType = LocaleTypes.LOCALE_SABBREVDAYNAME2
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            LocaleAbbrWeekdays(1) = Trim(MELRADEX_CstrToVBstr(sLocale))

            sLocale = StrDup(80, " ")
            LcType = LocaleTypes.LOCALE_SABBREVDAYNAME3
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            LocaleAbbrWeekdays(2) = Trim(MELRADEX_CstrToVBstr(sLocale))

            sLocale = StrDup(80, " ")
            LcType = LocaleTypes.LOCALE_SABBREVDAYNAME4
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            LocaleAbbrWeekdays(3) = Trim(MELRADEX_CstrToVBstr(sLocale))

            sLocale = StrDup(80, " ")
            LcType = LocaleTypes.LOCALE_SABBREVDAYNAME5
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            LocaleAbbrWeekdays(4) = Trim(MELRADEX_CstrToVBstr(sLocale))

            sLocale = StrDup(80, " ")
            LcType = LocaleTypes.LOCALE_SABBREVDAYNAME6
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            LocaleAbbrWeekdays(5) = Trim(MELRADEX_CstrToVBstr(sLocale))

            sLocale = StrDup(80, " ")
            LcType = LocaleTypes.LOCALE_SABBREVDAYNAME7
            GetLocaleInfo(LocaleDefaultType.LOCALE_USER_DEFAULT, LcType, sLocale, Len(sLocale))
            LocaleAbbrWeekdays(6) = Trim(MELRADEX_CstrToVBstr(sLocale))

            ' Only a forced reload refreshes the text resource manager; the returned reference is
            ' not used further.
            If (ReInit = True) Then
                ' --------------------------------------------------------------------------------
                ' Get new locale settings for the text resource manager.
                ' --------------------------------------------------------------------------------
                Dim TextMgr As Object = MELRADEXMsgManager4.TextResourceMgr(ReInit)
            End If

            Initialized = True
        End If
    End Sub
    ' **************************************************************************************************
    ' 
    '  Function --  MELRADEX_UTCtoLocalTime
    ' 
    '''  <summary>
    '''  Converts UTC time to Local time
    '''  </summary>
    '''  <param name="UTCTime">(UTCTime, Date) UTC Time</param>
    '''  <returns>(Date) Local Time</returns>
    ' **************************************************************************************************
    Public Function MELRADEX_UTCtoLocalTime(ByRef UTCTime As Date) As Date
        ' ----------------------------------------------------------------------------------------------------
        ' A time set to "none" (a ticks value of 0) or to the special minimum time value
        ' is returned unchanged rather than adjusted to local time.
        If (UTCTime = CDate(Nothing)) OrElse (UTCTime.Ticks = 599266080000000000) Then
            MELRADEX_UTCtoLocalTime = UTCTime
        Else
            ' SpecifyKind relabels the value as UTC without shifting it, so the conversion happens
            ' whatever Kind the caller's Date carries. The ByRef argument itself is never changed.
            MELRADEX_UTCtoLocalTime = CDate(DateTime.SpecifyKind(UTCTime, DateTimeKind.Utc).ToLocalTime)
        End If
    End Function

    '''  <summary>
    '''  Converts Local time to UTC time
    '''  </summary>
    '''  <param name="LocalTime">(LocalTime, Date) Local time</param>
    '''  <returns>(Date) UTC time</returns>
    Public Function MELRADEX_LocalTimeToUTC(ByRef LocalTime As Date) As Date
        ' ----------------------------------------------------------------------------------------------------
        ' A time set to "none" (a ticks value of 0) or to the special minimum time value
        ' is returned unchanged rather than adjusted to UTC time.
        If (LocalTime = CDate(Nothing)) OrElse (LocalTime.Ticks = 599266080000000000) Then
            MELRADEX_LocalTimeToUTC = LocalTime
        Else
            ' SpecifyKind marks the value as Local without shifting it, so Unspecified or Utc
            ' input is still treated as local time before conversion.
            MELRADEX_LocalTimeToUTC = DateTime.SpecifyKind(LocalTime, DateTimeKind.Local).ToUniversalTime
        End If
    End Function

    'Localize a Time format string; this only affects 12 hour clocks, and changes to a 24 hour clock
    'if the clock is set for 24 hour
    Public Function LocalizeTimeFormat(ByRef FormatString As String) As String
        ' Locale24HrClock is valid only after the locale fields are loaded; later calls return at
        ' once.
        MELRADEX_LocaleInitialize()
        If Locale24HrClock = True Then
            ' The replace is case-sensitive, so only 12-hour "h" markers change: "hh:mm tt"
            ' becomes "HH:mm tt" before the designator is removed.
            LocalizeTimeFormat = Replace(FormatString, "h", "H")

            ' The AM/PM designator is dropped only when it ends the format, and RTrim removes the
            ' space before it: "hh:mm tt" gives "HH:mm" and "h:mm t" gives "H:mm". A designator
            ' anywhere else stays.
            If Right(FormatString, 2) = "tt" Or Right(FormatString, 2) = "TT" Then
                LocalizeTimeFormat = RTrim(Mid(LocalizeTimeFormat, 1, Len(LocalizeTimeFormat) - 2))
            ElseIf Right(FormatString, 1) = "t" Or Right(FormatString, 1) = "T" Then
                LocalizeTimeFormat = RTrim(Mid(LocalizeTimeFormat, 1, Len(LocalizeTimeFormat) - 1))
            End If
        Else
            ' On a 12-hour clock the format is returned as given.
            LocalizeTimeFormat = FormatString
        End If
    End Function

    ''' <summary>
    ''' Builds a time formatted string from a duration (time given in seconds)
    ''' </summary>
    ''' <param name="ShowMilliSeconds">Returns time with milliseconds</param>
    ''' <returns>Time formatted for duration</returns>
    ''' <remarks>ShowMilliSeconds overrides ShowSeconds if both are true</remarks>
    Public Function MELRADEX_FormatDuration(ByVal Duration As Double, Optional ByVal ShowDays As Boolean = False, Optional ByVal ShowSeconds As Boolean = True, Optional ByVal ShowMilliSeconds As Boolean = False) As String
        Dim s As System.Text.StringBuilder = New System.Text.StringBuilder(128)

        ' Needed so LocaleTimeSeparator is filled before it is appended.
        MELRADEX_LocaleInitialize()
        ' Rounded to what is shown before the split, so 119.6 seconds gives "0:02:00", not "0:01:60".
        Duration = Math.Round(Duration, If(ShowMilliSeconds, 3, 0), MidpointRounding.AwayFromZero)
        ' Days lead only when ShowDays is set and the duration is strictly more than a day;
        ' exactly one day takes the other branch and shows as hours. In this branch Hours first
        ' holds the whole days, then the hours left over, padded to two digits.
        If Duration > SECONDS_PER_DAY AndAlso ShowDays Then
            Dim Hours As Double = Fix(Duration / SECONDS_PER_DAY)
            s.Append(Hours.ToString("#,##0"))
            s.Append(LocaleTimeSeparator)
            Duration = Duration - Hours * SECONDS_PER_DAY
            Hours = Fix(Duration / SECONDS_PER_HOUR)
            s.Append(Hours.ToString("00"))
            Duration = Duration - Hours * SECONDS_PER_HOUR
        Else
            ' Without days, the hour count is unpadded and grouped with "#,##0", so long durations
            ' can show hundreds of hours.
            Dim Hours As Double = Fix(Duration / SECONDS_PER_HOUR)
            s.Append(Hours.ToString("#,##0"))
            Duration = Duration - Hours * SECONDS_PER_HOUR
        End If
        s.Append(LocaleTimeSeparator)
        ' Example: 3725 seconds with ":" as the separator leaves 125 seconds after the hour, which
        ' gives minutes 02 and seconds 05, so "1:02:05".
        Dim Minutes As Double = Fix(Duration / SECONDS_PER_MINUTE)
        s.Append(Minutes.ToString("00"))
        Duration = Duration - Minutes * SECONDS_PER_MINUTE

        ' ShowMilliSeconds takes precedence over ShowSeconds. The rounding above kept three
        ' decimals, so 5.25 seconds shows as "05.250".
        If ShowMilliSeconds Then
            s.Append(LocaleTimeSeparator)
            s.Append(Duration.ToString("00.000"))
        Else
            If ShowSeconds Then
                s.Append(LocaleTimeSeparator)
                s.Append(Duration.ToString("00"))
            End If
        End If
        Return s.ToString
    End Function

    ' Converts a path on a mapped drive to its UNC path.
    Public Function MELRADEX_UNCPath(ByVal Path As String) As String
        ' nLen is both the size of the unmanaged buffer and the capacity passed to
        ' WNetGetConnection.
        Dim nLen As Integer = CMaxPath
        Dim lpBuffer As IntPtr = IntPtr.Zero
        Dim sDrive, sPath As String
        Dim nRet As Integer
        Dim ndx As Integer

        Try
            ' The index returned by the push is handed back to MELRADEX_RoutinePop in Finally, so
            ' the routine stack is popped on every exit, including Exit Try and a rethrown
            ' exception.
            ndx = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_UNCPath", -2)
            ' The trimmed input is the result for every early exit. UNC paths, paths without a
            ' drive letter and drives that are not connected come back unchanged apart from
            ' trimming.
            MELRADEX_UNCPath = Trim(Path)

            If Left(Path, 2) = "\\" Then Exit Try
            If Mid(Path, 2, 1) <> ":" Then Exit Try

            ' Drive and remainder are taken from the untrimmed Path.
            sDrive = UCase(Left(Path, 2))
            sPath = Mid(Path, 3)
            ' ----------------------------------------------------------------------------------------------------
            ' Where Drive is in the format of "C:" (two characters only)
            lpBuffer = MELRADEX_MemoryAllocate(nLen)
            ' The API writes the remote name of the drive into the buffer as a wide string. Any
            ' code other than NO_ERROR keeps the trimmed input as the result.
            nRet = WNetGetConnection(sDrive, lpBuffer, nLen)
            If nRet <> APIErrors.NO_ERROR Then Exit Try

            ' Example: "Z:\data\x.txt" with Z: connected to "\\srv\share" gives
            ' "\\srv\share\data\x.txt".
            MELRADEX_UNCPath = Marshal.PtrToStringUni(lpBuffer) & sPath

        Catch ex As Exception
            MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            ' The buffer is freed only if it was allocated, because the early exits happen before
            ' allocation.
            If lpBuffer <> IntPtr.Zero Then
                MELRADEX_MemoryFree(lpBuffer)
            End If
            MELRADEX_RoutinePop(ndx)
        End Try
    End Function
    ' **************************************************************************************************
    ' 
    '  Function --  MELRADEX_GetDirFromPath
    ' 
    '''  <summary>
    '''  Function to get directory from a file path
    '''  </summary>
    '''  <param name="Path">(Path, String) Path containing directory</param>
    '''  <param name="BackSlashAtEnd">(BackSlashAtEnd, Boolean) If True adds backslash to end</param>
    '''  <returns>(String) Directory</returns>
    ' **************************************************************************************************
    Public Function MELRADEX_GetDirFromPath(ByVal Path As String, Optional ByVal BackSlashAtEnd As Boolean = False) As String
        Dim sDirectory As String
        Dim ndxSlash As Integer

        sDirectory = Trim(Path)
        Dim uMinLen As Integer = 1
        If Len(sDirectory) = 0 Then
            MELRADEX_GetDirFromPath = ""
            Exit Function
        End If

        ' uMinLen is the lowest slash position that may end the directory, so a UNC root or drive
        ' root is never cut. For a UNC path it is the slash after the share name; if there is
        ' none, it is Len + 1 so that no slash qualifies.
        If Left(sDirectory, 2) = "\\" Then
            uMinLen = InStr(3, sDirectory, "\")
            If uMinLen > 0 Then
                uMinLen = InStr(uMinLen + 1, sDirectory, "\")
                If uMinLen = 0 Then uMinLen = Len(sDirectory) + 1
            End If
        ElseIf Mid(sDirectory, 2, 1) = ":" Then
            ' For a path such as "C:\..." the root slash at position 3 is allowed.
            uMinLen = 3
        End If

        ndxSlash = InStrRev(sDirectory, "\")
        If ndxSlash = 0 Then
            ' Forward slashes are searched only when the path contains no backslash at all.
            ndxSlash = InStrRev(sDirectory, "/")
        End If
        If ndxSlash < uMinLen Then ndxSlash = 0

        ' Example: "\\srv\share\dir\f.txt" gives uMinLen 12 and a last slash at 16, so
        ' "\\srv\share\dir". For "\\srv\share", uMinLen becomes 11 while the last slash is at 6,
        ' so no slash qualifies.
        If ndxSlash > 0 Then
            ' The trailing slash is kept when requested or when the path is exactly a drive root
            ' like "C:\". Without the flag, "C:\f.txt" gives "C:".
            If BackSlashAtEnd OrElse ((Len(sDirectory) = 3) AndAlso (Mid(sDirectory, 2, 1) = ":")) Then
                Return Left(sDirectory, ndxSlash)
            Else
                Return Left(sDirectory, ndxSlash - 1)
            End If
        End If

        ' With no usable slash, the whole trimmed path is treated as the directory: "file.txt"
        ' comes back as "file.txt", and "\\srv\share" comes back as itself.
        If BackSlashAtEnd Then
            Return sDirectory & "\"
        Else
            Return sDirectory
        End If
    End Function
    Public Function MELRADEX_GetFileNameFromFile(ByVal File As String) As String
        Dim ndx As Integer

        ' Everything from the last dot on is cut: "report.final.txt" gives "report.final". With no
        ' dot, the input is returned unchanged.
        ndx = InStrRev(File, ".")
        If ndx = 0 Then
            MELRADEX_GetFileNameFromFile = File
        Else
            MELRADEX_GetFileNameFromFile = Left(File, ndx - 1)
        End If
    End Function

    Public Function MELRADEX_GetExtFromFile(ByVal FileName As String) As String
        Dim ndxPeriod As Integer
        Dim nLength As Integer

        MELRADEX_GetExtFromFile = ""

        nLength = Len(FileName)
        ' Names shorter than three characters give no extension.
        If nLength < 3 Then
            Exit Function
        End If

        ' Find dot by searching from the end
        ndxPeriod = InStrRev(FileName, ".")

        ' Extension is either invalid or non-existent if no period or only
        ' one period is at the end of the file name
        If ndxPeriod <> 0 AndAlso ndxPeriod <> nLength Then
            ' Example: "data.csv" gives "csv", ".cfg" gives "cfg", and both "name." and "name"
            ' give an empty string.
            MELRADEX_GetExtFromFile = Right(FileName, nLength - ndxPeriod)
        End If
    End Function

    Public Function MELRADEX_GetFileFromPath(ByVal Path As String) As String
        Dim ndx As Integer
        Dim sPath As String

        MELRADEX_GetFileFromPath = ""

        sPath = Trim(Path)
        If Len(sPath) = 0 Then Exit Function
        ' Mid from position 2 equals ":\" only when the whole path is a drive root such as "C:\",
        ' which has no file part, so "" is returned.
        If Mid(sPath, 2) = ":\" Then Exit Function ' do not remove last slash off drive specs

        ' One trailing backslash is removed first, so "C:\dir\sub\" gives "sub".
        If Right(sPath, 1) = "\" Then
            sPath = Left(sPath, Len(sPath) - 1)
        End If

        ndx = InStrRev(sPath, "\")
        If ndx = 0 Then
            ndx = InStrRev(sPath, "/")
        End If

        If ndx > 0 Then
            ' The result is the text after the last slash; with no slash, the whole trimmed path
            ' is the file name.
            MELRADEX_GetFileFromPath = Mid(sPath, ndx + 1, Len(sPath) - ndx)
        Else
            MELRADEX_GetFileFromPath = sPath
        End If
    End Function

    Public Function MELRADEX_BackslashAtEnd(ByVal Path As String, Optional ByVal DirSep As String = "\") As String
        Dim strTmp As String

        ' An empty path becomes the separator alone.
        If Len(Path) = 0 Then Return DirSep

        strTmp = Right(Path, 1)
        ' Either slash already at the end counts, so a path ending in "/" gets no "\" added.
        If (strTmp = "/") OrElse (strTmp = "\") OrElse (strTmp = DirSep) Then
            Return Path
        Else
            Return Path & DirSep
        End If
    End Function

    Public Function MELRADEX_NoBackslashAtEnd(ByVal Path As String, Optional ByVal RootDelimiter As String = "") As String
        Dim strTmp As String

        If Len(Path) = 0 Then Return ""

        strTmp = Right(Path, 1)
        ' Only one trailing slash of either kind is removed.
        If (strTmp = "/") OrElse (strTmp = "\") Then
            MELRADEX_NoBackslashAtEnd = Left(Path, Len(Path) - 1)
        Else
            MELRADEX_NoBackslashAtEnd = Path
        End If

        If Len(RootDelimiter) > 0 Then
            If UCase(Left(Path, 6)) = "FTP://" Then RootDelimiter = "/"
            If InStr(MELRADEX_NoBackslashAtEnd, RootDelimiter) = 0 Then
                MELRADEX_NoBackslashAtEnd &= RootDelimiter
            End If
        End If
    End Function

    ''' <summary>
    ''' Removes the first field from InputStr, which is passed ByRef, and returns it. The text after
    ''' the delimiter is left in InputStr, so repeated calls walk through the fields.
    ''' </summary>
    Public Function MELRADEX_ParseDelimitedString(ByRef InputStr As String, Optional ByVal Delimiter As String = ",") As String
        Dim LenDelim As Integer
        Dim ndxChar As Integer
        Dim QuotesFound As Boolean
        Dim ReturnStr As String

        LenDelim = Len(Delimiter)
        ' With a space delimiter the input is trimmed first, so spaces at the ends do not produce
        ' empty fields.
        If Delimiter = " " Then InputStr = Trim(InputStr)
        If Len(InputStr) = 0 Then Return ""
        ' Delimiters inside double quotes are skipped. A doubled quote is an escaped quote and is
        ' stepped over without toggling, and a quote that is the last character never toggles.
        For ndxChar = 1 To Len(InputStr)
            If Mid(InputStr, ndxChar, LenDelim) = Delimiter AndAlso Not QuotesFound Then Exit For
            If Mid(InputStr, ndxChar, 1) = """" AndAlso ndxChar < Len(InputStr) Then
                If Mid(InputStr, ndxChar + 1, 1) = """" Then
                    ndxChar += 1
                Else
                    QuotesFound = Not QuotesFound
                End If
            End If
        Next ndxChar

        ' If no delimiter was found, the loop ends with ndxChar one past the end, so the whole
        ' input is returned and InputStr becomes empty.
        ReturnStr = Mid(InputStr, 1, ndxChar - 1)
        InputStr = Mid(InputStr, ndxChar + LenDelim)
        ' Example: for "x,y" in quotes followed by ,z, the comma inside the quotes is skipped and
        ' the quoted field is cut off, leaving z in InputStr. The outer quotes are then stripped
        ' to give x,y, and any doubled quote inside becomes one.
        If Left(ReturnStr, 1) = """" AndAlso Len(ReturnStr) > 1 AndAlso Right(ReturnStr, 1) = """" Then
            ReturnStr = Replace(Mid(ReturnStr, 2, Len(ReturnStr) - 2), """""", """")
        End If
        Return ReturnStr
    End Function

    Public Shared Function MELRADEX_CstrToVBstr(ByVal CString As String) As String
        Dim Location As Integer

        ' Everything from the first null on is dropped; a string with no null is returned whole.
        Location = InStr(CString, Chr(0))
        If Location > 0 Then
            MELRADEX_CstrToVBstr = Left(CString, Location - 1)
        Else
            MELRADEX_CstrToVBstr = CString
        End If
    End Function

    Public Function MELRADEX_Round(ByVal Value As Decimal, ByVal Decimals As Integer) As Decimal
        'Round a value to the given number of decimal places.
        If Decimals >= 0 Then
            ' The value goes through Double, and CInt rounds halves to even: 0.125 at two decimals
            ' becomes 12.5, then 12, then 0.12.
            MELRADEX_Round = CDec(CInt(CDbl(Value) * 10 ^ Decimals) / 10 ^ Decimals)
        Else
            ' Negative Decimals round to tens, hundreds and so on: 1250 with -2 gives 12.5, then
            ' 12, then 1200.
            MELRADEX_Round = CDec(CInt(CDbl(Value) / 10 ^ -Decimals) * 10 ^ -Decimals)
        End If
    End Function

    Public Function MELRADEX_GetLogonId() As String
        MELRADEX_GetLogonId = Environment.UserName
    End Function

    Public Shared Function MELRADEX_IntegersToLong(ByVal HighInt As Integer, ByVal LowInt As Integer) As Int64
        Dim UnsignedLowInt As Int64

        ' A negative low part is turned into its unsigned 32-bit value so its sign does not spill
        ' into the high half when ORed. Example: for HighInt 1 and LowInt -1, 2147483647 Or
        ' 2147483648 gives 4294967295, and 1 shifted left 32 gives 4294967296, so the result is
        ' 8589934591.
        If LowInt < 0 Then
            UnsignedLowInt = CUInt(LowInt And &H7FFFFFFF)
            UnsignedLowInt = UnsignedLowInt Or &H80000000L
        Else
            UnsignedLowInt = CInt(LowInt)
        End If

        MELRADEX_IntegersToLong = (CLng(HighInt) << 32) Or UnsignedLowInt
    End Function

    ''' <summary>
    ''' This is the inverse of MELRADEX_IntegersToLong: 8589934591 gives HighInt 1 and LowInt -1.
    ''' </summary>
    Public Shared Sub MELRADEX_LongToIntegers(ByRef HighInt As Integer, ByRef LowInt As Integer, ByVal LongValue As Int64)
        Dim UnsignedHighInt As Int64 = LongValue >> 32

        If UnsignedHighInt > 2147483647 Then
            HighInt = CInt(UnsignedHighInt And &H7FFFFFFF)
            HighInt = HighInt Or &H80000000
        Else
            HighInt = CInt(UnsignedHighInt)
        End If

        ' The mask keeps the low 32 bits as a non-negative Long. A value above 2147483647 is
        ' rebuilt as a negative Integer by setting the sign bit, so 4294967295 gives -1.
        Dim UnsignedLowInt As Long = LongValue And &HFFFFFFFF&

        If UnsignedLowInt > 2147483647 Then
            LowInt = CInt(UnsignedLowInt And &H7FFFFFFF)
            LowInt = LowInt Or &H80000000
        Else
            LowInt = CInt(UnsignedLowInt)
        End If
    End Sub

    Public Function MELRADEXMsgBox(ByVal Prompt As String, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As String = "", Optional ByVal DefaultValue As MsgBoxResult = MsgBoxResult.Cancel) As MsgBoxResult
        Dim EventSeverity As EventLogEntryType
        Dim ndx As Integer

        Try
            ndx = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEXMsgBox", -2)
            ' An empty title is built from the product name, version and program name.
            If Len(Title) = 0 Then Title = m_ProductName & " " & m_ProductVersion & " - " & m_ProgramName
            ' With no user interface nothing is shown, and DefaultValue is the reply.
            If NoUserInterface Then
                MELRADEXMsgBox = DefaultValue
            Else
                Try
                    ' ----------------------------------------------------------------------------------------
                    ' If a call to MELRADEXMsgBox() is done in the context of any thread, the call to Msgbox() below,
                    ' called using Interaction, can expect a NullReferenceException.
                    ' This has been known to happen in the case of writing into a control field on the UI
                    ' in a thread not started from the GUI context.
                    MELRADEXMsgBox = MsgBox(Prompt, Buttons, Title)
                Catch ex As Exception
                    MELRADEXMsgBox = DefaultValue
                    ' When MsgBox fails, the default becomes the reply and the failure is logged
                    ' rather than rethrown.
                    cMELRADEXLog.InsertMsg("Not executing on the UI thread. ", True, True)
                End Try
            End If
            ' This log entry is written before any stack trace is appended, so the log keeps the
            ' prompt as passed.
            cMELRADEXLog.InsertMsg("MELRADEXMsgBox: " & Prompt & Environment.NewLine & "Reply: " & MELRADEXMsgBox.ToString, True, True)

            ' Masking with &H70 keeps the icon bits of the style. Critical maps to an error,
            ' Exclamation to a warning, and anything else, including Question, to information.
            If (Buttons And &H70) = MsgBoxStyle.Critical Then
                EventSeverity = EventLogEntryType.Error
                If Not MELRADEXMsgManager4.MELRADEX_MsgEnabled Then
                    ' Text resources aren't available yet, hard-code a message for this function
                    If InStr(Prompt, "Error StackTrace: ") <= 0 Then
                        Prompt = Prompt & Environment.NewLine & Environment.NewLine & "Error StackTrace: " & StackTrace(DebugMode, 2)
                    End If
                Else
                    If InStr(Prompt, MELRADEXMsgManager4.MELRADEX_Msg(MELRADEXMsgNums.MELRADEXMsg_StackTrace)) <= 0 Then
                        Prompt = Prompt & Environment.NewLine & Environment.NewLine & _
                            MELRADEXMsgManager4.MELRADEX_Msg(MELRADEXMsgNums.MELRADEXMsg_StackTrace) & StackTrace(DebugMode, 2)
                    End If
                End If
            ElseIf (Buttons And &H70) = MsgBoxStyle.Exclamation Then
                EventSeverity = EventLogEntryType.Warning
                If Not MELRADEXMsgManager4.MELRADEX_MsgEnabled Then
                    ' Text resources aren't available yet, hard-code a message for this function
                    If InStr(Prompt, "Error StackTrace: ") <= 0 Then
                        Prompt = Prompt & Environment.NewLine & Environment.NewLine & "Error StackTrace: " & StackTrace(DebugMode, 2)
                    End If
                Else
                    If InStr(Prompt, MELRADEXMsgManager4.MELRADEX_Msg(MELRADEXMsgNums.MELRADEXMsg_StackTrace)) <= 0 Then
                        Prompt = Prompt & Environment.NewLine & Environment.NewLine & _
                            MELRADEXMsgManager4.MELRADEX_Msg(MELRADEXMsgNums.MELRADEXMsg_StackTrace) & StackTrace(DebugMode, 2)
                    End If
                End If
            Else
                EventSeverity = EventLogEntryType.Information
            End If

            ' Information messages reach the event log only when there is no user interface;
            ' errors and warnings always do.
            If NoUserInterface OrElse EventSeverity <> EventLogEntryType.Information Then
                MELRADEX_LogEvent(Prompt, EventSeverity, 0)
            End If

        Catch ex As Exception
            MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, ex, "")
            Throw
        Finally
            MELRADEX_RoutinePop(ndx)
        End Try
    End Function
    Public Function MELRADEX_InputBox(ByVal Prompt As String, Optional ByVal Title As String = "", Optional ByVal DefaultResponse As String = "", Optional ByVal XPos As Integer = -1, Optional ByVal YPos As Integer = -1) As String
        Dim ndx As Integer
        MELRADEX_InputBox = DefaultResponse

        Try
            ndx = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_InputBox", -2)

            ' ############################################################################################################
            '   MELRADEX v6 MIGRATION ISSUE:  VB.InputBox() cannot be called from a non-interactive background thread.
            ' ############################################################################################################
            MELRADEX_InputBox = InputBox(Prompt, Title, DefaultResponse, XPos, YPos)

            ' The prompt and the reply are written only while the log is active.
            If cMELRADEXLog.LogIsActive Then
                cMELRADEXLog.InsertMsg("MELRADEX_InputBox Prompt=" & Prompt & Environment.NewLine & "Response=" & MELRADEX_InputBox, True, True)
            End If

        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEX_RoutinePop(ndx)
        End Try
    End Function
    Public Function MELRADEX_FormatByteCount(ByVal NumBytes As Int64, Optional ByVal IsDir As Boolean = False, Optional ByVal IsDrive As Boolean = False, Optional ByVal ExplorerRules As Boolean = False) As String
        Return FormatByteCount(NumBytes, IsDir, IsDrive, ExplorerRules)
    End Function

    Public Shared Function FormatByteCount(ByVal NumBytes As Int64, Optional ByVal IsDir As Boolean = False, Optional ByVal IsDrive As Boolean = False, Optional ByVal ExplorerRules As Boolean = False) As String
        FormatByteCount = ""
        ' Directories get an empty string.
        If IsDir Then Return FormatByteCount

        If IsDrive Then
            ' Drive sizes at or above ONEGIG show one decimal of GB. From FOURMEG up they show
            ' whole MB, and between ONEMEG and FOURMEG one decimal of MB. Smaller sizes show whole
            ' KB, then plain bytes.
            If NumBytes >= ONEGIG Then
                FormatByteCount = String.Format("{0:n1}GB", CDbl(NumBytes) / ONEGIG)
            ElseIf NumBytes >= FOURMEG Then
                FormatByteCount = String.Format("{0:n0}MB", CDbl(NumBytes) / ONEMEG)
            ElseIf NumBytes >= ONEMEG Then
                FormatByteCount = String.Format("{0:n1}MB", CDbl(NumBytes) / ONEMEG)
            ElseIf NumBytes >= ONEKB Then
                FormatByteCount = String.Format("{0:n0}KB", NumBytes / CDbl(ONEKB))
            Else
                FormatByteCount = String.Format("{0:n0}B", NumBytes)
            End If
        Else
            ' With ExplorerRules, every file size is shown in KB because the GB and MB cases are
            ' skipped.
            If (NumBytes >= ONEGIG) AndAlso (Not ExplorerRules) Then
                FormatByteCount = String.Format("{0:n1}GB", CDbl(NumBytes) / ONEGIG)
            ElseIf (NumBytes >= ONEMEG) AndAlso (Not ExplorerRules) Then
                FormatByteCount = String.Format("{0:n1}MB", CDbl(NumBytes) / ONEMEG)
            Else
                ' Adding ONEKB - 1 before the truncating Fix rounds any partial kilobyte up, so
                ' one byte shows as 1KB and zero bytes as 0KB.
                FormatByteCount = String.Format("{0:n0}KB", Fix(CDbl(NumBytes + (ONEKB - 1)) / ONEKB))
            End If
        End If
    End Function

    ''' <summary>
    ''' Determine if Windows is greater than or equal to Windows XP 
    ''' </summary>
    Public Function MELRADEX_IsWinXP() As Boolean
        Dim info As OperatingSystem = Environment.OSVersion
        ' True for an NT-family system with major version 5 or higher, except version 5.0, which
        ' the next check excludes.
        Dim IsXP As Boolean = (info.Platform = PlatformID.Win32NT) AndAlso Not (info.Version.Major < 5)
        If IsXP AndAlso info.Version.Major = 5 AndAlso info.Version.Minor = 0 Then
            IsXP = False
        End If
        Return IsXP
    End Function

    Public Function MELRADEX_IsWin2003() As Boolean
        Dim info As OperatingSystem = Environment.OSVersion
        Dim Is2003 As Boolean = (info.Platform = PlatformID.Win32NT) AndAlso Not (info.Version.Major < 5)
        ' Same test, but versions 5.0 and 5.1 are excluded, so True means version 5.2 or higher.
        If Is2003 AndAlso info.Version.Major = 5 AndAlso info.Version.Minor < 2 Then
            Is2003 = False
        End If
        Return Is2003
    End Function
End Class
