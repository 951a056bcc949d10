' Holds the state of one path taking part in an action on a server rule: where the file is, how to
' open it, which credentials and SQL restore options apply, the change-tracking identifiers and
' the outcome once processed. The class is a data contract, so only members marked DataMember
' cross serialization, in their declared Order. Destination type, history flags, the exception
' object, the volume key, USN, USNDate, FRN and the history row stay behind, and
' MergeUnSerializedMembers copies them back from the original instance after a round trip. Clone
' gives a copy that shares no nested objects and has no history row. ToString lays the state out
' as an indented, multi-line dump that reports credentials only as present or absent.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.Serialization
Imports DorleTra
Imports PelneVex

''' <summary>
''' DataContractSerializer writes members in their Order values, then by name. It skips any property
''' without DataMember, and it creates instances without running field initializers, so the defaults
''' given on the fields below do not survive a round trip.
''' </summary>
<DataContract>
Public Class ActionPath
   ''' <summary>
   ''' Zero-based or not is decided by the rule that fills it. Nothing in this class checks its
   ''' range.
   ''' </summary>
   Private _IdxPath As Integer                                                                           'the index of the path within its server rule
   ''' <summary>
   ''' Defaults to NoAction, the zero member, until the code processing the path records an outcome.
   ''' </summary>
   Private _ActionResult As ActionResults                                                                'the result of processing this action path
   Private _ArchiveVersion As Integer                                                                    'The Archive version of the file once archived
   ''' <summary>
   ''' Exposed through ArchiveVersionPrior. ToString prints it next to ArchiveVersion.
   ''' </summary>
   Private _ArchiveVersionPrior As Integer
   Private _IsSourcePath As Boolean                                                                      'true if the source path when source and destination are specified
   Private _IsFTP As Boolean
   Private _DestinationTypeFlag As DestinationTypeFlags
   ''' <summary>
   ''' Not serialized. Only the ResultExData form below crosses the contract, so a receiver sees the
   ''' exception data but not this object.
   ''' </summary>
   Private _ResultEx As MELRADEXException = Nothing                                                           'Exception returned from Destination or ArchiveAction              
   Private _ResultExData As MELRADEXExceptionData = Nothing                                                   'Exception returned from Destination or ArchiveAction              
   Private _ComServiceAccessName As String                                                               'Access name for the Service that owns the server
   Private _ServerName As String                                                                         'name of the Archive path
   Private _RootPath As String                                                                           'The Archive path as it appeared in the Archive Rule
   Private _FileName As String                                                                           'name of the file to be copied or archived
   Private _ArchAttrFileName As String                                                                   'name of the file to be archived. can have wildcards
   ''' <summary>
   ''' Exposed through NewFileName. ToString prints it only when it or ArchAttrFileName is
   ''' non-empty.
   ''' </summary>
   Private _NewFileName As String
   Private _Flags As ActionPathFlags
   Private _FileHistFlags As FileHistoryFlags
   Private _OpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags
   Private _SuperOpenParams As MELRADEXFileRequest2
   Private _BytesDeleted As Long
   Private _AgentTimeDiff As TimeSpan
   Private _FtpProperties As MELRADEXFtpProperties
   ''' <summary>
   ''' Guid.Empty marks no file I/O session assigned. A deserialized instance gets the same all-zero
   ''' value from default initialization.
   ''' </summary>
   Private _FileIOGuid As Guid = Guid.Empty
   Private _RequiredPrivileges As MELRADEXEnums.TokenPrivileges
   Private _AgentReg1 As String
   Private _AgentReg2 As String
   Private _PathUserId As String
   Private _PathPassword As String
   Private _FileRecoverySize As Long
   Private _FileRecoveryLastWriteTime As DateTime
   Private _CopyStats As CopyStats
   Private _IsSQLDb As Boolean
   Private _SQLBackupFileType As Integer
   Private _SQLAuthType As Integer
   Private _SQLSeedFileName As String
   Private _SQLRelocationFiles() As SqlFileItem
   Private _ComServerName As String
   Private _FileId As Long
   Private _InstanceId As Long
   Private _VolumeId As Long
   Private _ParentFolderId As Long
   Private _RootIndex As Integer
   Private _AgentVersion As Integer
   Private _BackupFolder As String
   Private _StorageType As Integer
   Private _AltRootPath As String
   ''' <summary>
   ''' Kept in step by the ComServerName setter, which stores the invariant upper-case form or
   ''' Nothing. It is not serialized and is rebuilt when the serializer calls that setter.
   ''' </summary>
   Private _ComServerNameUpper As String
   ''' <summary>
   ''' Starts as an empty string so ToString can print it before any set. A deserialized instance
   ''' does not get this initializer and holds Nothing until MergeUnSerializedMembers copies a key
   ''' in.
   ''' </summary>
   Private _VolumeKey As String = ""
   Private _USN As Long
   ''' <summary>
   ''' Placeholder date until a USN date is recorded. It is not serialized, so a deserialized
   ''' instance holds Date's default value until merged.
   ''' </summary>
   Private _USNDate As Date = #1/1/1900#
   Private _FRN As FRN
   ''' <summary>
   ''' Typed as Object because, per the property comment, it holds either of two history record
   ''' types. Clone clears it and the merge fills it only when empty.
   ''' </summary>
   Private _FileHistoryRow As Object

   ''' <summary>
   ''' Values run from 0 (NoAction) to 8 (ReevaluateRule) in declaration order. Inserting a member
   ''' shifts every later value and changes what a stored or serialized number means.
   ''' </summary>
   Public Enum ActionResults
      NoAction
      Busy
      Success
      NeedsRetry
      NeedsOpenRetry
      PathLost
      Failure
      PathOffline
      ReevaluateRule
   End Enum

   <Flags>
   Public Enum ActionPathFlags
      None = 0
      CanSetCompression = 1
      UseGetFindData = 2
      WriteSecurity = 4
      WriteSecurityAfter = 8
      ParentFolderExists = 16
      IsArchivePath = 32
      DeleteContents = 64
      CopyEvenIfStreams = 128
      ArchiveVersionSet = 256
      SqlVerifyBackupFile = 512
      SqlLeaveDbStateUnrecovered = 1024
      SqlRestoreRelocateAllFiles = 2048
      SqlRestoreToRelocatonFiles = 4096
      UsesChangeJournal = 8192
      NoSymbolicLinkCheck = 16384
      SqlRestoreInStandby = 32768
      SqlCloseExistingConnections = 65536
   End Enum

   <Flags>
   Public Enum FileHistoryFlags
      None = 0
      HistError = 1
      MultiChanges = 2
      DiffSizes = 4
      Invalidated = 8
      CantMove = 16
      NoSource = 32
      NoAccess = 64
      UnknownSource = 128
      SecurSourceDefaulted = 256
      CopyPer = 262144
      CopyAudit = 524288
      CopyOwner = 1048576
      Rename = 2097152
      CopySecurity = 4194304
      SizeFiltered = 8388608      'file was filtered out of an archive based on size
      No1stFolder = 16777216         'If no Folders in Archive
      NoFolder = 33554432         'No Source Folder in Restore
      NoFile = 67108864           'No Source File in Restore
      'Added for 7.0
      Skip = 268435456            'this path was skipped, typically a copy that will be performed by the other user due to identical files
      ParentAction = 536870912    'this path is not separately acted on because it was created by the parent path
      ResolvedChange = 1073741824       '&h40000000 the indicated change has been dealt with
   End Enum

   <Flags>
   Public Enum DestinationTypeFlags ' Destination Type:
      None = 0                                                          ' 0 = No Properties
      IsEFS = 1                                                         ' 1 = EFS
      IsDeltas = 2                                                      ' 2 = Delta files
      IsCompressed = 3                                                  ' 3 = Compressed NTFS
      IsArchive = 4                                                     ' 4 = Destination is Archive
      IsSlow = 5                                                        ' 5 = Destination is on slow link
   End Enum
   <DataMember(Order:=1)>
   Public Property IdxPath() As Integer                                           'points to the path entry within the rule
      Get
         Return _IdxPath
      End Get
      Set(value As Integer)
         _IdxPath = value
      End Set
   End Property
   <DataMember(Order:=2)>
   Public Property ActionResult() As ActionResults                                'The result of the Add, Move or Archive Action
      Get
         Return _ActionResult
      End Get
      Set(value As ActionResults)
         _ActionResult = value
      End Set
   End Property
   <DataMember(Order:=3)>
   Public Property ArchiveVersion() As Integer                                    'The Archive version of the file once archived
      Get
         Return _ArchiveVersion
      End Get
      Set(value As Integer)
         _ArchiveVersion = value
      End Set
   End Property

   <DataMember(Order:=4)>
   Public Property ArchiveVersionPrior() As Integer                               'The Archive version or storage version of the file prior to archive
      Get
         Return _ArchiveVersionPrior
      End Get
      Set(value As Integer)
         _ArchiveVersionPrior = value
      End Set
   End Property
   <DataMember(Order:=5)>
   Public Property IsSourcePath() As Boolean                                      'true if path is source
      Get
         Return _IsSourcePath
      End Get
      Set(value As Boolean)
         _IsSourcePath = value
      End Set
   End Property
   <DataMember(Order:=6)>
   Public Property IsFTP() As Boolean                                          'set if the path is on a Ftp server
      Get
         Return _IsFTP
      End Get
      Set(value As Boolean)
         _IsFTP = value
      End Set
   End Property
   ''' <summary>
   ''' Not a DataMember. It is restored after deserialization only through MergeUnSerializedMembers.
   ''' </summary>
   Public Property DestinationTypeFlag() As DestinationTypeFlags
      Get
         Return _DestinationTypeFlag
      End Get
      Set(value As DestinationTypeFlags)
         _DestinationTypeFlag = value
      End Set
   End Property

   ''' <summary>
   ''' Not serialized and not copied by MergeUnSerializedMembers. Clone gives the copy its own
   ''' instance through ResultEx.Clone.
   ''' </summary>
   Public Property ResultEx() As MELRADEXException                       'last exception
      Get
         Return _ResultEx
      End Get
      Set(value As MELRADEXException)
         _ResultEx = value
      End Set
   End Property
   <DataMember(Order:=7)>
   Public Property ResultExData() As MELRADEXExceptionData                       'last exception data
      Get
         Return _ResultExData
      End Get
      Set(value As MELRADEXExceptionData)
         _ResultExData = value
      End Set
   End Property
   <DataMember(Order:=8)>
   Public Property ComServiceAccessName() As String                               'name of the archiving server for this path
      Get
         Return _ComServiceAccessName
      End Get
      Set(value As String)
         _ComServiceAccessName = value
      End Set
   End Property
   <DataMember(Order:=9)>
   Public Property ServerName() As String              'server name 
      Get
         Return _ServerName
      End Get
      Set(value As String)
         _ServerName = value
      End Set
   End Property
   <DataMember(Order:=10)>
   Public Property RootPath() As String                'The root path as it is in the database
      Get
         Return _RootPath
      End Get
      Set(value As String)
         _RootPath = value
      End Set
   End Property
   <DataMember(Order:=11)>
   Public Property FileName() As String
      Get
         Return _FileName
      End Get
      Set(value As String)
         _FileName = value
      End Set
   End Property
   <DataMember(Order:=12)>
   Public Property ArchAttrFileName() As String
      Get
         Return _ArchAttrFileName
      End Get
      Set(value As String)
         _ArchAttrFileName = value
      End Set
   End Property
   <DataMember(Order:=13)>
   Public Property NewFileName As String 'this is the new path name of the file if it is being renamed (done for delta compare after)
      Get
         Return _NewFileName
      End Get
      Set(value As String)
         _NewFileName = value
      End Set
   End Property

   <DataMember(Order:=14)>
   Public Property Flags() As ActionPathFlags                'used to flag info about the path
      Get
         Return _Flags
      End Get
      Set(value As ActionPathFlags)
         _Flags = value
      End Set
   End Property
   ''' <summary>
   ''' Not a DataMember. It travels back to a deserialized copy only through
   ''' MergeUnSerializedMembers.
   ''' </summary>
   Public Property FileHistFlags() As FileHistoryFlags                'FileHistory Flags
      Get
         Return _FileHistFlags
      End Get
      Set(value As FileHistoryFlags)
         _FileHistFlags = value
      End Set
   End Property
   <DataMember(Order:=15)>
   Public Property OpenFlags() As MELRADEXFileRequest.MELRADEX_File_Request_Flags  'the flags for opening and obtaining data
      Get
         Return _OpenFlags
      End Get
      Set(value As MELRADEXFileRequest.MELRADEX_File_Request_Flags)
         _OpenFlags = value
      End Set
   End Property
   <DataMember(Order:=16)>
   Public Property SuperOpenParams() As MELRADEXFileRequest2                  'the flags for opening and obtaining data
      Get
         Return _SuperOpenParams
      End Get
      Set(value As MELRADEXFileRequest2)
         _SuperOpenParams = value
      End Set
   End Property
   <DataMember(Order:=17)>
   Public Property BytesDeleted() As Long
      Get
         Return _BytesDeleted
      End Get
      Set(value As Long)
         _BytesDeleted = value
      End Set
   End Property
   <DataMember(Order:=18)>
   Public Property AgentTimeDiff() As TimeSpan                           'the time difference between the servers time and the agent
      Get
         Return _AgentTimeDiff
      End Get
      Set(value As TimeSpan)
         _AgentTimeDiff = value
      End Set
   End Property
   <DataMember(Order:=19)>
   Public Property FtpProperties() As MELRADEXFtpProperties
      Get
         Return _FtpProperties
      End Get
      Set(value As MELRADEXFtpProperties)
         _FtpProperties = value
      End Set
   End Property
   <DataMember(Order:=20)>
   Public Property FileIOGuid() As Guid
      Get
         Return _FileIOGuid
      End Get
      Set(value As Guid)
         _FileIOGuid = value
      End Set
   End Property

   <DataMember(Order:=21)>
   Public Property RequiredPrivileges() As MELRADEXEnums.TokenPrivileges
      Get
         Return _RequiredPrivileges
      End Get
      Set(value As MELRADEXEnums.TokenPrivileges)
         _RequiredPrivileges = value
      End Set
   End Property
   <DataMember(Order:=22)>
   Public Property AgentReg1() As String
      Get
         Return _AgentReg1
      End Get
      Set(value As String)
         _AgentReg1 = value
      End Set
   End Property
   <DataMember(Order:=23)>
   Public Property AgentReg2() As String
      Get
         Return _AgentReg2
      End Get
      Set(value As String)
         _AgentReg2 = value
      End Set
   End Property
   <DataMember(Order:=24)>
   Public Property PathUserId() As String
      Get
         Return _PathUserId
      End Get
      Set(value As String)
         _PathUserId = value
      End Set
   End Property
   ''' <summary>
   ''' Serialized like the other members. ToString never prints its value, only whether it is longer
   ''' than two characters.
   ''' </summary>
   <DataMember(Order:=25)>
   Public Property PathPassword() As String
      Get
         Return _PathPassword
      End Get
      Set(value As String)
         _PathPassword = value
      End Set
   End Property

   <DataMember(Order:=26)>
   Public Property FileRecoverySize() As Long                           'Size of the Archive file for descruction checking
      Get
         Return _FileRecoverySize
      End Get
      Set(value As Long)
         _FileRecoverySize = value
      End Set
   End Property
   <DataMember(Order:=27)>
   Public Property FileRecoveryLastWriteTime() As DateTime                           'LastWriteTime of the Archive file for decryption use
      Get
         Return _FileRecoveryLastWriteTime
      End Get
      Set(value As DateTime)
         _FileRecoveryLastWriteTime = value
      End Set
   End Property
   <DataMember(Order:=28)>
   Public Property CopyStats() As CopyStats
      Get
         Return _CopyStats
      End Get
      Set(value As CopyStats)
         _CopyStats = value
      End Set
   End Property
   <DataMember(Order:=29)>
   Public Property IsSQLDb() As Boolean
      Get
         Return _IsSQLDb
      End Get
      Set(value As Boolean)
         _IsSQLDb = value
      End Set
   End Property
   <DataMember(Order:=30)>
   Public Property SQLBackupFileType() As Integer
      Get
         Return _SQLBackupFileType
      End Get
      Set(value As Integer)
         _SQLBackupFileType = value
      End Set
   End Property
   <DataMember(Order:=31)>
   Public Property SQLAuthType() As Integer
      Get
         Return _SQLAuthType
      End Get
      Set(value As Integer)
         _SQLAuthType = value
      End Set
   End Property
   <DataMember(Order:=32)>
   Public Property SQLSeedFileName() As String
      Get
         Return _SQLSeedFileName
      End Get
      Set(value As String)
         _SQLSeedFileName = value
      End Set
   End Property
   ''' <summary>
   ''' Clone copies this array element by element into a new array. ToString lists one line per
   ''' entry at the end of its output.
   ''' </summary>
   <DataMember(Order:=33)>
   Public Property SQLRelocationFiles() As SqlFileItem()
      Get
         Return _SQLRelocationFiles
      End Get
      Set(value As SqlFileItem())
         _SQLRelocationFiles = value
      End Set
   End Property
   ''' <summary>
   ''' The setter also refreshes ComServerNameUpper. Assigning the field directly would leave the
   ''' upper-case copy stale.
   ''' </summary>
   <DataMember(Order:=34)>
   Public Property ComServerName As String
      Get
         Return _ComServerName
      End Get
      Set(value As String)
         _ComServerName = value
         ' ToUpperInvariant cannot be called on Nothing, so a Nothing name clears the upper-case
         ' copy instead. "server1" stores "SERVER1" whatever the current culture.
         If _ComServerName IsNot Nothing Then
            ComServerNameUpper = _ComServerName.ToUpperInvariant
         Else
            ComServerNameUpper = Nothing
         End If
      End Set
   End Property
   <DataMember(Order:=35)>
   Public Property FileId As Long
      Get
         Return _FileId
      End Get
      Set(value As Long)
         _FileId = value
      End Set
   End Property
   <DataMember(Order:=36)>
   Public Property InstanceId As Long
      Get
         Return _InstanceId
      End Get
      Set(value As Long)
         _InstanceId = value
      End Set
   End Property
   <DataMember(Order:=37)>
   Public Property VolumeId As Long
      Get
         Return _VolumeId
      End Get
      Set(value As Long)
         _VolumeId = value
      End Set
   End Property
   <DataMember(Order:=38)>
   Public Property ParentFolderId As Long
      Get
         Return _ParentFolderId
      End Get
      Set(value As Long)
         _ParentFolderId = value
      End Set
   End Property
   ''' <summary>
   ''' Serialized, yet MergeUnSerializedMembers still overwrites it with the source path's value.
   ''' </summary>
   <DataMember(Order:=39)>
   Public Property RootIndex() As Integer
      Get
         Return _RootIndex
      End Get
      Set(value As Integer)
         _RootIndex = value
      End Set
   End Property

   <DataMember(Order:=40)>
   Public Property AgentVersion() As Integer
      Get
         Return _AgentVersion
      End Get
      Set(value As Integer)
         _AgentVersion = value
      End Set
   End Property
   <DataMember(Order:=41)>
   Public Property BackupFolder() As String
      Get
         Return _BackupFolder
      End Get
      Set(value As String)
         _BackupFolder = value
      End Set
   End Property
   <DataMember(Order:=42)>
   Public Property StorageType() As Integer
      Get
         Return _StorageType
      End Get
      Set(value As Integer)
         _StorageType = value
      End Set
   End Property
   <DataMember(Order:=43)>
   Public Property AltRootPath() As String
      Get
         Return _AltRootPath
      End Get
      Set(value As String)
         _AltRootPath = value
      End Set
   End Property

   ''' <summary>
   ''' Derived from ComServerName, so culture-independent comparisons can use it without uppercasing
   ''' again. Setting it directly breaks the pairing with ComServerName.
   ''' </summary>
   Public Property ComServerNameUpper() As String
      Get
         Return _ComServerNameUpper
      End Get
      Set(value As String)
         _ComServerNameUpper = value
      End Set
   End Property

   ''' <summary>
   ''' Not serialized. The setter stores the invariant upper-case form, so "c:\vol" is kept as
   ''' "C:\VOL" and later comparisons need not ignore case.
   ''' </summary>
   Public Property VolumeKey() As String
      Get
         Return _VolumeKey
      End Get
      Set(value As String)
         _VolumeKey = value.ToUpperInvariant
      End Set
   End Property

   Public Property USN() As Long
      Get
         Return _USN
      End Get
      Set(value As Long)
         _USN = value
      End Set
   End Property

   ''' <summary>
   ''' Not serialized. The setter keeps the ticks but drops the Kind, so a UTC or Local date is
   ''' stored as Unspecified and a later comparison or format applies no time zone conversion.
   ''' </summary>
   Public Property USNDate() As Date
      Get
         Return _USNDate
      End Get
      Set(value As Date)
         _USNDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property

   ''' <summary>
   ''' Not serialized. ToString reads its FRN1 and FRN2 parts to decide whether to print the
   ''' change-tracking line.
   ''' </summary>
   Public Property FRN() As FRN
      Get
         Return _FRN
      End Get
      Set(value As FRN)
         _FRN = value
      End Set
   End Property
   ''' <summary>
   ''' This object serves 2 purposes. It holds the row of a FileHistory and also when unchanged indicates that the items is encrypted and has not been compressed
   ''' </summary>
   Public Property FileHistoryRow() As Object                                      'this holds the object that records the data to be written to the history DB. It can be either or FileHistData or ObjVersionData
      Get
         Return _FileHistoryRow
      End Get
      Set(value As Object)
         _FileHistoryRow = value
      End Set
   End Property

   ''' <summary>
   ''' Delegates to the indented overload with no indent and the enum's zero DetailLevel.
   ''' </summary>
   Public Overrides Function ToString() As String
      Return ToString(0)
   End Function

   ''' <summary>
   ''' Builds the dump one line group at a time. The first line starts with Indent spaces and
   ''' "ActionPath ", and each continuation line adds 11 more spaces, the length of "ActionPath ",
   ''' so the fields line up. Nested objects are rendered at Indent + 11 for the same reason.
   ''' </summary>
   Public Overloads Function ToString(Indent As Integer,
                                      Optional DetailLevel As MELRADEXEnums.LogDetailLevels = Nothing) As String

      Dim space As String = ""
      ' A zero or negative Indent leaves the prefix empty, since the New String constructor would
      ' reject a negative count.
      If Indent > 0 Then
         space = New String(" "c, Indent)
      End If

      Dim sb As New System.Text.StringBuilder(1024)

      With sb
         .Append(space & "ActionPath ")
         .AppendFormat("ActionResult={0}", ActionResult.ToString)
         ' The n0 format adds group separators and no decimals, so 1234567 prints as "1,234,567"
         ' under a culture that groups with commas.
         .AppendFormat(", RootIndex={0:n0}", RootIndex)
         .AppendFormat(", IdxPath={0:n0}", IdxPath)
         .AppendFormat(", BytesDeleted={0:n0}", BytesDeleted)
         .AppendFormat(", AgentTimeDiff={0}", AgentTimeDiff)

         .Append(ControlChars.NewLine)
         .Append(space & "           ")
         .AppendFormat("IsSourcePath={0}", IsSourcePath)
         .AppendFormat(", ServerName={0}", ServerName)
         .AppendFormat(", RootPath={0}", RootPath)
         .AppendFormat(", FileName={0}", FileName)

         .Append(ControlChars.NewLine)
         .Append(space & "           ")
         .AppendFormat("BackupFolder={0}", BackupFolder)
         .AppendFormat(", AltRootPath={0}", AltRootPath)

         .Append(ControlChars.NewLine)
         .Append(space & "           ")
         .AppendFormat("VolumeId={0}", MELRADEXEnums.DisplayKeyWithHubId(VolumeId))
         .AppendFormat(", FileId={0:n0}", FileId)
         .AppendFormat(", InstanceId={0:n0}", InstanceId)
         .AppendFormat(", ParentFolderId={0:n0}", ParentFolderId)

         .Append(ControlChars.NewLine)
         .Append(space & "           ")
         .AppendFormat("ComServerName={0}", ComServerName)
         .AppendFormat(", ComServiceAccessName={0}", ComServiceAccessName)
         Dim bytes = System.BitConverter.GetBytes(AgentVersion).Reverse
         ' An Integer always yields four bytes, so this check always passes.
         If bytes.Count = 4 Then
            .AppendFormat(", AgentVersion={0}.{1}.{2}.{3}", bytes(0), bytes(1), bytes(2), bytes(3))
         End If
         .Append(ControlChars.NewLine)
         .Append(space & "           ")
         .AppendFormat("FileIOGuid={0}", FileIOGuid.ToString)
         .AppendFormat(", ArchiveVersion={0}", ArchiveVersion)
         .AppendFormat(", ArchiveVersionPrior={0}", ArchiveVersionPrior)
         .AppendFormat(", IsFTP={0}", IsFTP)

         .Append(ControlChars.NewLine)
         .Append(space & "           ")
         .AppendFormat("DestinationTypeFlag={0}", DestinationTypeFlag.ToString)
         .AppendFormat(", Flags={0}", Flags.ToString)
         .AppendFormat(", OpenFlags={0}", OpenFlags.ToString)
         .AppendFormat(", FileHistFlags={0}", FileHistFlags.ToString)
         ' The newline has no braces, so AppendFormat adds it just as Append would.
         .AppendFormat(ControlChars.NewLine)
         .Append(space & "           ")
         .AppendFormat("IsSQLDb={0}, SQLBackupFileType={1}, SQLAuthType={2}, SQLSeedFileName={3}", IsSQLDb, SQLBackupFileType, SQLAuthType, SQLSeedFileName)
         .Append(ControlChars.NewLine)
         .Append(space & "           ")
         ' Credential fields print only "(present)" for values longer than two characters and
         ' nothing otherwise. Len returns 0 for Nothing, so a missing value prints an empty slot
         ' instead of throwing.
         .AppendFormat("RequiredPrivileges={0}, AgentReg1=", RequiredPrivileges.ToString)
         If Len(AgentReg1) > 2 Then .Append("(present)")
         .Append(", AgentReg2=")
         If Len(AgentReg2) > 2 Then .Append("(present)")
         .Append(", PathUserId=")
         If Len(PathUserId) > 2 Then .Append("(present)")
         .Append(", PathP=")
         If Len(PathPassword) > 2 Then .Append("(present)")

         .AppendFormat(", StorageType={0}", StorageType)
         .Append(ControlChars.NewLine)
         .Append(space & "           ")
         .AppendFormat("FileRecoverySize={0:n0}", FileRecoverySize)
         .AppendFormat(", FileRecoveryLastWriteTime={0}", FileRecoveryLastWriteTime)
         ' Only whether the row exists is shown, since its type is not known here.
         If FileHistoryRow Is Nothing Then
            .Append(", FileHistoryRow=(Nothing)")
         Else
            .Append(", FileHistoryRow=(Present)")
         End If

         ' Len treats Nothing as 0, so this line appears only when at least one of the two names
         ' holds text.
         If Len(NewFileName) > 0 OrElse Len(ArchAttrFileName) > 0 Then
            .Append(ControlChars.NewLine)
            .Append(space & "           ")
            .AppendFormat("NewFileName={0}", NewFileName)
            .AppendFormat(", ArchAttrFileName={0}", ArchAttrFileName)
         End If

         ' The change-tracking line appears only when a USN or either FRN part is non-zero. The
         ' USN is printed in lower-case hex, so 255 shows as "0xff".
         If USN <> 0 OrElse FRN.FRN1 <> 0 OrElse FRN.FRN2 <> 0 Then
            .Append(ControlChars.NewLine)
            .Append(space & "           ")
            .AppendFormat("VolumeKey={0}", VolumeKey)
            .AppendFormat(", USN=0x{0:x}", USN)
            .AppendFormat(", USNDate={0}", USNDate)
            .AppendFormat(", {0}", FRN.ToString)
         End If

         ' Each nested object is separated by a blank line and indented 11 beyond this path so it
         ' sits under the first field.
         If CopyStats IsNot Nothing Then
            .Append(ControlChars.NewLine)
            .Append(ControlChars.NewLine)
            .Append(CopyStats.ToString(Indent + 11))
         End If

         If FtpProperties IsNot Nothing Then
            .Append(ControlChars.NewLine)
            .Append(ControlChars.NewLine)
            .Append(FtpProperties.ToString(Indent + 11))
         End If

         ' Open parameters are dumped only for a path that was acted on or is the source. The
         ' caller's DetailLevel is passed on only here.
         If ActionResult <> ActionResults.NoAction OrElse IsSourcePath Then
            If SuperOpenParams IsNot Nothing Then
               .Append(ControlChars.NewLine)
               .Append(ControlChars.NewLine)
               .Append(SuperOpenParams.ToString(Indent + 11, DetailLevel))
            End If
         End If
         If ResultEx IsNot Nothing Then
            .Append(ControlChars.NewLine)
            .Append(ControlChars.NewLine)
            .Append(ResultEx.ToString(Indent + 11))
         End If
         If ResultExData IsNot Nothing Then
            .Append(ControlChars.NewLine)
            .Append(ControlChars.NewLine)
            .Append(ResultExData.ToString(Indent + 11))
         End If
         ' Relocation entries are appended without the indent prefix, one per line after a blank
         ' line.
         If SQLRelocationFiles IsNot Nothing Then
            .Append(ControlChars.NewLine)
            For Each sqlFile In SQLRelocationFiles
               .Append(ControlChars.NewLine)
               .AppendFormat("RelocationFile: {0}", sqlFile.ToString)
            Next
         End If
      End With

      Return sb.ToString

   End Function

   ''' <summary>
   ''' MemberwiseClone copies every field, so the copy shares strings, value fields and the FRN as
   ''' it is held. Each nested reference object is then replaced by its own Clone, so a change made
   ''' through the copy cannot reach this instance. The history row is cleared so that the copy
   ''' carries no history record of its own.
   ''' </summary>
   Public Function Clone() As ActionPath
      Dim newObject As ActionPath = CType(Me.MemberwiseClone, ActionPath)
      newObject.FileHistoryRow = Nothing
      If ResultEx IsNot Nothing Then newObject.ResultEx = ResultEx.Clone
      If ResultExData IsNot Nothing Then newObject.ResultExData = ResultExData.Clone
      If SuperOpenParams IsNot Nothing Then newObject.SuperOpenParams = SuperOpenParams.Clone
      If FtpProperties IsNot Nothing Then newObject.FtpProperties = FtpProperties.Clone
      If CopyStats IsNot Nothing Then newObject.CopyStats = CopyStats.Clone
      ' ReDim with Length - 1 sizes the new array to match. An empty source gives ReDim(-1), an
      ' empty array, and the loop from 0 to -1 never runs.
      If SQLRelocationFiles IsNot Nothing Then
         ReDim newObject.SQLRelocationFiles(SQLRelocationFiles.Length - 1)
         For ix = 0 To SQLRelocationFiles.Length - 1
            newObject.SQLRelocationFiles(ix) = SQLRelocationFiles(ix).Clone
         Next
      End If
      Return newObject
   End Function

   ''' <summary>
   ''' Restores the members the data contract leaves behind, taking them from the instance this one
   ''' was serialized from. RootIndex is overwritten even though it is serialized. ResultEx and
   ''' ComServerNameUpper are not touched; the latter is already rebuilt by the ComServerName
   ''' setter.
   ''' </summary>
   Public Sub MergeUnSerializedMembers(SourceActnPath As ActionPath)
      With SourceActnPath
         DestinationTypeFlag = .DestinationTypeFlag
         FileHistFlags = .FileHistFlags
         RootIndex = .RootIndex
         ' Writes the field directly instead of going through the property. The source key was
         ' already uppercased by its own setter, and a Nothing key is copied as is without calling
         ' ToUpperInvariant on it.
         _VolumeKey = .VolumeKey
         USN = .USN
         ' Goes through the setter, so the copied date is stored again with an Unspecified Kind.
         USNDate = .USNDate
         FRN = .FRN
         ' A history row already present on this instance wins. The source's row is taken only
         ' when this one has none.
         If FileHistoryRow Is Nothing Then FileHistoryRow = .FileHistoryRow
      End With
   End Sub

End Class
