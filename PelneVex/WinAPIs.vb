Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Win32 enums, structures and mpr/netapi32 declarations used by ZendaTec and SyncLockStatus.
''' </summary>
Public Class WinAPIs
    ''' <summary>
    ''' Each member is a single bit, so values combine with Or and are tested with And: Directory
    ''' &amp;H10 Or Archive &amp;H20 gives &amp;H30, and (value And Directory) &lt;&gt; 0 detects a
    ''' folder whatever other bits are set.
    ''' </summary>
    <Flags()> Enum FileAttributes
        [ReadOnly] = &H1
        Hidden = &H2
        System = &H4
        Directory = &H10
        Archive = &H20
        Device = &H40
        Normal = &H80
        Temporary = &H100
        SparseFile = &H200
        ReparsePoint = &H400
        Compressed = &H800
        Offline = &H1000
        NotContentIndexed = &H2000
        Encrypted = &H4000
        IntegrityStream = &H8000
        Virtual = &H10000
        NoScrubData = &H20000
    End Enum

    ''' <summary>
    ''' Numbered consecutively from 0 to 10, so a field left unset reads as BACKUP_INVALID.
    ''' </summary>
    Enum StreamIds
        BACKUP_INVALID = 0
        BACKUP_DATA = 1
        BACKUP_EA_DATA = 2
        BACKUP_SECURITY_DATA = 3
        BACKUP_ALTERNATE_DATA = 4
        BACKUP_LINK = 5
        BACKUP_PROPERTY_DATA = 6
        BACKUP_OBJECT_ID = 7
        BACKUP_REPARSE_DATA = 8
        BACKUP_SPARSE_BLOCK = 9
        BACKUP_TXFS_DATA = 10
    End Enum

    ''' <summary>
    ''' Bits combine into one request: owner plus DACL is 1 Or 4 = 5.
    ''' </summary>
    <Flags()> Enum SECURITY_INFORMATION
        OWNER_SECURITY_INFORMATION = 1
        GROUP_SECURITY_INFORMATION = 2
        DACL_SECURITY_INFORMATION = 4
        SACL_SECURITY_INFORMATION = 8
    End Enum

    <Flags()> Enum SV_101_TYPES
        SV_TYPE_WORKSTATION = &H1
        SV_TYPE_SERVER = &H2
        SV_TYPE_SQLSERVER = &H4
        SV_TYPE_DOMAIN_CTRL = &H8
        SV_TYPE_DOMAIN_BAKCTRL = &H10
        SV_TYPE_TIME_SOURCE = &H20
        SV_TYPE_AFP = &H40
        SV_TYPE_NOVELL = &H80
        SV_TYPE_DOMAIN_MEMBER = &H100
        SV_TYPE_PRINTQ_SERVER = &H200
        SV_TYPE_DIALIN_SERVER = &H400
        SV_TYPE_XENIX_SERVER = &H800
        SV_TYPE_NT = &H1000
        SV_TYPE_WFW = &H2000
        SV_TYPE_SERVER_MFPN = &H4000
        SV_TYPE_SERVER_NT = &H8000
        SV_TYPE_POTENTIAL_BROWSER = &H10000
        SV_TYPE_BACKUP_BROWSER = &H20000
        SV_TYPE_MASTER_BROWSER = &H40000
        SV_TYPE_DOMAIN_MASTER = &H80000
        SV_TYPE_SERVER_OSF = &H100000
        SV_TYPE_SERVER_VMS = &H200000
        SV_TYPE_WINDOWS = &H400000
        SV_TYPE_DFS = &H800000
        SV_TYPE_CLUSTER_NT = &H1000000
        SV_TYPE_TERMINALSERVER = &H2000000
        SV_TYPE_CLUSTER_VS_NT = &H4000000
        SV_TYPE_DCE = &H10000000
        SV_TYPE_ALTERNATE_XPORT = &H20000000
        SV_TYPE_LOCAL_LIST_ONLY = &H40000000
        ''' <summary>
        ''' &amp;H80000000 is an Integer literal in Visual Basic, so this top bit makes any combined
        ''' value that includes it negative when read as Integer.
        ''' </summary>
        SV_TYPE_DOMAIN_ENUM = &H80000000
    End Enum

    ''' <summary>
    ''' Only the first member is numbered; each later one adds 1, so SidTypeGroup is 2 and
    ''' SidTypeLabel is 10.
    ''' </summary>
    Enum SID_NAME_USE
        SidTypeUser = 1
        SidTypeGroup
        SidTypeDomain
        SidTypeAlias
        SidTypeWellKnownGroup
        SidTypeDeletedAccount
        SidTypeInvalid
        SidTypeUnknown
        SidTypeComputer
        SidTypeLabel
    End Enum

    ''' <summary>The FILETIME fields are read as one 64-bit count of 100-ns units.</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode, Pack:=4)>
    Structure WIN32_FIND_DATA
        ''' <summary>
        ''' Pack:=4 puts ftCreationTime at offset 4 instead of 8, so the 64-bit fields line up with
        ''' the native pairs of 32-bit halves.
        ''' </summary>
        Public dwFileAttributes As FileAttributes
        Public ftCreationTime As Long
        Public ftLastAccessTime As Long
        Public ftLastWriteTime As Long
        ''' <summary>
        ''' The size is split in two signed halves: size = nFileSizeHigh * 2^32 + nFileSizeLow read
        ''' unsigned, so high 1 and low 0 give 4294967296, and a low half above 2^31 reads negative
        ''' unless masked with &amp;HFFFFFFFFL.
        ''' </summary>
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
        Public dwReserved0 As Integer
        Public dwReserved1 As Integer
        ''' <summary>
        ''' ByValTStr embeds a fixed buffer of 260 Unicode characters inline, keeping the
        ''' structure's size fixed; the string ends at the first null.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternateFileName As String
    End Structure

    ''' <summary>
    ''' Same layout and packing as the first six fields of WIN32_FIND_DATA, so the size arithmetic
    ''' above applies here too.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Structure WIN32_FILE_ATTRIBUTE_DATA
        Public dwFileAttributes As FileAttributes
        Public ftCreationTime As Long
        Public ftLastAccessTime As Long
        Public ftLastWriteTime As Long
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Structure NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        ''' <summary>
        ''' Without ByValTStr these strings marshal as pointers to Unicode text rather than inline
        ''' buffers.
        ''' </summary>
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Structure SHARE_INFO_2
        Public shi2_netname As String
        Public shi2_type As Integer
        Public shi2_remark As String
        Public shi2_permissions As Integer
        Public shi2_max_uses As Integer
        Public shi2_current_uses As Integer
        Public shi2_path As String
        Public shi2_passwd As String
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Structure DFS_INFO_3
        Public EntryPath As String
        Public Comment As String
        Public State As Integer
        Public NumberOfStorages As Integer
        ''' <summary>
        ''' Points to NumberOfStorages consecutive DFS_STORAGE_INFO entries; entry i starts at
        ''' Storages plus i times Marshal.SizeOf of that structure.
        ''' </summary>
        Public Storages As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Structure DFS_STORAGE_INFO
        Public State As Integer
        Public ServerName As String
        Public ShareName As String
    End Structure

    ''' <summary>
    ''' Declare Unicode with an explicit W alias binds the wide entry point, matching the Unicode
    ''' structures above.
    ''' </summary>
    Public Declare Unicode Function WNetGetResourceInformation Lib "mpr.dll" Alias "WNetGetResourceInformationW" (ByRef lpNetResource As NETRESOURCE, ByVal lpBuffer As IntPtr, ByRef lpcbBuffer As Integer, ByRef lplpSystem As IntPtr) As Integer
    Public Declare Unicode Function WNetGetProviderName Lib "mpr.dll" Alias "WNetGetProviderNameW" (ByVal dwNetType As Integer, ByVal lpProviderName As StringBuilder, ByRef lpBufferSize As Integer) As Integer
    ''' <summary>
    ''' lpnLength is ByRef so the call can write back the length it needs when the StringBuilder is
    ''' too small.
    ''' </summary>
    Public Declare Unicode Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionW" (ByVal lpLocalName As String, ByVal lpRemoteName As StringBuilder, ByRef lpnLength As Integer) As Integer
    ''' <summary>
    ''' The handle returned in lphEnum is passed to WNetEnumResource on each call and finally
    ''' released with WNetCloseEnum.
    ''' </summary>
    Public Declare Unicode Function WNetOpenEnum Lib "mpr.dll" Alias "WNetOpenEnumW" (ByVal dwScope As Integer, ByVal dwType As Integer, ByVal dwUsage As Integer, ByRef lpNetResource As NETRESOURCE, ByRef lphEnum As IntPtr) As Integer
    ''' <summary>
    ''' lpcCount goes in as the number of entries wanted and comes back as the number written to
    ''' lpBuffer.
    ''' </summary>
    Public Declare Unicode Function WNetEnumResource Lib "mpr.dll" Alias "WNetEnumResourceW" (ByVal hEnum As IntPtr, ByRef lpcCount As Integer, ByVal lpBuffer As IntPtr, ByRef lpBufferSize As Integer) As Integer
    ''' <summary>
    ''' Declare Auto with no alias lets the runtime choose the ANSI or wide entry point, and the
    ''' StringBuilder buffers follow that choice.
    ''' </summary>
    Public Declare Auto Function WNetGetLastError Lib "mpr.dll" (ByRef lpError As Integer, ByVal lpErrorBuf As StringBuilder, ByVal nErrorBufSize As Integer, ByVal lpNameBuf As StringBuilder, ByVal nNameBufSize As Integer) As Integer
    Public Declare Unicode Function WNetGetUser Lib "mpr.dll" Alias "WNetGetUserW" (ByVal lpName As String, ByVal lpUserName As StringBuilder, ByRef lpnLength As Integer) As Integer
    Public Declare Unicode Function WNetCloseEnum Lib "mpr.dll" (ByVal hEnum As IntPtr) As Integer
    ''' <summary>
    ''' The buffer returned in bufptr is allocated by netapi32; it is read with
    ''' Marshal.PtrToStructure and released with NetApiBufferFree.
    ''' </summary>
    Public Declare Unicode Function NetShareGetInfo Lib "netapi32.dll" (ByVal servername As String, ByVal netname As String, ByVal level As Integer, ByRef bufptr As IntPtr) As Integer
    ''' <summary>
    ''' Level selects the returned structure; level 3 matches DFS_INFO_3.
    ''' </summary>
    Public Declare Unicode Function NetDfsGetInfo Lib "netapi32.dll" (ByVal DfsEntryPath As String, ByVal ServerName As String, ByVal ShareName As String, ByVal Level As Integer, ByRef Buffer As IntPtr) As Integer
    Public Declare Unicode Function NetApiBufferFree Lib "netapi32.dll" (ByVal Buffer As IntPtr) As Integer
End Class
