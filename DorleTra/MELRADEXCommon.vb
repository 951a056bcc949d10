Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Provides COMMON function, objects, types, and constants for classes within the 
''' SPICOMMON DLL.
''' </summary>
''' <remarks></remarks>
Partial Public Class MELRADEXCommon
    Implements IDisposable

    Private Const ModuleName As String = "MELRADEXCommon"
    Private m_TrappingUnhandledExceptions As Boolean

    ''' <summary>
    ''' Backing value for ProductRegBaseKey
    ''' </summary>
    ''' <remarks>Access via ProductRegBaseKey [RW]</remarks>
    Private _ProductRegBaseKey As String        'don't use this directly; use property

    ''' <summary>
    ''' Backing value for ProductRegBaseKeyWithVer
    ''' </summary>
    Private _ProductRegBaseKeyWithVer As String 'don't use this directly; use property

    'these are type declarations and structures for the places in this class
    Public Const CMaxPath As Integer = 260      'used wherever MAX_PATH should be used in API calls; name changed to comply w/StyleCopier capital const name requirement
    Public Const CMaxFilePath As Integer = 256  'use for FileName, FilePath, PathFile, etc. calculations; name changed to comply w/StyleCopier capital const name requirement

    ''' <summary>
    ''' Indicates that program should be closed and cleanup performed. This is different than
    ''' being terminated.  When process fails, modules should clean up, log the exit, and null
    ''' object variables.
    ''' </summary>
    Private _MELRADEX_TerminateProgram As Boolean

    'Indicates global number of Critical Errors occurred during a Program Run
    Private _MELRADEX_ErrorCountCritical As Integer

    'Indicates global number of MAX Critical Errors occurred during a Program Run
    Private _MELRADEX_ErrorCountMaxCritical As Integer

    'Indicates global number of Warnings occurred during a Program Run
    Private _MELRADEX_ErrorCountWarnings As Integer

    'Indicates global number of MAX Warnings occurred during a Program Run
    Private _MELRADEX_ErrorCountMaxWarnings As Integer

    'MELRADEX_MinimumEstimate is used by process instances to assign a minimum estimated
    'number of operations if none are defined in a configuration.  This value
    'is not CONST so it can be modified for extraordinary situations.
    Private _MELRADEX_MinimumEstimate As TimeSpan = New TimeSpan(0, 0, 5)

    'application name used for the Windows Event Log trace output
    Private _MELRADEX_LogEventAppName As String = ""  'use property instead

    ''' <summary>
    ''' Default size for new stack trace to save when expired and drop off the end
    ''' </summary>
    Public Const MELRADEX_DefaultWrapTraceSize As Integer = 1000

    ''' <summary>
    ''' Defines whether to Pop-up Break-Mode and MsgBoxes or Trace
    ''' </summary>
    Private _DebugMode As Boolean

    ''' <summary>
    ''' Backing value for ProductCategory
    ''' </summary>
    Private _ProductCategory As ProductCategories

    ''' <summary>
    ''' used to hold default MELRADEXProgramId 
    ''' </summary>
    Private _MELRADEXProgramId As MELRADEXProgramIds

    ''' <summary>
    ''' Global settable application options
    ''' </summary>
    Private _MELRADEXAppOptions As MELRADEXAppOption
    Private _MELRADEXAppOptionInt1 As Integer
    Private _MELRADEXAppOptionInt2 As Integer

    'MELRADEXLog objected used for saving Messages to File.
    Private m_MELRADEXLog As MELRADEXLog

    Private m_ProductName As String
    Private m_ProgramName As String
    Private m_ProductVersion As String
    Private m_AssemblyVersion As String

    ''' <summary>
    ''' Indicates whether the program should run without displaying user dialogs
    ''' </summary>
    Private m_NoUserInterface As Boolean

    Private m_ThreadList As New Dictionary(Of Integer, ThreadStatus)
    Private m_TaskLogs As New Dictionary(Of String, TaskLogStatus)
    Private m_ThreadListLock As New Object

    ''' <summary>
    ''' These equal the Win32 flags 0x100 and 0x1000.
    ''' </summary>
    Private Const FORMAT_MESSAGE_ALLOCATE_BUFFER As Integer = 256
    Private Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = 4096
    Private Const LANG_NEUTRAL As Integer = 0
    Private Const SUBLANG_DEFAULT As Integer = 1

    Private Const EVENTLOG_ERROR_TYPE As Integer = 1
    Private Const EVENTLOG_WARNING_TYPE As Integer = 2
    Private Const EVENTLOG_INFORMATION_TYPE As Integer = 4
    Private Const EVENTLOG_AUDIT_SUCCESS As Integer = 8
    Private Const EVENTLOG_AUDIT_FAILURE As Integer = 10

    Public Const MELRADEXEncrypt_OverXC As Integer = 1

    Private Const MWMO_WAITALL As Integer = 1
    Private Const MWMO_ALERTABLE As Integer = 2
    Private Const MWMO_INPUTAVAILABLE As Integer = 4

    Private Const QS_KEY As Integer = 1
    Private Const QS_MOUSEMOVE As Integer = 2
    Private Const QS_MOUSEBUTTON As Integer = 4
    Private Const QS_POSTMESSAGE As Integer = 8
    Private Const QS_TIMER As Integer = 16
    Private Const QS_PAINT As Integer = 32
    Private Const QS_SENDMESSAGE As Integer = 64
    Private Const QS_HOTKEY As Integer = 128
    Private Const QS_ALLPOSTMESSAGE As Integer = 256
    ''' <summary>
    ''' The combined masks are sums of single bits. QS_MOUSE 6 = 2 + 4, and QS_INPUT 7 = QS_KEY +
    ''' QS_MOUSE.
    ''' </summary>
    Private Const QS_MOUSE As Integer = 6
    Private Const QS_INPUT As Integer = 7
    ''' <summary>
    ''' 191 = QS_INPUT + QS_POSTMESSAGE + QS_TIMER + QS_PAINT + QS_HOTKEY (7 + 8 + 16 + 32 + 128).
    ''' </summary>
    Private Const QS_ALLEVENTS As Integer = 191
    ''' <summary>
    ''' 255 = QS_ALLEVENTS + QS_SENDMESSAGE (191 + 64). QS_ALLPOSTMESSAGE 256 is not included.
    ''' </summary>
    Private Const QS_ALLINPUT As Integer = 255

    ''' <summary>
    ''' These are the return values of GetTimeZoneInformation. Only TIME_ZONE_ID_DAYLIGHT means the
    ''' daylight bias is in effect.
    ''' </summary>
    Private Const TIME_ZONE_ID_INVALID As Integer = -1
    Private Const TIME_ZONE_ID_UNKNOWN As Integer = 0
    Private Const TIME_ZONE_ID_STANDARD As Integer = 1
    Private Const TIME_ZONE_ID_DAYLIGHT As Integer = 2

    Private LocaleLangId As Integer
    Private LocalePrimaryLangId As Integer
    Private LocaleSubLangId As Integer
    Private LocaleTimeSeparator As String
    Private LocaleDecimalSeparator As String
    Private Locale24HrClock As Boolean
    Private Locale1stWeekday As Integer
    Private LocaleAbbrWeekdays As String() = New String(6) {}
    Private Initialized As Boolean
    Private fLeadZeros As Boolean
    Private sThousand As String
    Private sCurrency As String
    Private iDigits As Integer
    Private iCurrDigits As Integer
    Private iNegNumber As Integer
    Private iNegCurrency As Integer
    Private tzDifferential As Integer
    Private TimeZoneInfo As TIME_ZONE_INFORMATION

    Private m_MemoryTrace As New Dictionary(Of Long, MemoryTraceEntry)
    Private m_MemoryTraceLock As New Object

    Private _ProductId As ProductIds

    ''' <summary>
    ''' A ReadOnly field can only be assigned in a constructor, so the id stays fixed for the life
    ''' of the instance.
    ''' </summary>
    Public ReadOnly InstanceId As Guid


#Region "Properties"

    ''' <summary>
    ''' Base registry key for all products
    ''' </summary>
    Public ReadOnly Property MELRADEXRegBaseKey() As String
        Get
            'Windows 32-bit and 64-bit systems MUST NOT USE :ROOT_KEY_CU & ""
            'Vista: they systems redirect HMCU\Software into a VirtualStore from service apps
            Return "Software\Software Pursuits"
        End Get
    End Property

    ''' <summary>
    ''' Registry key of the product
    ''' </summary>
    Public Property ProductRegBaseKey() As String
        Get
            ' Len returns 0 for Nothing as well as "", so setting either one makes the next read
            ' rebuild the default key from ProductName. A non-empty value is cached and returned
            ' as is.
            If Len(_ProductRegBaseKey) = 0 Then
                _ProductRegBaseKey = MELRADEXRegBaseKey & "\" & ProductName
            End If
            Return _ProductRegBaseKey
        End Get
        Set(ByVal value As String)
            _ProductRegBaseKey = value
        End Set
    End Property

    ''' <summary>
    ''' Registry key of the product with its major version number appended
    ''' </summary>
    Public Property ProductRegBaseKeyWithVer() As String
        Get
            ' The key is built once and cached. A later change to ProductName or m_ProductVersion
            ' is not reflected until the setter assigns an empty string or Nothing.
            If Len(_ProductRegBaseKeyWithVer) = 0 Then
                'Combine the Path with the major version number
                Dim ver As Integer
                ' m_ProductVersion must be set before the first read, because Split on Nothing
                ' throws. Only the text before the first dot is parsed. For example, "7.2.1" gives
                ' 7 and a key ending in ProductName & "7", while "beta.1" or "0.5" give 0 and no
                ' suffix.
                Integer.TryParse(m_ProductVersion.Split(New Char() {"."c})(0), ver)
                If (ver = 0) Then
                    _ProductRegBaseKeyWithVer = MELRADEXRegBaseKey & "\" & ProductName
                Else
                    _ProductRegBaseKeyWithVer = MELRADEXRegBaseKey & "\" & ProductName & ver.ToString
                End If
            End If
            Return _ProductRegBaseKeyWithVer
        End Get
        Set(ByVal value As String)
            _ProductRegBaseKeyWithVer = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates that program should be closed and cleanup performed. This is different than
    ''' being terminated.  When process fails, modules should clean up, log the exit, and null
    ''' object variables.
    ''' </summary>
    Public Property MELRADEX_TerminateProgram() As Boolean
        Get
            MELRADEX_TerminateProgram = _MELRADEX_TerminateProgram
        End Get
        Set(ByVal Value As Boolean)
            'Setting this property must only occur in one place called when a platform specific critical process error occurs
            If Value <> _MELRADEX_TerminateProgram Then
                _MELRADEX_TerminateProgram = Value
                ' The log entry records the new value together with the result of StackTrace(True,
                ' 1).
                cMELRADEXLog.InsertMsg(String.Format("MELRADEX_TerminateProgram={0} from {1}", _MELRADEX_TerminateProgram, StackTrace(True, 1)), True, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keep cumulative total of critical errors that occur.  This variable is never reset.
    ''' This variable indicates whether the program has critical errors.
    ''' This value may be incremented by multiple threads, so the was changed from Long type to Integer type
    ''' so it can be incremented using Thread safe Interlocked methods.
    ''' </summary>
    Public Property MELRADEX_ErrorCountCritical() As Integer
        Get
            Return _MELRADEX_ErrorCountCritical
        End Get
        Set(ByVal Value As Integer)
            _MELRADEX_ErrorCountCritical = Value
        End Set
    End Property

    ''' <summary>
    ''' Indicates global number of MAX Critical Errors occurred during a Program Run
    ''' </summary>
    Public Property MELRADEX_ErrorCountMaxCritical() As Integer
        Get
            Return _MELRADEX_ErrorCountMaxCritical
        End Get
        Set(ByVal Value As Integer)
            _MELRADEX_ErrorCountMaxCritical = Value
        End Set
    End Property

    ''' <summary>
    ''' Indicates global number of Warnings occurred during a Program Run
    ''' </summary>
    Public Property MELRADEX_ErrorCountWarnings() As Integer
        Get
            Return _MELRADEX_ErrorCountWarnings
        End Get
        Set(ByVal Value As Integer)
            _MELRADEX_ErrorCountWarnings = Value
        End Set
    End Property

    ''' <summary>
    ''' Indicates global number of MAX Warnings occurred during a Program Run
    ''' </summary>
    Public Property MELRADEX_ErrorCountMaxWarnings() As Integer
        Get
            Return _MELRADEX_ErrorCountMaxWarnings
        End Get
        Set(ByVal Value As Integer)
            _MELRADEX_ErrorCountMaxWarnings = Value
        End Set
    End Property

    ''' <summary>
    ''' MELRADEX_MinimumEstimate is used by process instances to assign a minimum estimated
    ''' number of operations if none are defined in a configuration.  This value
    ''' is not CONST so it can be modified for extraordinary situations.
    ''' </summary>
    Public Property MELRADEX_MinimumEstimate() As TimeSpan
        Get
            Return _MELRADEX_MinimumEstimate
        End Get
        Set(ByVal Value As TimeSpan)
            _MELRADEX_MinimumEstimate = Value
        End Set
    End Property


    ''' <summary>
    ''' Application name used for the Windows Event Log
    ''' </summary>
    Public Property MELRADEX_LogEventAppName() As String
        Get
            Return _MELRADEX_LogEventAppName
        End Get
        Set(ByVal value As String)
            _MELRADEX_LogEventAppName = value
        End Set
    End Property

    Public Property DebugMode() As Boolean
        Get
            Return _DebugMode
        End Get
        Set(ByVal Value As Boolean)
            _DebugMode = Value
        End Set
    End Property

    ''' <summary>
    '''  Identifies the MELRADEX Product Category as Enum ProductCategories (different than ProductId)
    ''' </summary>
    Public ReadOnly Property ProductCategory() As ProductCategories
        Get
            ' The category is looked up only while it is still None and a product id is set. After
            ' that the cached value is returned even if the id changes.
            If _ProductCategory = ProductCategories.None AndAlso _ProductId <> ProductIds.None Then _
                _ProductCategory = ProductCategoryFromId(MELRADEX_ProductId)
            Return _ProductCategory
        End Get
    End Property

    ''' <summary>
    ''' Returns the Product Category of a Product Id
    ''' </summary>
    ''' <remarks>This method generates an exception of the product id is not recognized</remarks>
    Public Function ProductCategoryFromId(ByVal Id As ProductIds) As ProductCategories
        ' Every ProductIds value without a branch here, NoN included, throws ApplicationException.
        ' A new id must be added here before ProductCategory is read for it.
        Select Case Id
            Case ProductIds.SureSync7, ProductIds.SureSync8, ProductIds.SureSync9
                Return ProductCategories.SureSync
            Case ProductIds.MigratePro7, ProductIds.MigratePro8
                Return ProductCategories.MigratePro
            Case ProductIds.SyncLockStatus7, ProductIds.SyncLockStatus8, ProductIds.MFTSyncLockStatus, ProductIds.SyncLockStatus9
                Return ProductCategories.SyncLockStatus
            Case ProductIds.MELRADEXComService7, ProductIds.MELRADEXComService8, ProductIds.MELRADEXComService9
                Return ProductCategories.MELRADEXComService
            Case ProductIds.SQLProtect7, ProductIds.SQLProtect8, ProductIds.SQLProtect9
                Return ProductCategories.SQLProtect
            Case ProductIds.SyncEndpoint7, ProductIds.SyncEndpoint8, ProductIds.SyncEndpoint9
                Return ProductCategories.SyncEndpoint
            Case ProductIds.MFTServer
                Return ProductCategories.MFTServer
            Case ProductIds.MFTClient
                Return ProductCategories.MFTClient
            Case ProductIds.MFTHub
                Return ProductCategories.MFTHub
            Case ProductIds.MELRADEXSyncWeb
                Return ProductCategories.MELRADEXSyncWeb
            Case Else
                Throw New ApplicationException(String.Format("Unrecognized ProductId={0}", Id.ToString))
        End Select
    End Function

    ''' <summary>
    ''' Identifies the trace prefix of the current Product Id
    ''' </summary>
    Public ReadOnly Property ProductTracePrefix() As String
        Get
            Return ProductTracePrefixFromId(MELRADEX_ProductId)
        End Get
    End Property

    Public Function ProductTracePrefixFromId(ByVal Id As ProductIds) As String
        ' Unlike ProductCategoryFromId, ids with no branch here, such as those ending in 7, return
        ' an empty string rather than throwing.
        Select Case Id
            ' The prefix follows the version suffix and not the category, so all ids ending in 8
            ' share one prefix across categories.
            Case ProductIds.SureSync8, ProductIds.SyncLockStatus8, ProductIds.MELRADEXComService8, ProductIds.SQLProtect8, ProductIds.SyncEndpoint8
                Return "SS8"
            Case ProductIds.SureSync9, ProductIds.SyncLockStatus9, ProductIds.MELRADEXComService9, ProductIds.SQLProtect9, ProductIds.SyncEndpoint9
                Return "SS9"
            ' The MFT lock-status id takes the MFT prefix and not the prefix of the other
            ' lock-status ids.
            Case ProductIds.MFTServer, ProductIds.MFTClient, ProductIds.MFTHub, ProductIds.MFTSyncLockStatus
                Return "MFT"
            Case ProductIds.MELRADEXSyncWeb
                Return "SWeb"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' The ProgramId value defines any User Interface screens and components for the program that need 
    ''' to be seperately enabled and disabled.
    ''' </summary>
    Public ReadOnly Property MELRADEXProgramId() As MELRADEXProgramIds
        Get
            Return _MELRADEXProgramId
        End Get
    End Property

    ''' <summary>
    ''' Defines collective switch-memory settings for Optional Features, Dialog Defaults
    ''' Interface Variations, and Conditional Trace and debug code.
    ''' </summary>
    Public Property MELRADEXAppOptions() As MELRADEXAppOption
        Get
            Return _MELRADEXAppOptions
        End Get
        Set(ByVal Value As MELRADEXAppOption)
            _MELRADEXAppOptions = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer version for Global session switch settings with specific applications
    ''' </summary>
    Public Property MELRADEXAppOptionInt1() As Integer
        Get
            Return _MELRADEXAppOptionInt1
        End Get
        Set(ByVal Value As Integer)
            _MELRADEXAppOptionInt1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer version for Global session switch settings with specific applications
    ''' </summary>
    Public Property MELRADEXAppOptionInt2() As Integer
        Get
            Return _MELRADEXAppOptionInt2
        End Get
        Set(ByVal Value As Integer)
            _MELRADEXAppOptionInt2 = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' NumBytes must be the marshalled size of TIMECAPS.
    ''' </summary>
    Private Declare Ansi Function timeGetDevCaps Lib "Winmm.dll" (ByRef TimeCaps As TIMECAPS, ByVal NumBytes As Integer) As Integer

    Private Declare Auto Function GetVersionEx Lib "Kernel32.dll" (ByRef VerInfo As OSVERSIONINFOEX) As Boolean

    ''' <summary>
    ''' The usual pattern is a first call with IntPtr.Zero and zero sizes, which returns False and
    ''' fills in cbSid and cbReferencedDomainName with the sizes needed for the second call.
    ''' </summary>
    Private Declare Unicode Function LookupAccountName Lib "advapi32.dll" Alias "LookupAccountNameW" (ByVal lpSystemName As String, ByVal lpAccountName As String, ByVal pSid As IntPtr, ByRef cbSid As Integer, ByVal ReferencedDomainName As StringBuilder, ByRef cbReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean

    ''' <summary>
    ''' The string returned in ptrSIDString is allocated by the system and must be released with
    ''' LocalFree.
    ''' </summary>
    Private Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" (ByVal ptrSID As IntPtr, ByRef ptrSIDString As IntPtr) As Boolean

    Private Declare Ansi Function LocalFree Lib "Kernel32.dll" (ByVal ptrMemory As IntPtr) As Integer

    Private Declare Unicode Function GetLastError Lib "Kernel32.dll" () As Integer

    Private Declare Auto Function FormatMessageFromHandle Lib "kernel32" Alias "FormatMessage" (ByVal dwFlags As Integer, ByVal lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As StringBuilder, ByVal nSize As Integer, ByRef Arguments As Integer) As Integer

    ''' <summary>
    ''' When the buffer is too small the call returns ERROR_MORE_DATA and puts the needed size in
    ''' cbRemoteName.
    ''' </summary>
    Private Declare Unicode Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionW" (ByVal lpszLocalName As String, ByVal ptrRemoteName As IntPtr, ByRef cbRemoteName As Integer) As Integer

    ''' <summary>
    ''' The Integer result wraps. After 2^31 ms, about 24.9 days of uptime, it turns negative, so
    ''' compare differences of two readings and not the absolute values.
    ''' </summary>
    Private Declare Ansi Function GetTickCount Lib "kernel32" () As Integer

    ''' <summary>
    ''' Elapsed seconds are (second count - first count) / frequency. For example, 5,000,000 ticks
    ''' at 10,000,000 per second is 0.5 s. A zero return means failure.
    ''' </summary>
    Private Declare Ansi Function QueryPerformanceCounter Lib "kernel32" (ByRef PerformanceCount As Long) As Integer

    Private Declare Ansi Function QueryPerformanceFrequency Lib "kernel32" (ByRef Frequency As Long) As Integer

    ''' <summary>
    ''' MsgWaitForMultipleObjectsEx takes the QS_ masks as dwWakeMask and the MWMO_ flags as
    ''' dwFlags. Passing ByRef IntPtr allows a single handle with nCount = 1.
    ''' </summary>
    Private Declare Ansi Function MsgWaitForMultipleObjectsEx Lib "user32" (ByVal nCount As Integer, ByRef lpHandles As IntPtr, ByVal dwMilliseconds As Integer, ByVal dwWakeMask As Integer, ByVal dwFlags As Integer) As Integer

    Private Declare Auto Function InternetGetLastResponseInfo Lib "wininet.dll" (ByRef lpdwError As Integer, ByVal lpszBuffer As StringBuilder, ByRef lpdwBufferLength As Integer) As Integer

    Private Declare Auto Function GetModuleHandle Lib "kernel32" (ByVal lpModuleName As String) As IntPtr

    Private Declare Auto Function WNetGetLastError Lib "mpr.dll" (ByRef lpError As Integer, ByVal ErrorBuf As StringBuilder, ByVal nErrorBufSize As Integer, ByVal NameBuf As StringBuilder, ByVal nNameBufSize As Integer) As Integer

    <DllImport("kernel32.dll")>
    Friend Shared Function GetCurrentProcessId() As Integer
    End Function

    ''' <summary>
    ''' With Alertable True, the call can return early with WAIT_IO_COMPLETION when an APC runs, and
    ''' it returns 0 on a normal timeout.
    ''' </summary>
    Private Declare Ansi Function SleepEx Lib "Kernel32.dll" (ByVal Milliseconds As Integer, ByVal Alertable As Boolean) As Integer

    Private Declare Ansi Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer

    ''' <summary>
    ''' lpLCData must already hold at least cchData characters. The return value counts the
    ''' terminating null, so the text is the first (result - 1) characters, and 0 means failure.
    ''' </summary>
    Private Declare Ansi Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" (ByVal Locale As LocaleDefaultType, ByVal LCType As LocaleTypes, ByVal lpLCData As String, ByVal cchData As Integer) As Integer

    ''' <summary>
    ''' Length is in bytes. RtlMoveMemory allows the source and destination ranges to overlap.
    ''' </summary>
    Private Declare Ansi Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, ByVal Source As IntPtr, ByVal Length As Integer)

    ''' <summary>
    ''' The source is marshalled as UTF-16, so copying n characters without the terminator needs
    ''' Length = 2 * n.
    ''' </summary>
    Private Declare Ansi Sub CopyMemoryString Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal Source As String, ByVal Length As Integer)

    Private Declare Ansi Sub ZeroMemory Lib "kernel32" Alias "RtlZeroMemory" (ByVal ptrDest As IntPtr, ByVal NumBytes As Integer)

    ''' <summary>
    ''' Length should be 2, the size of one UTF-16 unit; a larger value writes past the UShort.
    ''' </summary>
    Private Declare Ansi Sub CopyShortFromChar Lib "kernel32" Alias "RtlMoveMemory" (ByRef DestShort As UShort, <MarshalAs(UnmanagedType.U2)> ByRef SourceChar As Char, ByVal Length As Integer)

    ''' <summary>
    ''' Length should be 2, the size of one Char; a larger value writes past the Char.
    ''' </summary>
    Private Declare Ansi Sub CopyShortToChar Lib "kernel32" Alias "RtlMoveMemory" (<MarshalAs(UnmanagedType.U2)> ByRef DestChar As Char, ByRef SourceShort As UShort, ByVal Length As Integer)

    ''' <summary>
    ''' Length should be 1, because the destination is a single Byte.
    ''' </summary>
    Private Declare Ansi Sub CopyByte Lib "kernel32" Alias "RtlMoveMemory" (ByRef DestinationByte As Byte, ByVal Source As IntPtr, ByVal Length As Integer)

#End Region

#Region " Public Constants "

    ''' <summary>
    ''' A time-only literal is midnight of the first day of year 1, which equals Date.MinValue and
    ''' the default of an unassigned Date. A comparison with DateZero is therefore a test for "not
    ''' set".
    ''' </summary>
    Public Const DateZero As Date = #12:00:00 AM#
    ''' <summary>
    ''' This is the base date of the SQL Server datetime and smalldatetime types.
    ''' </summary>
    Public Const DBDateZero As Date = #1/1/1900#
    ''' <summary>
    ''' This value is later than DBDateSafeMax, so it falls outside the smalldatetime range.
    ''' </summary>
    Public Const ForeverDate As Date = #8/15/2089#
    ''' <summary>
    ''' This value stays inside the SQL Server smalldatetime range.
    ''' </summary>
    Public Const DBDateSafeMax As Date = #12/31/2078#
    ''' <summary>
    ''' This is the upper limit of the SQL Server datetime type.
    ''' </summary>
    Public Const DBDateMax As Date = #12/31/9999#
    ''' <summary>
    ''' ToFileTime treats the Date as local time and converts it to UTC. The stored value therefore
    ''' depends on the machine's time zone, and it is fixed once when the type is first used.
    ''' </summary>
    Public Shared ReadOnly MinFileTime As Long = DBDateZero.ToFileTime()
    Public Shared ReadOnly MaxFileTime As Long = #12/31/2099#.ToFileTime()

#End Region

End Class
