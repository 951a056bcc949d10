' Holds the request and reply payload of a directory search, serialized with data contracts. A
' MELRADEXFindData carries the request kind, path, credentials, options and error code, and its
' FindDataMembers array holds one MELRADEXFindDataMember per found entry. Each member is built
' from a Win32 find or attribute structure and clamps out-of-range file times. It can also shift
' those times toward UTC. Clone on the outer class deep-copies the member array, the path and the
' FTP settings through their own Clone methods, and the ClassSize properties estimate a byte size
' from constants plus string and buffer lengths.
Imports System.Runtime.Serialization
Imports System.Text
Imports DorleTra.BufferManager
Imports PelneVex.WinAPIs
Imports PelneVex.MELRADEXEnums
Imports DorleTra

''' <summary>
''' Serialization order is fixed by the Order values 1 through 18, and FindDataMembers is required,
''' so a payload must always include the array, even when it is empty.
''' </summary>
<DataContract>
Public Class MELRADEXFindData

  <DataMember(Order:=1)>
  Public Property RequestType As MELRADEXFindData_Requests

  <DataMember(Order:=2)>
  Public Property ErrorCode As Integer

  <DataMember(Order:=3)>
  Public Property NetType As Integer

  <DataMember(Order:=4)>
  Public Property SearchPath As MELRADEXPathInfo

  <DataMember(Order:=5)>
  Public Property IsArchivePath As Boolean

  <DataMember(Order:=6)>
  Public Property IsFTPPath As Boolean

  <DataMember(Order:=7)>
  Public Property SecurityToReturn As SECURITY_INFORMATION

  <DataMember(IsRequired:=True, Order:=8)>
  Public Property FindDataMembers As MELRADEXFindDataMember()

  <DataMember(Order:=9)>
  Public Property FilesToReturn As Integer

  <DataMember(Order:=10)>
  Public Property Flags As MELRADEXFindData_Flags

  <DataMember(Order:=11)>
  Public Property RequiredPrivileges As TokenPrivileges

  <DataMember(Order:=12)>
  Public Property ServerName As String

  <DataMember(Order:=13)>
  Public Property PathUserName As String

  <DataMember(Order:=14)>
  Public Property PathPassword As String

  <DataMember(Order:=15)>
  Public Property FtpProperties As MELRADEXFtpProperties

  <DataMember(Order:=16)>
  Public Property Version As Integer

  <DataMember(Order:=17)>
  Public Property FileIOGuid As System.Guid

  <DataMember(Order:=18)>
  Public Property StorageType As Integer
  
  Public ReadOnly Property ClassSizeWithoutDataMembers As Integer
    Get
      ' Adds two bytes per character for ServerName, PathUserName and PathPassword plus one shared
      ' terminator, and Len of Nothing counts as zero. For example, ServerName "srv" with the
      ' other two Nothing adds (3+0+0+1)*2 = 8. The sizes of the FindDataMembers entries are not
      ' added.
      Dim size As Integer = 1232
      'length of string members
      size += (Len(ServerName) + Len(PathUserName) + Len(PathPassword) + 1) * 2
      If SearchPath IsNot Nothing Then size += SearchPath.ClassSize
      If FtpProperties IsNot Nothing Then size += FtpProperties.ClassSize
      Return size
    End Get
  End Property

  'serialization methods need an empty constructor
  Public Sub New()
    ' Starting with an empty array rather than Nothing keeps the required member present when a
    ' new request is serialized.
    FindDataMembers = New MELRADEXFindDataMember() {}
  End Sub

  Public Enum MELRADEXFindData_Requests
    None
    FindFirst
    FindNext
    FindClose
    FindData
  End Enum

  <Flags>
  Public Enum MELRADEXFindData_Flags
    None = 0
    ConvertToUTC = 1
    FixZone = 2
    NoSymbolicLinkCheck = 4
  End Enum

  Public Function Clone() As MELRADEXFindData
    ' MemberwiseClone copies each field by reference, so without the steps below the clone would
    ' share the member array, path and FTP objects with the original.
    Dim newClass As MELRADEXFindData = DirectCast(Me.MemberwiseClone(), MELRADEXFindData)
    With newClass
      If Me.FindDataMembers IsNot Nothing Then
        ' ReDim gives the clone its own array of the same length with every slot Nothing. An empty
        ' source has UBound -1, which yields an empty array again. Entries that are Nothing in the
        ' source stay Nothing in the copy.
        ReDim .FindDataMembers(UBound(FindDataMembers))
        For i As Integer = 0 To Me.FindDataMembers.Length - 1
          If Me.FindDataMembers(i) IsNot Nothing Then .FindDataMembers(i) = Me.FindDataMembers(i).Clone
        Next
      End If

      If Me.SearchPath IsNot Nothing Then .SearchPath = Me.SearchPath.Clone

      If Me.FtpProperties Is Nothing = False Then .FtpProperties = Me.FtpProperties.Clone

    End With
    Return newClass
  End Function

  Public Overrides Function ToString() As String
    ' Writes the path on the first line, then request, flag and error fields, then security,
    ' server and privileges, then the ID, storage type and member count. One line follows for each
    ' found entry, and a Nothing array is reported as length 0.
    Dim FD As New StringBuilder
    With FD
      .AppendFormat("MELRADEXFindData: SearchPath={0}", Me.SearchPath.FullPath)
      .Append(vbNewLine)
      'Flags properties
      .AppendFormat("RequestType={0}", Me.RequestType.ToString)
      .AppendFormat(", Flags={0}", Me.Flags.ToString)
      .AppendFormat(", ErrorCode={0}", Me.ErrorCode)
      .AppendFormat(", NetType={0}", Me.NetType.ToString)

      ' Other properties
      .AppendFormat(", FilesToReturn={0:n0}", Me.FilesToReturn)
      .AppendFormat(", IsArchivePath={0}", Me.IsArchivePath)
      .Append(vbNewLine)

      .AppendFormat("SecurityToReturn={0}", SecurityToReturn.ToString)
      .AppendFormat(", ServerName={0}", Me.ServerName)
      .AppendFormat(", RequiredPrivileges={0}", Me.RequiredPrivileges.ToString)
      .AppendFormat(vbNewLine)

      .AppendFormat("FileIOGuid={0}", Me.FileIOGuid.ToString)
      .AppendFormat(", StorageType={0}", Me.StorageType)

      If FindDataMembers IsNot Nothing Then
        .AppendFormat(", FindDataMembers.Length={0:n0}", FindDataMembers.Length)
      Else
        .AppendFormat(", FindDataMembers.Length=0")
      End If

      If FindDataMembers IsNot Nothing AndAlso Me.FindDataMembers.Length > 0 Then
        .Append(vbNewLine)

        For Each _m As MELRADEXFindDataMember In FindDataMembers
          .Append(vbNewLine)
          .Append(_m.ToString)
        Next

      End If

    End With
    Return FD.ToString
  End Function

End Class

''' <summary>
''' One found file or directory. The time, attribute, name and security values are private
''' properties so that serialization writes them while callers use the public wrappers. FileId has
''' no DataMember attribute, so it reads as 0 after a serialization round trip.
''' </summary>
<DataContract>
Public Class MELRADEXFindDataMember

  <DataMember(Order:=1)>
  Private Property m_CreationTime As Long

  <DataMember(Order:=2)>
  Private Property m_LastAccessTime As Long

  <DataMember(Order:=3)>
  Private Property m_LastWriteTime As Long

  <DataMember(Order:=4)>
  Private Property m_FileAttributes As FileAttributes

  <DataMember(Order:=6)>
  Private Property m_FileName As String

  <DataMember(Order:=7)>
  Private Property m_Security As Byte()

  <DataMember(Order:=8)>
  Public Property FileSize As Long

  <DataMember(Order:=9)>
  Public Property SecurityError As Integer

  <DataMember(Order:=10)>
  Public Property ReparsePath As String

  Public Property FileId As Long
  'serialization methods need an empty constructor
  Public Sub New()
    m_CreationTime = 0
    m_LastAccessTime = 0
    m_LastWriteTime = 0
    m_FileAttributes = 0
    m_FileName = String.Empty
    m_Security = Nothing
    FileSize = 0
  End Sub

  Public Sub New(WinFindData As WIN32_FIND_DATA, Optional ConvertToUTC As Boolean = False,
                 Optional FixZone As Boolean = False)
    m_CreationTime = 0
    m_LastAccessTime = 0
    m_LastWriteTime = 0
    m_FileAttributes = 0
    m_FileName = String.Empty
    m_Security = Nothing
    FileSize = 0

    ' The name goes straight into the backing field, so trailing spaces are kept here, unlike in
    ' the FileName setter. FileSize is built from the structure's high and low size words.
    m_FileName = WinFindData.cFileName
    m_FileAttributes = WinFindData.dwFileAttributes
    m_CreationTime = WinFindData.ftCreationTime
    m_LastAccessTime = WinFindData.ftLastAccessTime
    m_LastWriteTime = WinFindData.ftLastWriteTime
    FileSize = MELRADEXCommon.MELRADEX_IntegersToLong(WinFindData.nFileSizeHigh, WinFindData.nFileSizeLow)

    ' Clamping runs before any zone shift, so the conversions only see times inside the allowed
    ' range. When both flags are passed, ConvertToUTC is applied and FixZone is ignored; with
    ' neither, the times stay as the structure gave them.
    Me.FixBadDates()
    'convert the filetimes used in this classto the UTC time

    If ConvertToUTC Then ConvertTimeToUTC() Else If FixZone Then FixTimeZone()
  End Sub

  Public Sub New(WinFindData As WIN32_FILE_ATTRIBUTE_DATA, Optional ConvertToUTC As Boolean = False,
                 Optional FixZone As Boolean = False)
    m_CreationTime = 0
    m_LastAccessTime = 0
    m_LastWriteTime = 0
    m_FileAttributes = 0
    m_FileName = String.Empty
    m_Security = Nothing
    FileSize = 0

    ' The attribute structure has no file name, so FileName stays empty for members built this
    ' way.
    m_FileAttributes = WinFindData.dwFileAttributes
    m_CreationTime = WinFindData.ftCreationTime
    m_LastAccessTime = WinFindData.ftLastAccessTime
    m_LastWriteTime = WinFindData.ftLastWriteTime
    FileSize = MELRADEXCommon.MELRADEX_IntegersToLong(WinFindData.nFileSizeHigh, WinFindData.nFileSizeLow)

    Me.FixBadDates()
    'convert the filetimes used in this classto the UTC time

    If ConvertToUTC Then ConvertTimeToUTC() Else If FixZone Then FixTimeZone()
  End Sub
  Public Property ftCreationTime As Long
    Get
      Return Me.m_CreationTime
    End Get
    Set(value As Long)
      m_CreationTime = value
    End Set
  End Property

  Public Property ftLastAccessTime As Long
    Get
      Return Me.m_LastAccessTime
    End Get
    Set(value As Long)
      m_LastAccessTime = value
    End Set
  End Property

  Public Property ftLastWriteTime As Long
    Get
      Return Me.m_LastWriteTime
    End Get
    Set(value As Long)
      m_LastWriteTime = value
    End Set
  End Property

  Public Property dwFileAttributes As FileAttributes
    Get
      Return Me.m_FileAttributes
    End Get
    Set(value As FileAttributes)
      m_FileAttributes = value
    End Set
  End Property

  Public Property FileName() As String
    Get
      Return Me.m_FileName
    End Get
    Set(value As String)
      ' Trailing spaces are cut on every assignment, so "a.txt  " is stored as "a.txt".
      Me.m_FileName = RTrim(value)
    End Set
  End Property

  Public ReadOnly Property Modified As DateTime
    Get
      'convert the filetime to a number of seconds since epoch that System.Datetime can handle
      Dim dt As Date = DateTime.FromFileTimeUtc(m_LastWriteTime)
      ' The date properties read the stored ticks as UTC and return a DateTime of Kind Utc without
      ' any local conversion.
      Return dt
    End Get
  End Property

  Public ReadOnly Property Created As DateTime
    Get
      Return DateTime.FromFileTimeUtc(m_CreationTime)
    End Get
  End Property

  Public ReadOnly Property Accessed As DateTime
    Get
      'convert the filetime to a number of seconds since epoch that System.Datetime can handle
      Dim dt As Date = DateTime.FromFileTimeUtc(m_LastAccessTime)
      Return dt
    End Get
  End Property

  Public Property Security() As Byte()
    Get
      Return m_Security
    End Get
    Set(value As Byte())
      m_Security = value
    End Set
  End Property

  ''' <summary>
  ''' A last-write time below MinFileTime first takes the creation time, and then each of the three
  ''' times outside MinFileTime..MaxFileTime is set to MinFileTime. For example, a last write of 0
  ''' with a valid creation time ends up equal to the creation time. If the creation time is also
  ''' out of range, both end up at MinFileTime.
  ''' </summary>
  Private Sub FixBadDates()
    'fixes a windows problem described in this KB article, not sure if it applies to filetimes as well
    'http://support.microsoft.com/kb/196841
    If m_LastWriteTime < MELRADEXCommon.MinFileTime Then m_LastWriteTime = m_CreationTime

    If m_LastWriteTime < MELRADEXCommon.MinFileTime OrElse m_LastWriteTime > MELRADEXCommon.MaxFileTime Then
      m_LastWriteTime = MELRADEXCommon.MinFileTime
    End If

    If m_CreationTime < MELRADEXCommon.MinFileTime OrElse m_CreationTime > MELRADEXCommon.MaxFileTime Then m_CreationTime = MELRADEXCommon.MinFileTime
    If m_LastAccessTime < MELRADEXCommon.MinFileTime OrElse m_LastAccessTime > MELRADEXCommon.MaxFileTime Then _
      m_LastAccessTime = MELRADEXCommon.MinFileTime
  End Sub
  'convert local file times to utc
  Private Sub ConvertTimeToUTC()

    ' Each time's clock value is read as local time; the UTC result converts back unchanged.
    Dim dt As Date = Date.SpecifyKind(Date.FromFileTimeUtc(m_LastWriteTime), DateTimeKind.Local).ToUniversalTime()
    ' For example, with the machine at UTC+2, a stored time whose clock reads 10:00 is taken as
    ' 10:00 local and stored back as 08:00 UTC.
    m_LastWriteTime = dt.ToFileTime
    dt = Date.SpecifyKind(Date.FromFileTimeUtc(m_CreationTime), DateTimeKind.Local).ToUniversalTime
    m_CreationTime = dt.ToFileTime
    dt = Date.SpecifyKind(Date.FromFileTimeUtc(m_LastAccessTime), DateTimeKind.Local).ToUniversalTime
    m_LastAccessTime = dt.ToFileTime

  End Sub
  'add zone minute
  Private Sub FixTimeZone()
   
    ' Subtracts the offset in effect at the current moment from all three times, not the offset at
    ' each stored date. At UTC+1 each value drops by 36,000,000,000 ticks (one hour), and at UTC-5
    ' each rises by five hours.
    m_LastWriteTime = m_LastWriteTime - TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks
    m_CreationTime = m_CreationTime - TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks
    m_LastAccessTime = m_LastAccessTime - TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks

  End Sub

  Public ReadOnly Property ClassSize As Integer
    Get
      ' Adds two bytes per character plus a terminator for FileName and ReparsePath, and two per
      ' byte of the security buffer. For example, FileName "a.txt" with no ReparsePath or security
      ' gives 548 + 16 + 12 + 2 = 578.
      Dim size As Integer = 548
      size += 16
      size += (Len(m_FileName) + 1) * 2
      size += (Len(ReparsePath) + 1) * 2
      If Me.m_Security IsNot Nothing Then size += Me.m_Security.Length * 2
      Return size
    End Get
  End Property

  Public Function Clone() As MELRADEXFindDataMember
    Dim newClass As MELRADEXFindDataMember = DirectCast(Me.MemberwiseClone(), MELRADEXFindDataMember)
    With newClass
      ' Only the security buffer gets a new array, taken from GetBuffer at the exact length and
      ' filled by Array.Copy. A non-null empty buffer stays shared with the original.
      If Me.Security IsNot Nothing AndAlso Me.Security.Length > 0 Then
        .Security = GetBuffer((Me.Security.Length), False)
        Array.Copy(Me.Security, 0, .Security, 0, Me.Security.Length)
      End If
    End With
    Return newClass
  End Function

  Public Overrides Function ToString() As String

    Dim sb As New StringBuilder
    With sb
      .Append("MELRADEXFindDataMember ")
      ' Date.FromFileTime prints the times in local time, while Modified, Created and Accessed
      ' return them as UTC.
      .AppendFormat("CreationTime.ToLocal={0}", Date.FromFileTime(Me.m_CreationTime))
      .AppendFormat(", LastAccessTime.ToLocal={0}", Date.FromFileTime(Me.m_LastAccessTime))
      .AppendFormat(", LastWriteTime.ToLocal={0}", Date.FromFileTime(Me.m_LastWriteTime))
      .Append(vbNewLine)

      .Append(Space(18))
      .AppendFormat("FileSize={0:n0}", Me.FileSize)
      .AppendFormat(", FileAttributes={0}", Me.m_FileAttributes.ToString)
      .Append(vbNewLine)

      .Append(Space(18))
      .AppendFormat("FileName=""{0}""", Me.m_FileName)
      .AppendFormat(", ReparsePath={0}", Me.ReparsePath)
      .AppendFormat(", SecurityError={0}", Me.SecurityError)

      If m_Security IsNot Nothing Then _
        .AppendFormat(", Security.Length={0:n0}", Me.m_Security.Length)

      .AppendFormat(", ClassSize={0:n0}", Me.ClassSize)

      ' The Long is converted to Boolean, so FileId is printed only when it is nonzero.
      If Me.FileId Then _
        .AppendFormat(", FileId={0:n0}", Me.FileId)

    End With

    Return sb.ToString
  End Function

End Class
