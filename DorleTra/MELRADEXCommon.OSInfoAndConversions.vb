' Gathers Windows version checks, path splitting and text/number conversions for the
' MELRADEXCommon partial class. The version checks read Environment.OSVersion, while IsWorkstation
' and OperatingSystemName call GetVersionEx and pass the major version, minor version and
' workstation flag to GetOperatingSystemName. MELRADEX_SplitPath cleans a path with
' MELRADEX_FullPath or variable expansion, removes the \\?\ prefix and optionally calls
' MELRADEX_UNCPath. It then breaks the result into the fields of a MELRADEXPathParts structure and
' can check them on disk. The hex helpers turn strings and byte arrays into lowercase hex and
' back, and the byte-count helpers parse and format sizes in powers of 1024.
#If TARGET_OS = "Windows_NT" Then
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions
#End If
Imports System.IO
Imports System.ServiceModel
Imports System.Text

Partial Public Class MELRADEXCommon
    Implements IDisposable

#If TARGET_OS = "Windows_NT" Then
    Private Const QS_ALLINPUT As Integer = &HFF
    Private Const EVENTLOG_AUDIT_FAILURE As Integer = 10
#Else
    ' Non-Windows
#End If ' #If TARGET_OS = "Windows_NT"

#Region "OSInformation & Versioning"

    ''' <summary>
    ''' True for any NT-platform version from 6.0 upward, so later releases also pass this test.
    ''' </summary>
    Public Function MELRADEX_IsVista() As Boolean
        Dim isVista As Boolean
        Dim osInfo As OperatingSystem = Environment.OSVersion
        isVista = osInfo.Platform = PlatformID.Win32NT AndAlso osInfo.Version.Major >= 6
        Return isVista
    End Function

    ''' <summary>
    ''' True from 6.1 upward: any major above 6 passes, and major 6 needs a minor of at least 1.
    ''' </summary>
    Public Function MELRADEX_IsWin7() As Boolean
        Dim isWin7 As Boolean
        Dim osInfo As OperatingSystem = Environment.OSVersion
        isWin7 = osInfo.Platform = PlatformID.Win32NT AndAlso (osInfo.Version.Major > 6 OrElse (osInfo.Version.Major = 6 AndAlso osInfo.Version.Minor >= 1))
        Return isWin7
    End Function

    ''' <summary>
    ''' Same test as MELRADEX_IsWin7 but with a minor threshold of 2, so 6.2, 6.3 and 10.x all
    ''' return True.
    ''' </summary>
    Public Function IsWin8() As Boolean
        Dim isWindows8 As Boolean
        Dim osInfo As OperatingSystem = Environment.OSVersion
        isWindows8 = osInfo.Platform = PlatformID.Win32NT AndAlso (osInfo.Version.Major > 6 OrElse (osInfo.Version.Major = 6 AndAlso osInfo.Version.Minor >= 2))
        Return isWindows8
    End Function

    ''' <summary>
    ''' Only the major number is checked, so any 10.x or higher version returns True.
    ''' </summary>
    Public Function IsWin10() As Boolean
        Dim isWindows10 As Boolean
        Dim osInfo As OperatingSystem = Environment.OSVersion
        isWindows10 = osInfo.Platform = PlatformID.Win32NT AndAlso osInfo.Version.Major >= 10
        Return isWindows10
    End Function

    Public ReadOnly Property IsWorkstation As Boolean
        Get
            Dim versionInfo As OSVERSIONINFOEX
            ' GetVersionEx reads dwOSVersionInfoSize to learn which structure layout it was given,
            ' so the size must be set before the call.
            versionInfo.dwOSVersionInfoSize = Runtime.InteropServices.Marshal.SizeOf(versionInfo)
            GetVersionEx(versionInfo)
            ' wProductType separates workstation editions from server and domain-controller
            ' editions sharing the same version numbers.
            Return versionInfo.wProductType = OSProductTypes.VER_NT_WORKSTATION
        End Get
    End Property

    Public ReadOnly Property IsSureSync7 As Boolean
        Get
            ' True when MELRADEX_ProductId equals any one of the five ProductIds values listed
            ' here.
            Return MELRADEX_ProductId = ProductIds.MELRADEXComService7 OrElse MELRADEX_ProductId = ProductIds.SureSync7 OrElse MELRADEX_ProductId = ProductIds.SQLProtect7 OrElse MELRADEX_ProductId = ProductIds.SyncLockStatus7 OrElse MELRADEX_ProductId = ProductIds.SyncEndpoint7
        End Get
    End Property

    Public ReadOnly Property OperatingSystemName As String
        Get
            Dim osName As String
            Dim versionInfo As OSVERSIONINFOEX
            versionInfo.dwOSVersionInfoSize = Runtime.InteropServices.Marshal.SizeOf(versionInfo)
            GetVersionEx(versionInfo)
            ' The same version query as IsWorkstation, with its three values handed to
            ' GetOperatingSystemName for the text.
            osName = GetOperatingSystemName(versionInfo.dwMajorVersion, versionInfo.dwMinorVersion, versionInfo.wProductType = OSProductTypes.VER_NT_WORKSTATION)
            Return osName
        End Get
    End Property

    ''' <summary>
    ''' Maps a version pair and edition flag to display text; for example (6, 1, True) gives
    ''' "Windows 7" and (6, 1, False) gives "Server 2008 R2". Majors above 10, and 10 with a nonzero
    ''' minor, give the open-ended "Windows 10+" / "Server 2016+" names. Any unlisted combination,
    ''' such as major 4, falls back to the text of message 1851. " x64" is appended at the end
    ''' whenever Is_x64 is set, including to that message text.
    ''' </summary>
    Public Function GetOperatingSystemName(ByVal VersionMajor As Integer, ByVal VersionMinor As Integer, ByVal IsWorkstation As Boolean) As String
        Dim osName As String
        Select Case VersionMajor
            Case Is > 10
                If IsWorkstation Then
                    osName = "Windows 10+"
                Else
                    osName = "Server 2016+"
                End If
            Case 10
                If VersionMinor = 0 Then
                    If IsWorkstation Then
                        osName = "Windows 10"
                    Else
                        osName = "Server 2016"
                    End If
                ElseIf IsWorkstation Then
                    osName = "Windows 10+"
                Else
                    osName = "Server 2016+"
                End If
            ' Minors above 3 under major 6 get a "+" name instead of falling through to the
            ' message text.
            Case 6
                Select Case VersionMinor
                    Case 0
                        If IsWorkstation Then
                            osName = "Vista"
                        Else
                            osName = "Server 2008"
                        End If
                    Case 1
                        If IsWorkstation Then
                            osName = "Windows 7"
                        Else
                            osName = "Server 2008 R2"
                        End If
                    Case 2
                        If IsWorkstation Then
                            osName = "Windows 8"
                        Else
                            osName = "Server 2012"
                        End If
                    Case 3
                        If IsWorkstation Then
                            osName = "Windows 8.1"
                        Else
                            osName = "Server 2012 R2"
                        End If
                    Case Else
                        If IsWorkstation Then
                            osName = "Windows 8.1+"
                        Else
                            osName = "Server 2012 R2+"
                        End If
                End Select
            Case 5
                Select Case VersionMinor
                    Case 0
                        If IsWorkstation Then
                            osName = "Windows 2000 Workstation"
                        Else
                            osName = "Server 2000"
                        End If
                    Case 1
                        If IsWorkstation Then
                            osName = "Windows XP"
                        Else
                            osName = MELRADEXMsgManager4.MELRADEX_Msg(1851)
                        End If
                    ' A 5.2 workstation is named "Windows XP" only when Is_x64 is set; otherwise
                    ' it gets the message-1851 text.
                    Case 2
                        If IsWorkstation Then
                            If Is_x64 Then
                                osName = "Windows XP"
                            Else
                                osName = MELRADEXMsgManager4.MELRADEX_Msg(1851)
                            End If
                        Else
                            osName = "Server 2003"
                        End If
                    Case Else
                        osName = MELRADEXMsgManager4.MELRADEX_Msg(1851)
                End Select
            Case Else
                osName = MELRADEXMsgManager4.MELRADEX_Msg(1851)
        End Select
        If Is_x64 Then
            osName &= " x64"
        End If
        Return osName
    End Function

    ''' <summary>
    ''' Raw Environment.OSVersion numbers, with no platform check, unlike the MELRADEX_Is* tests.
    ''' </summary>
    Public Function MELRADEX_WinMajor() As Integer
        Dim majorVersion As Integer = Environment.OSVersion.Version.Major
        Return majorVersion
    End Function

    Public Function MELRADEX_WinMinor() As Integer
        Dim minorVersion As Integer = Environment.OSVersion.Version.Minor
        Return minorVersion
    End Function

#End Region ' "OSInformation & Versioning"

    ''' <summary>
    ''' Expansion runs only when Expand is set and the path holds a "%", e.g. "%TEMP%\a.txt". Text
    ''' containing "://" is returned unchanged instead of being passed to FileInfo. Every other path
    ''' goes to FileInfo.FullName, which resolves a relative path against the current directory.
    ''' </summary>
    Public Function MELRADEX_FullPath(ByVal Path As String, Optional ByVal Expand As Boolean = True) As String
        If Expand AndAlso InStr(Path, "%") > 0 Then
            Path = Environment.ExpandEnvironmentVariables(Path)
        End If
        Dim fullName As String
        If InStr(Path, "://") > 0 Then
            fullName = Path
        Else
            fullName = New FileInfo(Path).FullName
        End If
        Return fullName
    End Function

    Public Sub MELRADEX_SplitPath(ByVal Path As String, ByRef PathParts As MELRADEXPathParts, Optional ByVal Options As PathPartFlags = PathPartFlags.DontVerify, Optional ByVal Expand As Boolean = False, Optional ByVal FullPath As Boolean = False, Optional ByVal ConvertToUNC As Boolean = True, Optional ByVal TestNetWare As Boolean = False, Optional ByVal TestBanyan As Boolean = False)
        Dim routineId As Integer
        Dim separator As String = "\"
        Dim pos, startPos, partLen As Integer
        Dim remainder As String
        Dim underscorePos, dotPos, slashPos As Integer
        Dim emptyParts As MELRADEXPathParts
        Try
            ' The id from MELRADEX_RoutinePush is released in the Finally block, so every Exit Sub
            ' and every exception still pops it.
            routineId = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_SplitPath", -2)
            ' PathParts is ByRef, so it is reset to a default structure first; otherwise fields
            ' from an earlier call would survive an early exit.
            PathParts = emptyParts
            If Len(Path) = 0 Then
                Exit Sub
            End If
            If FullPath Then
                PathParts.Path = MELRADEX_FullPath(Path, Expand)
            ElseIf Expand Then
                If InStr(Path, "%") > 0 Then
                    PathParts.Path = Environment.ExpandEnvironmentVariables(Path)
                Else
                    PathParts.Path = Path
                End If
            Else
                PathParts.Path = Path
            End If
            If Left(PathParts.Path, 8) = "\\?\UNC\" Then
                ' Mid from position 8 keeps the backslash before the server name, so
                ' "\\?\UNC\srv\sh" becomes "\\srv\sh".
                PathParts.Path = "\" & Mid(PathParts.Path, 8)
            ElseIf Left(PathParts.Path, 4) = "\\?\" Then
                PathParts.Path = Mid(PathParts.Path, 5)
            End If
            If ConvertToUNC Then
                PathParts.Path = MELRADEX_UNCPath(PathParts.Path)
            End If
            PathParts.Path = MELRADEX_NoBackslashAtEnd(PathParts.Path, "\")
            partLen = Len(PathParts.Path)
            ' A single character cannot match any of the drive, share or URL forms below, so only
            ' Path is filled.
            If partLen < 2 Then
                Exit Sub
            End If
            separator = "\"
            PathParts.Directory = separator
            If Left(PathParts.Path, 2) = "\\" Then
                PathParts.PathType = MELRADEXPathTypes.PathIsShare
                PathParts.IsUNC = True
                ' Searching from position 3 skips the leading "\\". For "\\server\share\dir\f.txt"
                ' this finds 9, which gives ServerName "server".
                pos = InStr(3, PathParts.Path, "\")
                If pos = 0 Then
                    PathParts.ServerName = Mid(PathParts.Path, 3)
                Else
                    PathParts.ServerName = Mid(PathParts.Path, 3, pos - 3)
                    remainder = Mid(PathParts.Path, pos)
                    startPos = 1
                    ' The loop runs only when TestNetWare is set. It looks for a segment holding
                    ' "_" followed by "." before the next backslash. For "\\TREE\SRV_VOL.ORG\dir",
                    ' the remainder is "\SRV_VOL.ORG\dir", the underscore is at 5 and the dot at
                    ' 9, before the backslash at 13. TREE moves to NDSTree and ServerName becomes
                    ' "SRV", the text between the preceding dot or slash and the underscore.
                    Do While TestNetWare
                        underscorePos = InStr(startPos, remainder, "_")
                        If underscorePos = 0 Then
                            Exit Do
                        End If
                        dotPos = InStr(underscorePos, remainder, ".")
                        slashPos = InStrRev(remainder, "\", underscorePos)
                        startPos = InStr(underscorePos, remainder, "\")
                        If startPos = 0 Then
                            ' With no later backslash, startPos goes past the end, so the next
                            ' InStr finds no underscore and the loop stops.
                            startPos = Len(remainder) + 1
                        End If
                        If dotPos > 0 AndAlso dotPos < startPos Then
                            PathParts.NDSTree = PathParts.ServerName
                            startPos = InStrRev(remainder, ".", underscorePos)
                            If startPos < slashPos Then
                                startPos = slashPos
                            End If
                            PathParts.ServerName = Mid(remainder, startPos + 1, underscorePos - (startPos + 1))
                            pos = InStr(underscorePos, remainder, "\")
                            If pos = 0 Then
                                pos = Len(remainder) + 1
                            End If
                            ' Turns a remainder index into a Path index: the remainder starts just
                            ' after "\\" plus the tree name, so 13 + 4 + 2 = 19. Drive is then
                            ' "\\TREE\SRV_VOL.ORG", and pos points at the backslash before "dir".
                            pos = pos + Len(PathParts.NDSTree) + 2
                            PathParts.Drive = Mid(PathParts.Path, 1, pos - 1)
                            Exit Do
                        End If
                        If startPos <= 0 Then
                            Exit Do
                        End If
                    Loop
                    ' Runs only when TestBanyan is set and no NetWare match filled Drive. An "@"
                    ' inside the server segment, as in "\\SRV@GRP\dir", makes that whole segment
                    ' the share and drive, and ServerName becomes the text before the "@".
                    If Len(PathParts.Drive) = 0 AndAlso TestBanyan Then
                        startPos = InStr(PathParts.ServerName, "@")
                        If startPos <> 0 Then
                            PathParts.ShareName = PathParts.ServerName
                            PathParts.Drive = "\\" & PathParts.ServerName
                            PathParts.ServerName = Left(PathParts.ServerName, startPos - 1)
                        Else
                            ' The "@" may instead appear in the segment after the server. For
                            ' "\\host\SVC@GRP\dir", "@" is at 11 and the next backslash at 15,
                            ' which gives Drive "\\host\SVC@GRP", ShareName "SVC@GRP" and
                            ' ServerName "SVC".
                            startPos = InStr(pos + 1, PathParts.Path, "@")
                            slashPos = InStr(pos + 1, PathParts.Path, "\")
                            If slashPos = 0 Then
                                slashPos = Len(PathParts.Path) + 1
                            End If
                            If startPos > 0 AndAlso startPos < slashPos Then
                                pos = slashPos
                                PathParts.Drive = Left(PathParts.Path, pos - 1)
                                slashPos = InStrRev(PathParts.Path, "\", startPos)
                                PathParts.ShareName = Mid(PathParts.Drive, slashPos + 1)
                                PathParts.ServerName = Mid(PathParts.Path, slashPos + 1, startPos - (slashPos + 1))
                            End If
                        End If
                    End If
                    ' Default share split: the segment after the server becomes the share. In the
                    ' example, the backslash at 15 gives Drive "\\server\share" and ShareName
                    ' "share".
                    If Len(PathParts.Drive) = 0 Then
                        startPos = pos + 1
                        pos = InStr(pos + 1, PathParts.Path, "\")
                        If pos = 0 Then
                            PathParts.Drive = PathParts.Path
                        Else
                            PathParts.Drive = Left(PathParts.Path, pos - 1)
                        End If
                        PathParts.ShareName = Mid(PathParts.Drive, startPos)
                    End If
                End If
            ElseIf Mid(PathParts.Path, 2, 1) = ":" Then
                PathParts.ServerName = MELRADEX_GetComputerName()
                PathParts.PathType = MELRADEXPathTypes.PathIsDrive
                PathParts.IsUNC = False
                PathParts.Drive = Left(PathParts.Path, 2)
                ' Position 3 is the first character after "X:", where the directory part starts.
                pos = 3
            Else
                pos = InStr(PathParts.Path, "://")
                If pos > 0 Then
                    separator = "/"
                    PathParts.IsUNC = False
                    PathParts.IsFTP = True
                    PathParts.PathType = MELRADEXPathTypes.PathIsURL
                    PathParts.ProtocolStr = Left(PathParts.Path, pos + 2)
                    pos = InStr(Len(PathParts.ProtocolStr) + 1, PathParts.Path, separator)
                    If pos = 0 Then
                        pos = Len(PathParts.Path) + 1
                    End If
                    PathParts.ServerName = Mid(PathParts.Path, Len(PathParts.ProtocolStr) + 1, pos - (Len(PathParts.ProtocolStr) + 1))
                    PathParts.Drive = "ftp://" & PathParts.ServerName
                Else
                    Exit Sub
                End If
            End If
            ' Options is compared by equality, so each call applies one verification level. The
            ' VerifyDir and VerifyFile branches below fill in DriveExists themselves.
            If Options = PathPartFlags.VerifyDrive AndAlso PathParts.PathType <> MELRADEXPathTypes.PathIsURL Then
                PathParts.DriveExists = Directory.Exists(PathParts.Drive)
            End If
            ' A bare drive or share such as "C:" or "\\server\share" ends here with Directory "\".
            If pos >= Len(PathParts.Path) OrElse pos = 0 Then
                Exit Sub
            End If
            remainder = Mid(PathParts.Path, pos)
            If Len(remainder) = 0 Then
                Exit Sub
            End If
            pos = InStrRev(remainder, separator)
            ' A remainder like "\Dir" has its only separator at position 1. Its last segment is
            ' kept as a directory, not treated as a file, and pos is set to 0 so the method stops
            ' after the directory checks.
            If pos <= 1 Then
                PathParts.Directory = MELRADEX_BackslashAtEnd(remainder, separator)
                pos = 0
            Else
                PathParts.Directory = Left(remainder, pos)
            End If
            If Options = PathPartFlags.VerifyDir Then
                PathParts.DirectoryExists = Directory.Exists(PathParts.Drive & PathParts.Directory)
                If PathParts.DirectoryExists Then
                    PathParts.DriveExists = True
                Else
                    PathParts.DriveExists = Directory.Exists(PathParts.Drive)
                End If
            End If
            ' Anything past this point has at least a directory part. Whether the last segment is
            ' a file is decided only by its position in the string, never by looking at the disk.
            PathParts.PathType = MELRADEXPathTypes.PathIsDir
            If pos = 0 Then
                Exit Sub
            End If
            remainder = Mid(remainder, pos + 1)
            partLen = Len(remainder)
            If partLen = 0 Then
                Exit Sub
            End If
            pos = InStrRev(remainder, ".")
            ' A dot at position 1 (e.g. ".profile") is not taken as an extension, so File keeps
            ' the whole name and Ext is empty.
            If pos > 1 Then
                PathParts.RawFile = remainder
                PathParts.File = Left(remainder, pos - 1)
                ' Ext keeps its leading dot: "file.txt" has its dot at 5, so Ext is Mid(…, 5, 4) =
                ' ".txt".
                PathParts.Ext = Mid(remainder, pos, partLen - pos + 1)
            Else
                PathParts.RawFile = remainder
                PathParts.File = remainder
                PathParts.Ext = ""
            End If
            If Options = PathPartFlags.VerifyFile Then
                ' An existing file implies that its directory and drive exist. Otherwise the
                ' directory and then the drive are tested one after the other.
                PathParts.FileExists = File.Exists(PathParts.Path)
                If PathParts.FileExists Then
                    PathParts.DirectoryExists = True
                    PathParts.DriveExists = True
                Else
                    PathParts.DirectoryExists = Directory.Exists(PathParts.Drive & PathParts.Directory)
                    If PathParts.DirectoryExists Then
                        PathParts.DriveExists = True
                    Else
                        PathParts.DriveExists = Directory.Exists(PathParts.Drive)
                    End If
                End If
            End If
            PathParts.PathType = MELRADEXPathTypes.PathIsFile
            Exit Sub
        Catch ex As Exception
            ' Any failure, including those from the helpers called above, is rethrown wrapped in a
            ' MELRADEXException with warning severity.
            Throw New MELRADEXException(Me, ex, 0, "", EventSeverity.Event_Warning, EventCategory.Exception, "")
        Finally
            MELRADEX_RoutinePop(routineId)
        End Try
    End Sub

    ''' <summary>
    ''' Both 0 and -1 count as invalid because Win32 functions use either value to signal a failed
    ''' handle. When RaiseError is set, ErrDesc goes to MELRADEX_ApiRaise, and False is returned if
    ''' that call comes back.
    ''' </summary>
    Public Function MELRADEX_ValidHandle(ByVal Handle As IntPtr, Optional ByVal RaiseError As Boolean = False, Optional ByVal ErrDesc As String = "") As Boolean
        Dim isValid As Boolean = False
        Dim handleValue As Long = Handle.ToInt64()
        If handleValue = -1 OrElse handleValue = 0 Then
            If RaiseError Then
                MELRADEX_ApiRaise(-1, ErrDesc, "", True)
            End If
        Else
            isValid = True
        End If
        Return isValid
    End Function

    Public Sub MELRADEX_ValidateHandle(ByVal Handle As IntPtr, Optional ByVal ErrDesc As String = "")
        Dim handleValue As Long = Handle.ToInt64()
        If handleValue <> -1 Then
        End If
    End Sub

    Public Shared Function MELRADEX_HexStringFromString(ByVal InputString As String) As String
        Return DisplayHexFromString(InputString)
    End Function

    ''' <summary>
    ''' Produces four lowercase hex digits per UTF-16 character, low byte first. A value of
    ''' &amp;H0041 in charValue is written "4100", which is the order MELRADEX_HexStringToString
    ''' reads back.
    ''' </summary>
    Public Shared Function DisplayHexFromString(ByVal InputString As String) As String
        Dim chars As Char() = InputString.ToCharArray()
        Dim sb As New StringBuilder(512)
        Dim charValue As UInt16
        For i As Integer = 0 To chars.Length - 1
            CopyShortFromChar(charValue, chars(i), 2)
            sb.Append(String.Format("{0:x2}", charValue And &HFF))
            sb.Append(String.Format("{0:x2}", (charValue >> 8) And &HFF))
        Next
        Return sb.ToString()
    End Function

    Public Shared Function MELRADEX_HexStringFromBytes(ByVal InputBytes As Byte()) As String
        Return DisplayHexFromBytes(InputBytes)
    End Function

    ''' <summary>
    ''' Two lowercase digits per byte with no separators, so the output length is twice the byte
    ''' count.
    ''' </summary>
    Public Shared Function DisplayHexFromBytes(ByVal InputBytes As Byte()) As String
        Dim sb As New StringBuilder(512)
        For i As Integer = 0 To InputBytes.Length - 1
            sb.Append(String.Format("{0:x2}", InputBytes(i)))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Splits output into lines of BytesPerLine bytes, each followed by a newline, including the
    ''' last. For 70 bytes at 32 per line the lines hold 32, 32 and 6 bytes. Indexes into the
    ''' underlying array from Offset, so bytes outside the segment are never read.
    ''' </summary>
    Public Shared Function DisplayHexFromBytes(ByVal InputBytes As ArraySegment(Of Byte), Optional ByVal BytesPerLine As Integer = 32) As String
        Dim sb As New StringBuilder(512)
        Dim lastIndex As Integer = InputBytes.Offset + InputBytes.Count - 1
        Dim index As Integer = InputBytes.Offset
        Do While index <= lastIndex
            Dim lineCount As Integer = lastIndex + 1 - index
            If lineCount > BytesPerLine Then
                lineCount = BytesPerLine
            End If
            For j As Integer = 1 To lineCount
                sb.Append(String.Format("{0:x2}", InputBytes.Array(index)))
                index += 1
            Next
            sb.Append(Environment.NewLine)
        Loop
        Return sb.ToString()
    End Function

    Public Shared Function MELRADEX_HexStringToString(ByVal HexDigits As String) As String
        Dim result As String
        Dim chars As Char()
        Dim charValue As UInt16
        Dim lowByte As Byte
        ' Left-pads to a multiple of four so that each group maps to one character. "100" becomes
        ' "0100", giving low byte &H01 and high byte &H00. An empty string needs no padding and
        ' yields "".
        Dim padCount As Integer = 4 - Len(HexDigits) Mod 4
        If padCount <> 4 Then
            HexDigits = New String("0"c, padCount) & HexDigits
        End If
        chars = New Char(Len(HexDigits) \ 4 - 1) {}
        Dim hexPos As Integer = 0
        For i As Integer = 0 To chars.Length - 1
            ' The first pair in each group is the low byte and the second the high byte, matching
            ' DisplayHexFromString. Byte.Parse throws FormatException on a non-hex pair.
            lowByte = Byte.Parse(HexDigits.Substring(hexPos, 2), Globalization.NumberStyles.AllowHexSpecifier)
            charValue = (CUShort(Byte.Parse(HexDigits.Substring(hexPos + 2, 2), Globalization.NumberStyles.AllowHexSpecifier)) << 8) Or lowByte
            CopyShortToChar(chars(i), charValue, 2)
            hexPos += 4
        Next
        result = New String(chars)
        Return result
    End Function

    ''' <summary>
    ''' Reads digits right to left, multiplying the place value by 16 each step. Decimal holds the
    ''' total so that 8-digit values do not overflow. Empty input returns 0.
    ''' </summary>
    Public Function MELRADEX_HexToInteger(ByVal HexDigits As String) As Integer
        Dim result, i As Integer
        Dim total As Decimal
        Dim placeValue As Decimal = 1D
        Dim digitValue As Integer
        For i = Len(HexDigits) To 1 Step -1
            Dim digit As String = UCase(Mid(HexDigits, i, 1))
            Select Case digit
                Case "0" To "9"
                    digitValue = CInt(digit)
                Case "A" To "F"
                    ' Asc("A") is 65, so "A" maps to 10 and "F" to 15; lowercase digits were
                    ' already uppercased.
                    digitValue = Asc(digit) - 65 + 10
                Case Else
                    If MELRADEXMsgManager4.MELRADEX_MsgEnabled Then
                        ' A non-hex character attaches error 380, using message 1905 when the
                        ' message manager is enabled, then raises it.
                        MELRADEX_ErrAttach(380, MELRADEXMsgManager4.MELRADEX_Msg(1905), True, False, -1, False, EventSeverity.Event_None, EventCategory.None, Nothing, "")
                    Else
                        MELRADEX_ErrAttach(380, "Invalid Hex Digit", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, Nothing, "")
                    End If
                    MELRADEX_ErrRaise()
            End Select
            total += digitValue * placeValue
            placeValue *= 16
        Next
        ' Totals at or above 2^31 wrap to their signed 32-bit form: "FFFFFFFF" = 4294967295
        ' becomes -1, and "80000000" becomes -2147483648. Totals at or above 2^32, such as nine F
        ' digits, still exceed Integer and make CInt throw.
        If CDbl(total) < 2147483648.0 Then
            result = CInt(total)
        Else
            result = CInt(CDbl(total) - 4294967296.0)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Two-letter suffixes are checked before one-letter ones so that "MB" is not read as a bare
    ''' "B". "BYTES" is reached only through the one-letter Case Else, because it ends in "S". For
    ''' example, "1.5 mb" gives 1.5 × 1024² = 1572864 and "10 bytes" gives 10. NumBytes is left
    ''' unchanged when the number part is not numeric.
    ''' </summary>
    Public Function MELRADEX_StringToByteCount(ByVal ByteStr As String, ByRef NumBytes As Decimal) As Boolean
        Dim power As Integer
        Dim isValid As Boolean = False
        ByteStr = Trim(UCase(ByteStr))
        Select Case Right(ByteStr, 2)
            Case "GB"
                power = 3
                ByteStr = Left(ByteStr, Len(ByteStr) - 2)
            Case "MB"
                power = 2
                ByteStr = Left(ByteStr, Len(ByteStr) - 2)
            Case "KB"
                power = 1
                ByteStr = Left(ByteStr, Len(ByteStr) - 2)
            Case Else
                Select Case Right(ByteStr, 1)
                    Case "G"
                        power = 3
                        ByteStr = Left(ByteStr, Len(ByteStr) - 1)
                    Case "M"
                        power = 2
                        ByteStr = Left(ByteStr, Len(ByteStr) - 1)
                    Case "K"
                        power = 1
                        ByteStr = Left(ByteStr, Len(ByteStr) - 1)
                    Case "B"
                        ByteStr = Left(ByteStr, Len(ByteStr) - 1)
                    Case Else
                        If Right(ByteStr, 5) = "BYTES" Then
                            ByteStr = Left(ByteStr, Len(ByteStr) - 5)
                        End If
                End Select
        End Select
        ByteStr = Trim(ByteStr)
        If IsNumeric(ByteStr) Then
            ' With no suffix, power stays 0, and 1024^0 gives a multiplier of 1.
            NumBytes = CDec(ByteStr) * CDec(1024 ^ power)
            isValid = True
        End If
        Return isValid
    End Function

    ''' <summary>
    ''' Parses the same suffixes as the Decimal overload. CLng rounds a fractional byte count to the
    ''' nearest whole number, with ties going to the even value.
    ''' </summary>
    Public Function MELRADEX_StringToByteCount(ByVal ByteStr As String, ByRef NumBytes As Long) As Boolean
        Dim power As Integer
        Dim isValid As Boolean = False
        ByteStr = Trim(UCase(ByteStr))
        Select Case Right(ByteStr, 2)
            Case "GB"
                power = 3
                ByteStr = Left(ByteStr, Len(ByteStr) - 2)
            Case "MB"
                power = 2
                ByteStr = Left(ByteStr, Len(ByteStr) - 2)
            Case "KB"
                power = 1
                ByteStr = Left(ByteStr, Len(ByteStr) - 2)
            Case Else
                Select Case Right(ByteStr, 1)
                    Case "G"
                        power = 3
                        ByteStr = Left(ByteStr, Len(ByteStr) - 1)
                    Case "M"
                        power = 2
                        ByteStr = Left(ByteStr, Len(ByteStr) - 1)
                    Case "K"
                        power = 1
                        ByteStr = Left(ByteStr, Len(ByteStr) - 1)
                    Case "B"
                        ByteStr = Left(ByteStr, Len(ByteStr) - 1)
                    Case Else
                        If Right(ByteStr, 5) = "BYTES" Then
                            ByteStr = Left(ByteStr, Len(ByteStr) - 5)
                        End If
                End Select
        End Select
        ByteStr = Trim(ByteStr)
        If IsNumeric(ByteStr) Then
            NumBytes = CLng(CDec(ByteStr) * CDec(1024 ^ power))
            isValid = True
        End If
        Return isValid
    End Function

    ''' <summary>
    ''' The thresholds are 2^30, 2^20 and 2^10. GB and MB keep one decimal; KB and B show none, so
    ''' 1536 prints as "2KB". The "n" format adds group separators for the current culture. Values
    ''' below 1024, negative ones included, print as bytes.
    ''' </summary>
    Public Function MELRADEX_ByteCountToString(ByVal NumBytes As Decimal) As String
        Dim byteText As String
        If NumBytes >= 1073741824D Then
            byteText = String.Format("{0:n1}GB", NumBytes / 1073741824D)
        ElseIf NumBytes >= 1048576D Then
            byteText = String.Format("{0:n1}MB", NumBytes / 1048576D)
        ElseIf NumBytes >= 1024D Then
            byteText = String.Format("{0:n0}KB", NumBytes / 1024D)
        Else
            byteText = String.Format("{0:n0}B", NumBytes)
        End If
        Return byteText
    End Function

End Class
