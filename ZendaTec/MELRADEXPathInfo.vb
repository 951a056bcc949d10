Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports PelneVex.WinAPIs
Imports DorleTra
''' <summary>
''' Private fields are serialised in the given Order, so the whole parsed state survives a round
''' trip without re-parsing.
''' </summary>
<DataContract()> _
Public Class MELRADEXPathInfo
  <DataMember(Order:=1)> Private Const ModuleName As String = "MELRADEXPathInfo"
  <DataMember(Order:=2)> Private m_FullPath As String = "" ' Full path name of file or root share
  <DataMember(Order:=3)> Private m_RootPathLen As Integer = 0 ' Length of the root path
  <DataMember(Order:=4)> Private m_IdxShare As Integer = 0 ' Index of the share in full path
  <DataMember(Order:=5)> Private m_IdxDirectory As Integer = 0 ' Index of the directory in full path
  <DataMember(Order:=6)> Private m_IdxFileName As Integer = 0 ' Index of the file name in the full path
  ''' <summary>
  ''' When there is no extension, this equals the path length, so FileExt is empty.
  ''' </summary>
  <DataMember(Order:=7)> Private m_IdxFileExt As Integer = 0 ' Index of the file extension including "."
  <DataMember(Order:=8)> Private m_PathSeparator As String = "\" ' Path separator
  <DataMember(Order:=9)> Private m_IsUNC As Boolean = False ' True if the full name is UNC path
  <DataMember(Order:=10)> Private m_IsURL As Boolean = False ' True if the path is an urL address
  <DataMember(Order:=11)> Private m_IsNDS As Boolean = False ' True if file provider is Novell
  <DataMember(Order:=12)> Private m_IsBanyan As Boolean = False ' True if file provider is Banyan
  <DataMember(Order:=13)> Private m_NetType As Integer ' Provider network type (0 = local like local hard drive)
  <DataMember(Order:=14)> Private m_ptrProvider As String = "" ' Name of the network provider
  <DataMember(Order:=15)> Private m_DriveOrShare As String = "" ' The Drive or network share of the path
  <DataMember(Order:=16)> Private m_ServerName As String = "" ' Server name if path is UNC
  <DataMember(Order:=17)> Private m_InternalPath As String = "" ' Path used internally in many file functions
  <DataMember(Order:=18)> Private m_TestedDFS As Boolean = False
  <DataMember(Order:=19)> Private m_LocalPath As String = "" ' Local path name
  <DataMember(Order:=20)> Private m_UNCPath As String = "" ' UNC path name if path isn't UNC
  <DataMember(Order:=21)> Private m_LastError As Integer = 0 ' Last error 
  <DataMember(Order:=22)> Private m_LastErrorMessage As String = "" ' Last error message if any
  <DataMember(Order:=23)> Private m_IsDFS As Boolean = False ' True if this is a DFS share

  Public Sub New()

  End Sub
  Public Sub New(ByVal FilePath As String, Optional ByVal ExpandVariables As Boolean = False, Optional ByVal SetServerName As Boolean = False, Optional ByVal RootPathLength As Integer = 0, Optional ByVal SetUNCPath As Boolean = False, Optional NetType As Integer = 0, Optional ByVal SrvrName As String = "")
    'Don't bother doing anything on errors because this code is critical path.
    'Don't change it if you don't know what you're doing.
    If FilePath.Contains("/") AndAlso FilePath.Contains("\") = False Then
      m_PathSeparator = "/"
    End If

    'Strip out the ending separator if it exists.
    If (FilePath.EndsWith(m_PathSeparator)) Then
      FilePath = FilePath.Substring(0, FilePath.Length - 1)
    End If

    'Set the root path length
    m_RootPathLen = RootPathLength

    ' m_RootPathLen must be set before FullPath, because the setter adjusts it for long-path
    ' prefixes and a trailing separator.
    If (ExpandVariables) Then
      Me.FullPath = Environment.ExpandEnvironmentVariables(FilePath)
    Else
      Me.FullPath = FilePath
    End If
    'Setup the provider information since the netresource structure returns it.
    m_NetType = NetType
    ' The FullPath setter always resets m_IsDFS, so this block always runs in the constructor.
    If m_IsDFS = False Then
      ' If DFS, ServerName = Root device
      m_ServerName = SrvrName
      ' SetUNCPath runs before ServerName because ServerName reads UNCPath.
      If (SetUNCPath = True) Then
        Call Me.SetUNCPath()
      End If
      If (SetServerName = True) Then
        ' Clearing the name makes ServerName work it out instead of returning SrvrName straight
        ' from its cache.
        m_ServerName = ""
        Call Me.ServerName(False)
      End If
    End If
    'All done.
  End Sub
  Public ReadOnly Property IsUNC() As Boolean
    Get
      Return m_IsUNC
    End Get
  End Property
  Public ReadOnly Property IsDFS() As Boolean
    Get
      Return m_IsDFS
    End Get
  End Property
  Public ReadOnly Property IsNDS() As Boolean
    Get
      Return m_IsNDS
    End Get
  End Property
  Public ReadOnly Property IsBanyan() As Boolean
    Get
      Return m_IsBanyan
    End Get
  End Property
  Public ReadOnly Property IsURL() As Boolean
    Get
      Return m_IsURL
    End Get
  End Property
  Public Property NetType() As Integer
    Get
      Return m_NetType
    End Get
    Set(ByVal Value As Integer)
      m_NetType = Value
    End Set
  End Property
  Public Property RootPathLength() As Integer
    Get
      Return m_RootPathLen
    End Get
    Set(ByVal Value As Integer)
      m_RootPathLen = Value
    End Set
  End Property
  Public ReadOnly Property LastError() As Integer
    Get
      Return m_LastError
    End Get
  End Property
  Public ReadOnly Property LastErrorMessage() As String
    Get
      Return m_LastErrorMessage
    End Get
  End Property
  Public Property FullPath() As String
    Get
      Return m_FullPath
    End Get
    Set(ByVal Value As String)
      'Clear out the class
      m_DriveOrShare = ""
      m_IdxDirectory = 0
      m_IdxFileExt = 0
      m_IdxFileName = 0
      m_IdxShare = 0
      m_InternalPath = ""
      m_IsBanyan = False
      m_IsDFS = False
      m_IsNDS = False
      m_IsUNC = False
      m_IsURL = False
      m_LastError = 0
      m_LastErrorMessage = ""
      m_LocalPath = ""
      m_ServerName = ""
      m_TestedDFS = False
      m_UNCPath = ""

      'Strip any trailing slash
      If (Value.EndsWith(m_PathSeparator)) Then
        m_FullPath = Value.Substring(0, Value.Length - 1)
      Else
        m_FullPath = Value
      End If
      'Strip the server prefix off if it exists.  All internal indexes are server \ share based.
      If m_FullPath.StartsWith("\\?\UNC\") Then
        'For UNC paths
        m_FullPath = "\" + m_FullPath.Substring(7)
        ' The 8-character "\\?\UNC\" has become the 2-character "\\", so a root length that
        ' counted the prefix shrinks by 6. For example "\\?\UNC\srv\sh" is now "\\srv\sh".
        If m_RootPathLen >= 6 Then
          m_RootPathLen -= 6
        End If

      ElseIf m_FullPath.StartsWith("\\?\") AndAlso m_FullPath.Chars(5) = ":" Then
        m_FullPath = m_FullPath.Substring(4)
        ' Dropping the 4-character "\\?\" turns "\\?\C:\x" into "C:\x", so a root length that
        ' counted the prefix shrinks by 4.
        If m_RootPathLen >= 4 Then
          m_RootPathLen -= 4
        End If
      End If

      'Check for a - illegal path.  Bail out if it is.
      If m_FullPath.Length < 2 Then
        m_DriveOrShare = m_FullPath
        Exit Property
      End If
      ' Determine if this is a UNC path and parse appropriately.
      If m_FullPath.StartsWith("\\?\") Then
        'UNC share - skip the first \ slash and then find the next \.
        m_IdxDirectory = m_FullPath.IndexOf(m_PathSeparator, 4)
        If m_IdxDirectory = -1 Then
          m_IdxDirectory = m_FullPath.Length
        Else
          m_IdxDirectory = m_FullPath.IndexOf(m_PathSeparator, m_IdxDirectory + 1)
          If (m_IdxDirectory = -1) Then
            m_IdxDirectory = m_FullPath.Length
          Else
            m_IdxDirectory = m_FullPath.IndexOf(m_PathSeparator, m_IdxDirectory + 1)
            If (m_IdxDirectory = -1) Then
              m_IdxDirectory = m_FullPath.Length
            End If
          End If
        End If
        m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory)
      ElseIf (m_FullPath.StartsWith("\\") = True) Then
        m_IsUNC = True
        m_IdxShare = m_FullPath.IndexOf(m_PathSeparator, 2)
        If (m_IdxShare = -1) Then
          m_IdxShare = m_FullPath.Length
        Else
          m_IdxDirectory = m_FullPath.IndexOf(m_PathSeparator, m_IdxShare + 1)
          If (m_IdxDirectory = -1) Then
            ' Index - share is the same thing
            m_IdxDirectory = m_FullPath.Length
            m_DriveOrShare = m_FullPath
          Else
            m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory)
          End If
        End If
        'Convert the / to \
        m_FullPath = m_FullPath.Replace("/", "\")
      ElseIf (m_FullPath.Chars(1) = ":") Then
        'DOS path eg. C:
        m_DriveOrShare = m_FullPath.Substring(0, 2)
        m_IdxDirectory = 2
        'Convert the / to \
        m_FullPath = m_FullPath.Replace("/", "\")
      Else
        'Check if FTP:
        m_IsURL = m_FullPath.ToLower.StartsWith("ftp://")
        If m_IsURL Then
          m_PathSeparator = "/"
          m_FullPath = m_FullPath.Replace("\", "/")
          m_IdxDirectory = m_FullPath.IndexOf(m_PathSeparator, 6) 'Skip the / after the ftp://
          If m_IdxDirectory = -1 Then
            m_IdxDirectory = m_FullPath.Length
          End If
          m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory)
          m_ServerName = Mid(m_DriveOrShare, 7)
        Else
          'Handle NDS, Banyan and other paths that aren't UNC paths.
          m_IdxDirectory = m_FullPath.Length
          m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory)
        End If
      End If

      ' Find start of file name and file extension.
      Me.m_IdxFileName = m_FullPath.LastIndexOf(m_PathSeparator)
      If (m_IdxFileName = -1) OrElse (m_IdxFileName < m_IdxDirectory) Then
        m_IdxFileName = m_FullPath.Length
        m_IdxFileExt = m_FullPath.Length
      Else
        m_IdxFileName += 1
        m_IdxFileExt = m_FullPath.LastIndexOf(".")
        If (m_IdxFileExt = -1) OrElse (m_IdxFileExt < m_IdxFileName) Then
          m_IdxFileExt = m_FullPath.Length
        End If
      End If

      'Drop a trailing separator from the root path, if available.
      If (m_RootPathLen > m_FullPath.Length) OrElse ((m_RootPathLen > 0) AndAlso (m_FullPath.Chars(m_RootPathLen - 1) = m_PathSeparator)) Then ' Skip separator
        m_RootPathLen -= 1
      End If
    End Set
  End Property
  Public ReadOnly Property UNCPath() As String
    Get
      If (IsUNC) Then
        Return m_FullPath
      ElseIf (String.IsNullOrEmpty(m_UNCPath)) Then
        Return m_FullPath
      Else
        Return m_UNCPath
      End If
    End Get
  End Property
  Public ReadOnly Property InternalPath(Optional ConvertDFS As Boolean = False) As String
    Get
      'Fix DFS namespaces
      If ConvertDFS AndAlso m_TestedDFS = False Then
        SetDFSRoot()
      End If
      ' The value is cached. The FullPath setter and a DFS change clear it, so it is rebuilt
      ' here when needed.
      If (Len(m_InternalPath) = 0) Then
        If (m_IsURL = True) Then
          m_InternalPath = m_FullPath
        ElseIf (m_FullPath.StartsWith("\\?\")) Then
          m_InternalPath = m_FullPath
        ElseIf (m_IsUNC = True) OrElse (m_IsDFS) Then
          ' "\\srv\sh" becomes "\\?\UNC\srv\sh".
          m_InternalPath = "\\?\UNC" + UNCPath.Substring(1)
        Else
          ' "C:\x" becomes "\\?\C:\x".
          m_InternalPath = "\\?\" + m_FullPath
        End If
      End If
      Return m_InternalPath
    End Get
  End Property
  Public ReadOnly Property RootPath(Optional ByVal Suffixed As Boolean = False) As String
    Get
      If (m_RootPathLen = 0) Then
        Return String.Empty
      ElseIf (Suffixed = True) Then
        Return m_FullPath.Substring(0, m_RootPathLen) + m_PathSeparator
      Else
        Return m_FullPath.Substring(0, m_RootPathLen)
      End If
    End Get
  End Property
  Public ReadOnly Property DriveOrShare(Optional ByVal Suffixed As Boolean = False) As String
    Get
      If (Suffixed = True) Then
        Return m_DriveOrShare + m_PathSeparator
      Else
        Return m_DriveOrShare
      End If
    End Get
  End Property
  ''' <summary>
  ''' A gap of 0 or 1 between the directory and file name indexes means there is no directory beyond
  ''' the root, so the separator is returned.
  ''' </summary>
  Public ReadOnly Property Directory() As String
    Get
      If (m_IdxFileName - m_IdxDirectory) <= 1 Then Return m_PathSeparator
      Return (m_FullPath.Substring(m_IdxDirectory, (m_IdxFileName - m_IdxDirectory)))
    End Get
  End Property
  Public ReadOnly Property FileNameAndExt() As String
    Get
      Return m_FullPath.Substring(m_IdxFileName)
    End Get
  End Property
  Public ReadOnly Property FileName() As String
    Get
      Return m_FullPath.Substring(m_IdxFileName, m_IdxFileExt - m_IdxFileName)
    End Get
  End Property
  Public ReadOnly Property FileExt() As String
    Get
      If m_IdxFileExt >= m_FullPath.Length Then
        Return String.Empty
      Else
        Return (m_FullPath.Substring(m_IdxFileExt))
      End If
    End Get
  End Property
  Public Function ServerName(Optional ByVal Prefixed As Boolean = False) As String
    Dim strServername As String
    Dim strTemp As String
    Dim netRsc As NETRESOURCE
    Dim ptrError As IntPtr = IntPtr.Zero
    Dim ptrNetResource As IntPtr = IntPtr.Zero
    Dim lngSize As Integer
    Dim idx As Integer
    Dim idxStart As Integer

    Try
      If (String.IsNullOrEmpty(m_ServerName) = False) Then
        Return m_ServerName
      End If

      'Read/Translate the server name from the full path
      strTemp = UNCPath

      'Read server name and connected share, if any.
      With netRsc
        .dwScope = 0
        .dwType = 1 ' RESOURCETYPE_DISK
        .dwDisplayType = 0
        .dwUsage = 0
        .lpLocalName = Nothing
        .lpRemoteName = strTemp
        .lpComment = Nothing
        .lpProvider = m_ptrProvider
      End With

      ' The 4096 bytes hold the NETRESOURCE plus the strings it points into. The buffer is freed
      ' in Finally on every exit.
      lngSize = 4096
      ptrNetResource = Marshal.AllocHGlobal(lngSize)
      If (WNetGetResourceInformation(netRsc, ptrNetResource, lngSize, ptrError) = 0) Then
        If (ptrError <> IntPtr.Zero) Then
          Dim errorMsg As String = Marshal.PtrToStringUni(ptrError)
          ' lplpSystem points at the part of the name the provider did not claim as the resource.
          ' Taking its length off the end leaves just the resource part in DriveOrShare.
          Me.m_IdxDirectory = m_FullPath.Length - errorMsg.Length
        Else
          Me.m_IdxDirectory = m_FullPath.Length
        End If
        SetProviderName(ptrNetResource)
        m_IsNDS = String.Compare(Me.m_ptrProvider, "NetWare", True) = 0
        m_IsBanyan = String.Compare(Me.m_ptrProvider, "Banyan", True) = 0

        'Translate the share
        m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory)
      End If

      If (Me.m_IsNDS = True) Then
        strServername = strTemp.Substring(strTemp.IndexOf(m_PathSeparator, 2))
        Dim lenTemp As Integer = 0
        Dim idxUnderline As Integer = 0
        Dim idxDot As Integer = 0
        Dim idxSlash As Integer = 0
        While True
          'Find server name
          idxUnderline = strServername.IndexOf("_", idxUnderline)
          If idxUnderline = -1 Then
            ' If NDS path - dirname_servername.context.context.context
            Exit While
          End If

          idxDot = strServername.IndexOf(".", idxUnderline)
          idxSlash = strServername.IndexOf("\\", idxUnderline)
          lenTemp = strServername.IndexOf("\", idxUnderline)
          If lenTemp = -1 Then
            lenTemp = strServername.Length
          End If
          If idxDot > 0 Then
            If idxDot < lenTemp Then
              lenTemp = strServername.LastIndexOf(".", idxUnderline)
              If lenTemp < idxSlash Then
                lenTemp = idxSlash
              End If
              m_ServerName = strServername.Substring(lenTemp + 1, idxUnderline - (lenTemp + 1))
              Exit While
            End If
          End If
          idxUnderline += 1
        End While
      End If

      'Check for FTP: url server format
      If (Me.IsURL = True) Then
        m_ServerName = Mid(m_DriveOrShare, 7)
      End If

      If (String.IsNullOrEmpty(Me.m_ServerName) = True) AndAlso (Me.m_IsBanyan = True) Then
        strServername = strTemp.Substring(strTemp.IndexOf(m_PathSeparator, 2))
        idx = 0
        ' Example: "\\x\svc@grp\dir" gives strServername "\svc@grp\dir". Here "@" is at 4, the
        ' first "\" at 0 and the next at 8, so the server is "svc".
        idx = strServername.IndexOf("@")
        If idx <> -1 Then
          'Find server name
          idxStart = 0
          idxStart = strServername.IndexOf("\")
          If (idxStart = -1) Then
            idxStart = strServername.Length
          End If
          If idx < idxStart Then
            m_ServerName = strServername.Substring(0, idx)
          Else
            Dim idxEnd As Integer = strServername.IndexOf("\", idxStart + 1)
            If (idxEnd = -1) Then
              idxEnd = strServername.Length
            End If
            If (idx < idxEnd) Then
              m_ServerName = strServername.Substring(idxStart + 1, idx - idxStart - 1)
            End If
          End If
        End If
      End If

      'Check for a NTCS UNC server name
      If (m_ServerName.Length = 0) Then
        If (strTemp.StartsWith("\\")) Then

          ' Read server name and connected share, if any.
          Dim idxServer As Integer = strTemp.IndexOf("\", 2)
          If (idxServer = -1) Then
            m_ServerName = strTemp.Substring(2)
          Else
            m_ServerName = strTemp.Substring(2, idxServer - 2)
          End If
        Else
          Dim intIdxServer As Integer = strTemp.IndexOf("://")
          If intIdxServer = -1 Then
            ' Paths with no "\\" and no "://", such as drive paths, use the local computer name.
            m_ServerName = MachineName.LocalMachine.ComputerName
          Else
            Dim idxProtocolEnd As Integer = strTemp.IndexOf("/", intIdxServer + 3)
            If (idxProtocolEnd = -1) Then
              m_ServerName = strTemp.Substring(intIdxServer + 3)
            Else
              m_ServerName = strTemp.Substring(intIdxServer + 3, idxProtocolEnd - intIdxServer - 3)
            End If
          End If
        End If
      End If
      If Prefixed = True Then
        Return "\\" + m_ServerName
      Else
        Return m_ServerName
      End If
    Catch ex As Exception
      Throw
    Finally
      If (ptrNetResource <> IntPtr.Zero) Then
        Marshal.FreeHGlobal(ptrNetResource)
      End If
    End Try
  End Function
  Public Sub SetServerName(ByVal Srvname As String)
    m_ServerName = Srvname
  End Sub
  Private Sub SetProviderName(ByVal NetType As Integer)
    ' set provider name
    If (NetType <> 0) Then
      If String.IsNullOrEmpty(m_ptrProvider) Then
        Dim strProvider As New StringBuilder(256)
        Dim lenProvider As Integer = 256
        ' 0 means success. On failure NetType is reset to 0 and no provider is stored.
        If (WNetGetProviderName(NetType, strProvider, lenProvider) <> 0) Then
          '0 = success, anything else is failure.
          Me.m_NetType = 0
          Exit Sub
        End If
        Me.m_NetType = NetType
        Me.m_ptrProvider = strProvider.ToString
      End If
    End If
  End Sub
  Private Sub SetProviderName(ByVal ptrNetResource As IntPtr)
    Dim netRsc As NETRESOURCE = CType(Marshal.PtrToStructure(ptrNetResource, GetType(NETRESOURCE)), NETRESOURCE)
    ' The first provider name stored is kept; later ones are ignored.
    If String.IsNullOrEmpty(m_ptrProvider) AndAlso String.IsNullOrEmpty(netRsc.lpProvider) = False Then
      m_ptrProvider = netRsc.lpProvider
    End If
  End Sub
  Public Function Segments() As Integer
    Dim Temp As String = Me.m_FullPath.Replace("/", "\")
    If Me.m_IsUNC = True Then
      Temp = Temp.Substring(2)
    End If
    Dim Items As String() = Temp.Split("\".ToCharArray)
    Return Items.Count
  End Function
  ''' <summary>
  ''' Index is 1-based and must be at least 1. For UNC paths the leading "\\" is removed, so segment
  ''' 1 is the server.
  ''' </summary>
  Public Function Segment(ByVal Index As Integer) As String
    Dim Temp As String = Me.m_FullPath.Replace("/", "\")
    If Me.m_IsUNC = True Then
      Temp = Temp.Substring(2)
    End If
    Dim Items As String() = Temp.Split("\".ToCharArray)
    If Items.Count = 0 OrElse Index > Items.Count Then
      Return String.Empty
    Else
      Return Items(Index - 1)
    End If
  End Function
  ' Get the Local name for a network UNC name.
  Public Function LocalPath() As String
    Dim strTemp As String = String.Empty
    Dim ptrShareInfo As IntPtr = IntPtr.Zero
    Dim UNCInfo As MELRADEXPathInfo

    Try
      If (String.IsNullOrEmpty(m_LocalPath) = False) Then Exit Function

      strTemp = UNCPath
      'Determine if it is already a local path first.
      If (strTemp.StartsWith("\\") = False) Then
        Me.m_LocalPath = m_FullPath
        Exit Function
      Else
        ' - the path is a UNC, so now we have to determine if it is a LOCAL
        ' UNC path (\\MACHINENAME\SHARENAME) - if it is then we just call out NetShareGetInfo
        ' to get the drive letter and translate to the new path and return it.
        If String.IsNullOrEmpty(m_ServerName) Then m_ServerName = ServerName(False)
        If (String.Compare(Me.m_ServerName, MachineName.LocalMachine.ComputerName, True) = 0) Then
          ' We have a local machine UNC address
          Me.m_LocalPath = strTemp
          ' - the share info structure has the drive letter and path.
          UNCInfo = New MELRADEXPathInfo(strTemp, False, False, 0, False, 0, "")
          ' The share name is DriveOrShare minus "\\", the server and "\". For "\\me\docs" that is
          ' "docs". Level 2 returns SHARE_INFO_2.
          Me.m_LastError = NetShareGetInfo(UNCInfo.ServerName(True), UNCInfo.DriveOrShare(False).Substring(UNCInfo.ServerName(False).Length + 3), 2, ptrShareInfo)
          If (m_LastError <> 0) Then
            '1. error messages are in winerror.h
            '2419 = net server may not be started, or access is denied
            Me.m_LastErrorMessage = String.Format("NetShareGetInfo error=0x{0:x}", m_LastError)
            ' 5 is ERROR_ACCESS_DENIED.
            If (Me.m_LastError = &H5) Then
              Me.m_LastErrorMessage += ControlChars.NewLine + " ERROR_ACCESS_DENIED.  User must be a member of Adminstrators, Server Operators, Power Users local group or Print or Server Operator group."
            End If
            Exit Function
          End If
          Dim sinfo As New SHARE_INFO_2()
          sinfo = CType(Marshal.PtrToStructure(ptrShareInfo, GetType(SHARE_INFO_2)), SHARE_INFO_2)
          ' With shi2_path "D:\Docs", the path "\\me\docs\a\b.txt" becomes "D:\Docs" + "\a\" +
          ' "b.txt".
          Me.m_LocalPath = sinfo.shi2_path.TrimEnd("\"c)
          Me.m_LocalPath = Me.m_LocalPath + UNCInfo.Directory() + UNCInfo.FileNameAndExt()
        Else
          Me.m_LocalPath = strTemp
        End If
      End If
    Catch ex As Exception
      Throw
    Finally
      'Cleanup
      If Not ptrShareInfo = IntPtr.Zero Then
        NetApiBufferFree(ptrShareInfo)
      End If
      ' Assigning the function name in Finally makes every Exit Function above return m_LocalPath.
      ' That includes the cached exit and the NetShareGetInfo error exit, where m_LocalPath still
      ' holds the UNC path.
      LocalPath = Me.m_LocalPath
    End Try
  End Function
  Private Sub SetDFSRoot()
    ' The flag is set first, so a failed lookup is not retried for this path.
    m_TestedDFS = True 'Only do it once
    Dim RootPath As String
    Dim idx As Integer
    idx = FullPath.IndexOf("\", 2) 'Skip the Server name or root of share
    If idx <> -1 Then
      idx = FullPath.IndexOf("\", idx + 1) 'Skip the Share name
      If idx <> -1 Then idx = FullPath.IndexOf("\", idx + 1) 'Skip the first directory
    End If
    ' Only paths with a component below the link are resolved. "\\dom\ns\link\a" splits into the
    ' root "\\dom\ns\link" and the child "\a".
    If idx = -1 Then Exit Sub
    RootPath = FullPath.Substring(0, idx)
    Dim ChildPath As String = FullPath.Substring(idx)
    Dim ppInfo As IntPtr
    If NetDfsGetInfo(RootPath, String.Empty, String.Empty, 3, ppInfo) = 0 Then
      Dim dfsInfo3 As DFS_INFO_3 = CType(Marshal.PtrToStructure(ppInfo, GetType(DFS_INFO_3)), DFS_INFO_3)
      If dfsInfo3.NumberOfStorages = 1 Then 'We don't handle more than one
        Dim dfsStorage As DFS_STORAGE_INFO = CType(Marshal.PtrToStructure(dfsInfo3.Storages, GetType(DFS_STORAGE_INFO)), DFS_STORAGE_INFO)
        'One path only
        m_IsDFS = True
        m_ServerName = dfsStorage.ServerName
        m_UNCPath = "\\" + dfsStorage.ServerName + "\" + dfsStorage.ShareName
        m_DriveOrShare = m_UNCPath
        If ChildPath.Length > 0 Then
          m_UNCPath &= ChildPath
        End If
        ' The DFS path is replaced by the physical one, e.g. "\\srv\share\a".
        m_FullPath = m_UNCPath
        m_InternalPath = ""
        m_IdxShare = m_FullPath.IndexOf(m_PathSeparator, 2)
        m_IdxDirectory = m_DriveOrShare.Length
        m_IdxFileName = m_FullPath.LastIndexOf(m_PathSeparator)
        If (m_IdxFileName = -1) OrElse (m_IdxFileName < m_IdxDirectory) Then
          m_IdxFileName = m_FullPath.Length
          m_IdxFileExt = m_FullPath.Length
        Else
          m_IdxFileName += 1
          m_IdxFileExt = m_FullPath.LastIndexOf(".")
          If (m_IdxFileExt = -1) OrElse (m_IdxFileExt < m_IdxFileName) Then
            m_IdxFileExt = m_FullPath.Length
          End If
        End If
      End If
      NetApiBufferFree(ppInfo)
    End If
  End Sub
  ' Convert to UNC path
  Private Sub SetUNCPath()
    Dim localMachine As String
    Dim strTemp As String

    Const MAX_COMPUTERNAME_LENGTH As Integer = 260
    Dim intTemp As Integer = MAX_COMPUTERNAME_LENGTH

    If (Me.IsUNC = True) Then Exit Sub
    If (Mid(m_FullPath, 2, 1) <> ":") Then
      'This is a remote path
      Me.m_UNCPath = m_FullPath
      Exit Sub
    End If

    ' Local path is Mapped Network device or drive or a local drive.
    localMachine = UCase(Left(m_FullPath, 2))
    strTemp = Mid(m_FullPath, 3)
    Dim machineNameSB As StringBuilder = New StringBuilder(MAX_COMPUTERNAME_LENGTH)
    ' For a mapped drive, "Z:" returns the remote name. With "\\srv\sh", the path "Z:\dir\f"
    ' becomes "\\srv\sh\dir\f". Local drives fail here.
    m_LastError = WNetGetConnection(localMachine, machineNameSB, intTemp)
    If (m_LastError <> 0) Then
      m_LastErrorMessage = String.Format("WNetGetConnection Error:{0} trying to convert to UNC path.", m_LastError)
      'Setting m_UNCPath to Me is the same as "NoUNCPath"
      Me.m_UNCPath = Me.m_FullPath
      'DFS may cause an error. Not Connected 2250 - Internal Error 1359
      m_LastError = 0 'This error doesn't mean anything to us. 
    Else
      Me.m_UNCPath = machineNameSB.ToString & strTemp
    End If
  End Sub

  Public ReadOnly Property ClassSize As Integer
    'This is used to adjust class size and should be VERY accurate
    Get
      Dim Sz As Integer
      Sz = 512 'Base class size
      ' Strings cost 2 bytes per character plus one. A lone FullPath "C:\a" gives 512 + (4 + 1) *
      ' 2 = 522.
      Sz += (Len(m_FullPath) + Len(m_ptrProvider) + Len(m_DriveOrShare) + Len(m_ServerName) + _
        Len(m_InternalPath) + Len(m_LocalPath) + Len(m_UNCPath) + Len(m_LastErrorMessage) + 1) * 2
      Return Sz
    End Get
  End Property
  ''' <summary>
  ''' Every field is a value type or an immutable string, so the shallow copy does not share mutable
  ''' state.
  ''' </summary>
  Public Function Clone() As MELRADEXPathInfo
    Return CType(MemberwiseClone(), MELRADEXPathInfo)
  End Function
  Public Overrides Function ToString() As String
    Return String.Format("MELRADEXPathInfo: FullPath={0}" + ControlChars.CrLf + _
                          "RootPathLength={1}, IdxShare={2}, IdxDirectory={3}, IdxFileName={4}, IdxFileExt={5}, " + ControlChars.CrLf + _
                          "PathSeparator={6}, IsUNC={7}, IsURL={8}, IsNDS={9}, IsBanyan={10}, NetType={11}, Provider={12}, " + ControlChars.CrLf + _
                          "DriveOrShare={13}, ServerName={14}, InternalPath={15}, IsDFS={16}, " + ControlChars.CrLf + _
                          "LocalPath={17}, UNCPath={18}, LastError={19}, LastErrorMessage={20}, ClassSize={21:n0}", _
                           m_FullPath, m_RootPathLen, m_IdxShare, m_IdxDirectory, m_IdxFileName, m_IdxFileExt,
                          m_PathSeparator, m_IsUNC, m_IsURL, m_IsNDS, m_IsBanyan, m_NetType, m_ptrProvider,
                          m_DriveOrShare, m_ServerName, m_InternalPath, m_IsDFS,
                          m_LocalPath, m_UNCPath, m_LastError, m_LastErrorMessage, Me.ClassSize)
  End Function
End Class
