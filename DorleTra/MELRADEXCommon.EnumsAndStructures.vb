Imports System.Runtime.InteropServices

Partial Public Class MELRADEXCommon
    Implements IDisposable

#Region "Enumeration Declarations"

    Public Const ONEKB As Long = 1024
    Public Const ONEMEG As Long = 1048576
    Public Const FOURMEG As Long = 4194304
    Public Const ONEGIG As Long = 1073741824
    Public Const SECONDS_PER_MINUTE As Integer = 60
    Public Const SECONDS_PER_HOUR As Integer = 3600
    Public Const SECONDS_PER_DAY As Integer = 86400

    ''' <summary>
    ''' Numbers of the message texts used by this class (the texts are kept in the text resource).
    ''' </summary>
    Friend Enum MsgNum
        DebugErrorIn = 5720
        File_Path = 5721
        Folder_NotFound = 5722
        MELRADEXConsultant_Error = 5723
        UnableToObtainExclusiveLockOnFile = 5724
    End Enum

    Friend Enum MELRADEXMsgNums
        MELRADEXMsg_StackTrace = 5725
    End Enum

    ''' <summary>
    ''' Other programs use these numbers as shared codes, so a member's value must stay fixed. A
    ''' new member needs a number that is not already in use.
    ''' </summary>
    Public Enum MELRADEXProgramIds
        Unknown = 0
        Miscellaneous = 1
        SyncFiles = 2
        SyncDeskTop = 3
        SyncScheduler = 4
        SyncStatus = 5
        SyncPreview = 6
        SyncCmd = 7
        MELRADEXAlert = 8
        SyncStatusD = 9
        ComService = 10
        SyncLockStatus = 11
        SyncSchedMgr = 12
        SyncEndpoint = 13
        MELRADEXComConfig = 14
        MELRADEXServiceUpdate = 15
        SyncLog = 17
        MELRADEXRemoteCmd = 18
        SyncEndpointAgent = 19
        MFTStatus = 20
        Website = 21
        Communications = 22
        ClientAgentConfig = 23
        PowershellClient = 24
        ManagedClient = 25
        WTScheduler = 26
    End Enum

    ''' <summary>
    ''' These numbers are shared across programs in the same way, so existing values must not be
    ''' renumbered.
    ''' </summary>
    Public Enum ProductIds
        None = 0
        SureSync = 1
        SyncRT3 = 2
        SureSync3 = 3
        SureSync4 = 4
        Archive = 5
        MELRADEXAgent4 = 6
        SureSyncOnLine = 7
        BootBack = 8
        Archive4 = 9
        AdvOpenFile = 10
        SureSync5 = 11
        MELRADEXAgent5 = 12
        BlockMirror = 13
        ArchiveOnLine = 14
        Archive5 = 15
        SysWideLock = 16
        MigratePro = 17
        SureSync6 = 18
        MELRADEXAgent6 = 19
        Archive6 = 20
        ICM = 21
        SysWideLock6 = 22
        SyncLockStatus6 = 23
        SureSync7 = 24
        Archive7 = 26
        SysWideLock7 = 27
        SyncLockStatus7 = 28
        MigratePro2 = 29
        MELRADEXComService6 = 30
        MELRADEXComService7 = 31
        MigratePro7 = 32
        SQLProtect7 = 33
        SyncEndpoint7 = 35
        MFTServer = 36
        MFTClient = 37
        SureSync8 = 38
        Archive8 = 39
        SysWideLock8 = 40
        SyncLockStatus8 = 41
        MELRADEXComService8 = 42
        MigratePro8 = 43
        SQLProtect8 = 44
        SyncEndpoint8 = 46
        MFTHub = 47
        MFTSyncLockStatus = 48
        MELRADEXSyncWeb = 49
        SureSync9 = 50
        Archive9 = 51
        SysWideLock9 = 52
        SyncLockStatus9 = 53
        MELRADEXComService9 = 54
        SQLProtect9 = 55
        SyncEndpoint9 = 56
    End Enum

    Public Enum ProductCategories
        None = 0
        MFTServer = 1
        MFTClient = 2
        SureSync = 3
        SyncLockStatus = 4
        MELRADEXComService = 5
        MigratePro = 6
        SQLProtect = 7
        SyncEndpoint = 9
        MFTHub = 10
        MELRADEXSyncWeb = 11
        PassivePlan = 12
        ActivePlan = 13
        TriggerPoint = 14
        BiDirSync = 15
        FileMonitor = 16
        FBS3 = 17
        FBS2 = 18
    End Enum

    Public Enum MELRADEXAppOption
        None = 0
        Turbo = 1
    End Enum

    ''' <summary>
    ''' Codes start at 1001. A variable of this type left at its default holds 0, which matches
    ''' no member.
    ''' </summary>
    Public Enum MELRADEXErrCodes
        UserCancel = 1001
        FileNotFound = 1002
        UnableToCreate = 1003
        NewFile = 1004
        APIError = 1005
        WrongClass = 1006
        WorkspaceOpenFail = 1007
        DBOpenFail = 1008
        NotFound = 1009
        Fail = 1010
        NoTemp = 1011
        OpenFail = 1012
        FileAttrFail = 1013
        NoFileHandle = 1014
        FileAttrChanged = 1015
        RenameFail = 1016
        DeleteFail = 1017
        DateStampFail = 1018
        WrongStatus = 1019
        Unlicensed = 1020
        LicMalfunction = 1021
        MsgInitFailed = 1022
        NoAgent = 1023
        ExObj = 1024
        NullReference = 1025
        AppDomainUnloaded = 1026
        Application = 1027
        Argument = 1028
        ArgumentNull = 1029
        ArgumentOutOfRange = 1030
        Arithmetic = 1031
        ArrayTypeMismatch = 1032
        BadImageFormat = 1033
        CannotUnloadAppDomain = 1034
        DivideByZero = 1036
        DllNotFound = 1037
        DuplicateWaitObject = 1038
        Format = 1039
        IndexOutOfRange = 1040
        InvalidCast = 1041
        InvalidOperation = 1042
        NotFiniteNumber = 1043
        ObjectDisposed = 1044
        Overflow = 1045
        MELRADEXException = 1046
        DataConstraint = 1047
        DataException = 1048
        DBConcurrency = 1049
        DeletedRowInaccessible = 1050
        DuplicateName = 1051
        DataEvaluate = 1052
        InRowChangingEvent = 1053
        InvalidConstraint = 1054
        DataInvalidExpression = 1055
        MissingPrimaryKey = 1056
        NoNullAllowed = 1057
        DataOperationAborted = 1058
        RowNotInTable = 1059
        DataStrongTyping = 1060
        DataSyntaxError = 1061
        TypedDataSetGenerator = 1062
        DataVersionNotFound = 1063
        InvalidUser = 1064
        InvalidPswd = 1065
        NotAuthorized = 1066
    End Enum

    ''' <summary>
    ''' Each provider number sits in the high word of the value, with the low word zero. For
    ''' example, WNNC_NET_LANMAN = &amp;H20000 = 2 * 65536 = 131072.
    ''' </summary>
    Public Enum NetworkTypes
        ''' <summary>
        ''' Zero has no provider number in the high word, so it cannot match any network
        ''' provider listed here.
        ''' </summary>
        Unknown = 0
        WNNC_NET_MSNET = 65536
        WNNC_NET_LANMAN = 131072
        WNNC_NET_NETWARE = 196608
        WNNC_NET_VINES = 262144
        WNNC_NET_10NET = 327680
        WNNC_NET_LOCUS = 393216
        WNNC_NET_SUN_PC_NFS = 458752
        WNNC_NET_LANSTEP = 524288
        WNNC_NET_9TILES = 589824
        WNNC_NET_LANTASTIC = 655360
        WNNC_NET_AS400 = 720896
        WNNC_NET_FTP_NFS = 786432
        WNNC_NET_PATHWORKS = 851968
        WNNC_NET_LIFENET = 917504
        WNNC_NET_POWERLAN = 983040
        WNNC_NET_BWNFS = 1048576
        WNNC_NET_COGENT = 1114112
        WNNC_NET_FARALLON = 1179648
        WNNC_NET_APPLETALK = 1245184
        WNNC_NET_INTERGRAPH = 1310720
        WNNC_NET_SYMFONET = 1376256
        WNNC_NET_CLEARCASE = 1441792
        WNNC_NET_FRONTIER = 1507328
        WNNC_NET_BMC = 1572864
        WNNC_NET_DCE = 1638400
        WNNC_NET_AVID = 1703936
        WNNC_NET_DOCUSPACE = 1769472
        WNNC_NET_MANGOSOFT = 1835008
        WNNC_NET_SERNET = 1900544
        WNNC_NET_DECORB = 2097152
        WNNC_NET_PROTSTOR = 2162688
        WNNC_NET_FJ_REDIR = 2228224
        WNNC_NET_DISTINCT = 2293760
        WNNC_NET_TWINS = 2359296
        WNNC_NET_RDR2SAMPLE = 2424832
        WNNC_NET_CSC = 2490368
        WNNC_NET_3IN1 = 2555904
        WNNC_NET_EXTENDNET = 2686976
        WNNC_NET_OBJECT_DIRE = 3145728
        WNNC_NET_MASFAX = 3211264
        WNNC_NET_HOB_NFS = 3276800
        WNNC_NET_SHIVA = 3342336
        WNNC_NET_IBMAL = 3407872
    End Enum

    ''' <summary>
    ''' The Byte base type sets the width of OSVERSIONINFOEX.wProductType, so it must not
    ''' change.
    ''' </summary>
    Private Enum OSProductTypes As Byte
        VER_NT_WORKSTATION = 1
        VER_NT_DOMAIN_CONTROLLER = 2
        VER_NT_SERVER = 3
    End Enum

    Private Enum LocaleTypes As Integer
        LOCALE_FONTSIGNATURE = 88            '  bit string
        LOCALE_ICENTURY = 36                 '  century format specifier
        LOCALE_ICOUNTRY = 5                  '  users country code
        LOCALE_ICURRDIGITS = 25              '  number of fractional digits
        LOCALE_ICURRENCY = 27                'positive currency mode
        LOCALE_IDATE = 33                    '  short date format ordering
        LOCALE_IDAYLZERO = 38                '  day of month has leading zero
        LOCALE_IDEFAULTCODEPAGE = 11         '  default ansi code page
        LOCALE_IDEFAULTCOUNTRY = 10          '  default country code
        LOCALE_IDEFAULTLANGUAGE = 9          '  default language id
        LOCALE_IDIGITS = 17                  '  number of fractional digits
        LOCALE_IINTLCURRDIGITS = 26          '  number of int'l fractional digits
        LOCALE_ILANGUAGE = 1                 '  language id
        LOCALE_ILDATE = 34                   '  long date format ordering
        LOCALE_ILZERO = 18                   '  leading zeros for decimal
        LOCALE_IMEASURE = 13                 '  system of measurement
        LOCALE_IMONLZERO = 39                '  month has leading zero
        LOCALE_INEGCURR = 28                 'negative currency mode
        LOCALE_INEGNUMBER = &H1010         '  negative number mode
        LOCALE_INEGSEPBYSPACE = 87           '  mon_n_sep_by_space
        LOCALE_INEGSIGNPOSN = 83             '  mon_n_sign_posn
        LOCALE_INEGSYMPRECEDES = 86          '  mon_n_cs_precedes
        LOCALE_IPOSSEPBYSPACE = 85           '  mon_p_sep_by_space
        LOCALE_IPOSSIGNPOSN = 82             '  mon_p_sign_posn
        LOCALE_IPOSSYMPRECEDES = 84          '  mon_p_cs_precedes
        LOCALE_ITIME = 35                    '  time format specifier
        LOCALE_ITLZERO = 37                  '  time leading zeros
        ''' <summary>
        ''' As a Visual Basic Integer literal, &amp;H80000000 is -2147483648 (only the sign bit
        ''' set). It is a flag to combine with another constant, not a value to look up alone.
        ''' It is also the only negative member, so range checks on this enum see it below all
        ''' the others.
        ''' </summary>
        LOCALE_NOUSEROVERRIDE = &H80000000 '  OR this to get data which has not been overridden by user
        LOCALE_S1159 = 40                    '  AM designator
        LOCALE_S2359 = 41                    '  PM designator
        LOCALE_SABBREVCTRYNAME = 7           '  abbreviated country name
        LOCALE_IFIRSTDAYOFWEEK = &H100C    '  first day of week specifier
        LOCALE_SABBREVDAYNAME1 = 49          '  abbreviated name for Monday
        LOCALE_SABBREVDAYNAME2 = 50          '  abbreviated name for Tuesday
        LOCALE_SABBREVDAYNAME3 = 51          '  abbreviated name for Wednesday
        LOCALE_SABBREVDAYNAME4 = 52          '  abbreviated name for Thursday
        LOCALE_SABBREVDAYNAME5 = 53          '  abbreviated name for Friday
        LOCALE_SABBREVDAYNAME6 = 54          '  abbreviated name for Saturday
        LOCALE_SABBREVDAYNAME7 = 55          '  abbreviated name for Sunday
        LOCALE_SABBREVLANGNAME = 3           '  abbreviated language name
        LOCALE_SABBREVMONTHNAME1 = 68        '  abbreviated name for January
        LOCALE_SABBREVMONTHNAME10 = 77       '  abbreviated name for October
        LOCALE_SABBREVMONTHNAME11 = 78       '  abbreviated name for November
        LOCALE_SABBREVMONTHNAME12 = 79       '  abbreviated name for December
        LOCALE_SABBREVMONTHNAME13 = &H100F    'sabbrevmonthname13 abbreviated name for 13th month (if exists)
        LOCALE_SABBREVMONTHNAME2 = 69        '  abbreviated name for February
        LOCALE_SABBREVMONTHNAME3 = 70        '  abbreviated name for March
        LOCALE_SABBREVMONTHNAME4 = 71        '  abbreviated name for April
        LOCALE_SABBREVMONTHNAME5 = 72        '  abbreviated name for May
        LOCALE_SABBREVMONTHNAME6 = 73        '  abbreviated name for June
        LOCALE_SABBREVMONTHNAME7 = 74        '  abbreviated name for July
        LOCALE_SABBREVMONTHNAME8 = 75        '  abbreviated name for August
        LOCALE_SABBREVMONTHNAME9 = 76        '  abbreviated name for September
        LOCALE_SCOUNTRY = 6                  '  localized name of country
        LOCALE_SCURRENCY = 20                '  local monetary symbol
        LOCALE_SDATE = 29                    '  date separator
        LOCALE_SDAYNAME1 = 42                '  long name for Monday
        LOCALE_SDAYNAME2 = 43                '  long name for Tuesday
        LOCALE_SDAYNAME3 = 44                '  long name for Wednesday
        LOCALE_SDAYNAME4 = 45                '  long name for Thursday
        LOCALE_SDAYNAME5 = 46                '  long name for Friday
        LOCALE_SDAYNAME6 = 47                '  long name for Saturday
        LOCALE_SDAYNAME7 = 48                '  long name for Sunday
        LOCALE_SDECIMAL = 14                 '  decimal separator
        LOCALE_SENGCOUNTRY = &H1002    'senglishcountryname,  english name of country
        LOCALE_SENGLANGUAGE = &H1001    'senglishlanguagename,  english name of language
        LOCALE_SGROUPING = 16                '  digit grouping
        LOCALE_SINTLSYMBOL = 21              '  international monetary symbol
        LOCALE_SLANGUAGE = 2                 '  localized name of language
        LOCALE_SLIST = 12                    '  list item separator
        LOCALE_SLONGDATE = 32                '  long date format string
        LOCALE_SMONDECIMALSEP = 22           '  monetary decimal separator
        LOCALE_SMONGROUPING = 24             '  monetary grouping
        LOCALE_SMONTHNAME1 = 56              '  long name for January
        LOCALE_SMONTHNAME10 = 65             '  long name for October
        LOCALE_SMONTHNAME11 = 66             '  long name for November
        LOCALE_SMONTHNAME12 = 67             '  long name for December
        LOCALE_SMONTHNAME2 = 57              '  long name for February
        LOCALE_SMONTHNAME3 = 58              '  long name for March
        LOCALE_SMONTHNAME4 = 59              '  long name for April
        LOCALE_SMONTHNAME5 = 60              '  long name for May
        LOCALE_SMONTHNAME6 = 61              '  long name for June
        LOCALE_SMONTHNAME7 = 62              '  long name for July
        LOCALE_SMONTHNAME8 = 63              '  long name for August
        LOCALE_SMONTHNAME9 = 64              '  long name for September
        LOCALE_SMONTHOUSANDSEP = 23          '  monetary thousands separator
        LOCALE_SNATIVECTRYNAME = 8           '  native name of country
        LOCALE_SNATIVEDIGITS = 19            '  native ascii 0-9
        LOCALE_SNATIVELANGNAME = 4           '  native name of language
        LOCALE_SNEGATIVESIGN = 81            '  negative sign
        LOCALE_SPOSITIVESIGN = 80            '  positive sign
        LOCALE_SSHORTDATE = 31               '  short date format string
        LOCALE_STHOUSAND = 15                '  thousands separator
        LOCALE_STIME = 30                    '  time separator
        LOCALE_STIMEFORMAT = &H1003   '  time format string
    End Enum

#End Region

#Region "Common Structures"

    ''' <summary>
    ''' Explicit offsets fix the layout at 64 bytes in both 32-bit and 64-bit processes: GUID
    ''' 0–15, pointer 16–23, two Integers 24–31, string 32–63.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, CharSet:=CharSet.Unicode)>
    Private Structure MemoryMarker
        <FieldOffset(0)> Public MemoryGUID As Guid    ' 16 bytes

        ' Use 8 bytes to force packing on the IntPtr (because of alignment)
        <FieldOffset(16)> Public ptrUserMemory As IntPtr ' 8 bytes
        ''' <summary>
        ''' Offset 24 does not move with IntPtr.Size, so in a 32-bit process bytes 20–23 stay
        ''' unused rather than shifting the later fields down.
        ''' </summary>
        <FieldOffset(24)> Public UserBuffSize As Integer ' 4 bytes
        <FieldOffset(28)> Public MarkerInt As Integer
        ''' <summary>
        ''' With CharSet.Unicode this is 21 UTF-16 characters, or 42 bytes. The marshaller keeps
        ''' room for a null terminator, so the 20-character marker survives a round trip.
        ''' </summary>
        <FieldOffset(32), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=21)> Public MarkerString As String
    End Structure

    ''' <summary>
    ''' This structure holds a String and a MELRADEXLog reference. Unlike MemoryMarker, it has
    ''' no fixed unmanaged layout.
    ''' </summary>
    Private Structure MemoryTraceEntry
        Public ptrRelease As IntPtr
        Public ptrUserMemory As IntPtr
        Public TimeAllocated As Date
        Public UserBuffSize As Integer
        Public ThreadId As Integer
        Public cMELRADEXLog As MELRADEXLog
        Public Creator As String
    End Structure

    ''' <summary>
    ''' This is a value type, so assigning it or passing it ByVal copies every field, and
    ''' changes to the copy do not reach the caller. On a new instance the three Exists flags
    ''' are False and NetType is Unknown.
    ''' </summary>
    Public Structure MELRADEXPathParts
        Public Path As String
        Public ServerName As String
        Public ShareName As String
        Public NDSTree As String
        Public Drive As String
        Public Directory As String
        Public RawFile As String
        Public File As String
        Public Ext As String
        Public DriveExists As Boolean
        Public DirectoryExists As Boolean
        Public FileExists As Boolean
        Public PathType As MELRADEXPathTypes
        Public NetType As NetworkTypes
        Public ProtocolStr As String
        Public IsUNC As Boolean
        Public IsFTP As Boolean
    End Structure

    ''' <summary>
    ''' DontVerify is 0, so HasFlag(DontVerify) is always True. Test a flag with And instead.
    ''' Members combine by Or, for example VerifyDrive Or VerifyFile = 5.
    ''' </summary>
    <Flags()>
    Public Enum PathPartFlags
        DontVerify = 0
        VerifyDrive = 1
        VerifyDir = 2
        VerifyFile = 4
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a new MELRADEXPathParts has PathType 0, which is not any
    ''' member. Treat 0 as not yet set.
    ''' </summary>
    Public Enum MELRADEXPathTypes
        PathIsDrive = 1
        PathIsShare = 2
        PathIsURL = 3
        PathIsDir = 4
        PathIsFile = 5
    End Enum

    ''' <summary>
    ''' A Visual Basic Structure with no StructLayout attribute is laid out sequentially. The
    ''' eight 2-byte fields therefore give the 16-byte Windows SYSTEMTIME, and their order must
    ''' not change.
    ''' </summary>
    Private Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    ''' <summary>
    ''' Two 4-byte Integers match the two unsigned 32-bit fields of the Windows TIMECAPS, 8
    ''' bytes in all.
    ''' </summary>
    Private Structure TIMECAPS
        Dim PeriodMin As Integer
        Dim PeriodMax As Integer
    End Structure

    ''' <summary>
    ''' Sequential layout with CharSet.Unicode gives the wide-character form of the Windows
    ''' OSVERSIONINFOEX. The field order and widths below must match it exactly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure OSVERSIONINFOEX
        ''' <summary>
        ''' Windows reads this field to tell the plain structure from the extended one. It must
        ''' hold Marshal.SizeOf of this structure (284 bytes) before the structure is passed in.
        ''' </summary>
        Public dwOSVersionInfoSize As Integer
        Public dwMajorVersion As Integer
        Public dwMinorVersion As Integer
        Public dwBuildNumber As Integer
        Public dwPlatformId As Integer
        ''' <summary>
        ''' 128 UTF-16 characters make 256 bytes inline. Text beyond 127 characters is cut off
        ''' when marshalled.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
        Public szCSDVersion As String                 ' Maintenance string for PSS usage
        Public wServicePackMajor As UShort
        Public wServicePackMinor As UShort
        Public wSuiteMask As UShort
        ''' <summary>
        ''' OSProductTypes is declared As Byte, so this field stays one byte wide. Widening that
        ''' enum would move wReserved and change the structure size Windows checks.
        ''' </summary>
        Public wProductType As OSProductTypes
        Public wReserved As Byte
    End Structure

#End Region

#Region "Call Stack Logic"

    ''' <summary>
    ''' Friend limits this structure to code in the same assembly. As a value type, an entry
    ''' taken from a collection is a copy.
    ''' </summary>
    Friend Structure ProgFlowStackEntry
        Dim RoutineStartTime As Double
        Dim RoutineName As String
        Dim TraceStack As Boolean
    End Structure

#End Region

End Class
