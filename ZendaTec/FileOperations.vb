Imports System.Runtime.Serialization
Imports DorleTra
Imports PelneVex
Imports PelneVex.MELRADEXEnums
Imports PelneVex.WinAPIs

''' <summary>
''' Serializable state of one file copy or restore request, with a second set of options and
''' timestamps held in FileRequest2.
''' </summary>
<DataContract()> Public Class MELRADEXFileRequest


	''' <summary>
	''' Flags specific to this class
	''' </summary>
	<Flags()> Public enum MELRADEX_File_Request_Flags
		''' <summary>
		''' Bits are powers of two so they combine with Or. The highest bit, 134217728, is 2^27 and
		''' fits in the Integer base type.
		''' </summary>
		None = 0
		''' <summary>
		''' True if the file backup read open mode was required
		''' </summary>
		ioUseBackupRead = 1
		''' <summary>
		''' True if the file backup write open mode was selected.
		''' </summary>
		ioUseBackupWrite = 2
		''' <summary>
		''' Set to true if backup stream operations are needed
		''' </summary>
		ioStreamsSupport = 4
		''' <summary>
		''' True if the EAs were requested and have been read
		''' </summary>
		ioEAStreams = 8
		''' <summary>
		''' Set to true if the CRC is actually being computed
		''' </summary>
		ioRunningCRC = 16
		''' <summary>
		''' F the backup copy was saved in compressed archive
		''' </summary>
		ioBackupCopySaved = 32
		''' <summary>
		''' If true, then the folder is created even if we dont have the file.
		''' </summary>
		ioFolderCreated = 64
		''' <summary>
		''' If true, it is an EFS encrypted file
		''' </summary>
		ioEFSFormat = 128
		''' <summary>
		''' If trye the file delta is being done, ie the name may be changed
		''' </summary>
		ioDelta = 256
		''' <summary>
		''' We had to do a delta replace and copy to a temp name
		''' </summary>
		ioCreateTemp = 512
		''' <summary>
		''' If true, we set compressed attribute on new file 
		''' </summary>
		ioSparseFile = 1024
		''' <summary>
		''' True if need to backupwin security and source was a directory 
		''' </summary>
		ioBackupSecurity = 2048
		''' <summary>
		''' True if Security has been set when file was created
		''' </summary>
		ioRestoreSecurity = 4096
		''' <summary>
		''' Set to true if dev directory tree to visit is needed
		''' only for archiving side of request
		''' </summary>
		ioArchSecurity = 8192
		''' <summary>
		''' Set to true if dev directory tree to replicate is needed
		''' </summary>
		ioCopySecurity = 16384
		''' <summary>
		''' Set to true if Delta header was created and a different name was used.
		''' </summary>
		ioDeltaAltName = 32768
		''' <summary>
		''' Set if we are in compare mode
		''' </summary>
		ioCompare = 65536
		''' <summary>
		''' If source path or dest path is used.
		''' </summary>
		ioUseVSSDriver = 131072
		''' <summary>
		''' Set if we are deleting but need to preserve the file
		''' </summary>
		ioPreserveFile = 262144
		''' <summary>
		''' Set when we find the file changed on restore
		''' </summary>
		ioFileChanged = 524288
		''' <summary>
		''' Set if called for and delete fails
		''' </summary>
		ioDeleteFail = 1048576
		''' <summary>
		''' Set if we need to copy security to disk and add to VSS snapshot to hold
		''' </summary>
		ioVerifyAddFail = 2097152
		''' <summary>
		''' set when we have to use a new tmp folder in the scratch dir for this file
		''' </summary>
		ioUseTmpSubfolder = 4194304
		''' <summary>
		''' Set when the file is found to exist
		''' </summary>
		ioExistingFound = 8388608
		''' <summary>
		''' De-select this if the operation should not try backup mode
		''' needed for smart archive changes to use the deferred file 
		''' mode for read-write cases on main files.
		''' </summary>
		ioBackupReadNotSupported = 16777216
		''' <summary>
		''' Select this to force a delta replace and build.
		''' </summary>
		ioDeltaForce = 33554432
		''' <summary>
		''' Select this to show a regular file open was used.
		''' </summary>
		ioUsedOpenFile = 67108864
		''' <summary>
		''' Indicates an old snapshot dev object had to be used
		''' </summary>
		ioUsedOldSnapshot = 134217728
	End Enum

	''' <summary>
	''' The DataMember Order values set the element order on the wire. Renumbering or reusing one
	''' changes the contract for peers.
	''' </summary>
	<DataMember(Order:=1)> Public Property ErrorCode() As Integer
	<DataMember(Order:=2)> Public Property TotalFileSize() As Long
	<DataMember(Order:=3)> Public Property RecoveredFileSize() As Long
	<DataMember(Order:=4)> Public Property LastWriteTime() As Long
	'** Next 4 are created from MELRADEX_File_IOCTL_Flags & moved here for now to avoid duplicate header names.
	<DataMember(Order:=5)> Public Property FileAccess() As AccessFlags
	<DataMember(Order:=6)> Public Property FileShareMode() As ShareFlags
	<DataMember(Order:=7)> Public Property FileDisposition() As CreationFlags
	<DataMember(Order:=8)> Public Property FileFlagsAttr() As Integer
	''' <summary>
	''' This has no DataMember, so it is never serialized and is IntPtr.Zero on the receiving side.
	''' </summary>
	Public Property FileHTemplate() As IntPtr
	<DataMember(Order:=9)> Public Property NumStreams() As Integer
	<DataMember(Order:=10)> Public Property HasNonDataStreams() As Boolean
	<DataMember(Order:=11)> Public Property Flags() As MELRADEX_File_Request_Flags
	<DataMember(Order:=12)> Public Property TempName() As String
	<DataMember(Order:=13)> Public Property FileName() As MELRADEXPathInfo
	<DataMember(Order:=14)> Public Property DeltaPath() As MELRADEXPathInfo
	<DataMember(Order:=15)> Public Property FileRequest2() As MELRADEXFileRequest2

	<DataMember(Order:=16)> Public Property Version() As Integer


	''' <summary>
	''' Multi-line dump for logging. FileName, DeltaPath and FileRequest2 are dereferenced, so all
	''' three must be set or this throws NullReferenceException.
	''' </summary>
	Public Overrides Function ToString() As String

		Dim sb As New System.Text.StringBuilder("MELRADEX_FILE_REQUEST ")

		sb.AppendFormat("StructVersion={0}", Version)
		sb.AppendFormat("ErrorCode={0}", ErrorCode)
		sb.AppendLine()

		' The n0 format adds group separators and no decimals, so 1234567 prints as "1,234,567"
		' under an en-US culture.
		sb.AppendFormat("TotalFileSize={0:n0}", Me.TotalFileSize)
		sb.AppendFormat(", RecoveredFileSize={0:n0}", Me.RecoveredFileSize)
		sb.AppendFormat(", FileAccess={0}", Me.FileAccess.ToString)
		sb.AppendLine()

		sb.AppendFormat("FileShareMode={0}", Me.FileShareMode.ToString)
		sb.AppendFormat(", FileDisposition={0}", Me.FileDisposition.ToString)
		sb.AppendFormat(", FileFlagsAttr={0}", Me.FileFlagsAttr)
		' Prints the handle value in lowercase hex, so a handle of 420 prints as "0x1a4".
		sb.AppendFormat(", FileHTemplate=0x{0:x}", Me.FileHTemplate.ToInt64)
		sb.AppendLine()

		sb.AppendFormat("NumStreams={0:n0}", Me.NumStreams)
		sb.AppendFormat(", HasNonDataStreams={0}", Me.HasNonDataStreams)
		sb.AppendFormat(", Flags={0}", Me.Flags.ToString)
		sb.AppendLine()

		sb.AppendFormat("TempName={0}", Me.TempName)
		sb.AppendLine()

		sb.AppendFormat("FilePath={0}", Me.FileName.FullPath)
		sb.AppendLine()

		sb.AppendFormat("DeltaName={0}", Me.DeltaPath.FullPath)
		sb.AppendFormat(vbCrLf)

		' The parameterless overload is used, so this part has no indent and the security
		' descriptor appears only by length.
		sb.AppendFormat("FileRequest2={0}", Me.FileRequest2.ToString)

		Return sb.ToString

	End Function


End Class

''' <summary>
''' Second set of request data: current and new file times, sizes and attributes, the security
''' descriptor, and option flags.
''' </summary>
<DataContract()> Public Class MELRADEXFileRequest2

	'''<summary>
	''' Flags specific to this class
	'''</summary>
	<Flags()> Public enum MELRADEX_File_Request_Flags2
		''' <summary>
		''' The highest bit, 131072, is 2^17, so the Integer base type leaves plenty of room.
		''' </summary>
		None = 0
		''' <summary>
		''' Table A -- Command Option Flags from File Backup
		''' default is append file on delta restore
		''' User selects force file replace if source file is newer
		''' when IFILE.Open specifies create option ( CreateIfNotExist, etc. )
		''' </summary>
		ioReq2_ReplaceFile = 1

		''' <summary>
		''' When this option is selected on delta restore
		''' or for file replace or when replaced file is in backup mode
		''' file status is preserved . ... Dont delete - Overwrite 
		''' </summary>
		ioReq2_DeleteOld = 2

		''' <summary>
		''' This bit select use of delta file DATA delta and moving the file names.
		''' </summary>
		ioReq2_OpenFile = 4

		''' <summary>
		''' This bit select use of delta file DATA delta and moving the file names. [note for advanced support only
		''' This bit select use of file delta options in MELRADEX file copy reques for advanced open file support
		''' Delta file open options are ignored if both this and open file options are not selected.
		''' </summary>
		ioReq2_AdvOpenFile = 8
		''' <summary>
		''' Table C -- Archive State of source and destination files
		''' Archive the source file
		'''</summary>
		ioReq2_SrcArchive = 16
		'''<summary>
		''' Build deltoid string and create a new master file deltoid
		''' </summary>
		ioReq2_LockDest = 32

		''' <summary>
		''' Set creation stamp to file system time when the file is restored
		''' </summary>
		ioReq2_SetCreateDate = 64

		''' <summary>
		''' If set, we use the security either fixed up on replace, or
		''' or replaced if the source archiveWhen a fileset has been selective copied, the archive of selective deltas
		''' is intialized so that when the deltas are applied in sequce the last deltoid build process will
		''' set the archive master file header to match the source file.
		''' The archive means that when the file replacements are archived, the archive copyt is deleted only
		''' when bak archive attribute we make a copy.
		''' </summary>
		ioReq2_UseReplacedSecur = 128

		''' <summary>
		''' Force close the file
		''' </summary>
		ioReq2_ForceClose = 256

		'''<summary>
		''' Used verify delta add to determine if source file is deletable
		''' </summary>
		ioReq2_VerifyAdd = 512

		''' <summary>
		''' Ensure that source last data is preserved
		''' </summary>
		ioReq2_SrcAccessDate = 1024

		''' <summary>
		''' Used verify delta add to determine if source file is deletable
		''' </summary>
		ioReq2_NoOpenVerify = 2048

		'''<summary>
		''' Table D -- Target file NTFS compression options
		''' No compression requested for file
		'''</summary>
		ioReq2_NTFSCompressUseSrc = 4096

		''' <summary>
		''' if set, compressed attribute set on destination file for NTFS
		''' </summary>
		ioReq2_NTFSCompressAlways = 8192

		''' <summary>
		''' if set, do NOT compress a file that is being created here on a compressed
		''' NTFS partition if the source file is NOT compressed.
		''' </summary>
		ioReq2_NTFSCompressInherit = 16384

		''' <summary>
		''' if set, uncompress a file that is being created here and the source file
		''' is NOT compressed.
		'''</summary>
		ioReq2_NTFSCompressNever = 32768
		''' <summary>
		''' Create subfolder structure to hold the file is requested.
		'''</summary>
		ioReq2_CreateFolders = 65536
		''' <summary>
		''' Force file selected to inherit indexing in archive
		'''</summary>
		ioReq2_InheritIndexing = 131072
	End Enum


	''' <summary>
	''' This and the other time fields are passed to DateTime.FromFileTime when dumped, so they are
	''' read as Windows file times in 100-ns ticks since 1601 UTC.
	''' </summary>
	<DataMember(Order:=1)> Public Property CurLastWriteTime() As Long
	<DataMember(Order:=2)> Public Property CurAttributes() As FileAttributes
	<DataMember(Order:=4)> Public Property CurFileSize() As Long
	<DataMember(Order:=5)> Public Property NewCreationTime() As Long
	<DataMember(Order:=6)> Public Property NewLastAccessTime() As Long
	<DataMember(Order:=7)> Public Property NewLastWriteTime() As Long
	<DataMember(Order:=8)> Public Property NewFileSize() As Long
	<DataMember(Order:=9)> Public Property NewAttributes() As FileAttributes
	<DataMember(Order:=11)> Public Property SecurityDescriptor() As Byte()
	<DataMember(Order:=12)> Public Property SecInfo() As SECURITY_INFORMATION
	<DataMember(Order:=13)> Public Property SecFlags() As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags
	<DataMember(Order:=14)> Public Property NetType() As Integer
	<DataMember(Order:=15)> Public Property Flags() As MELRADEX_File_Request_Flags2
	<DataMember(Order:=16)> Public Property BkupFileCreateDate() As Long
	<DataMember(Order:=17)> Public Property CurInstanceId() As Long

	Public Overrides Function ToString() As String
		' An indent of 0 means no padding. The detail level is 0, so the security descriptor bytes
		' are not parsed.
		Return Me.ToString(0, 0)
	End Function

	Public Overloads Function ToString(ByVal Indent As Integer _
													 , Optional ByVal DetailLevel As MELRADEXEnums.LogDetailLevels = MELRADEXEnums.LogDetailLevels.none _
													 ) As String
		Dim rtn As String
		Dim sIndent As String = ""
		' Padding is added only for a positive indent, because New String with a negative count
		' would throw.
		If Indent > 0 Then
			sIndent = New String(" "c, Indent)
		End If

		' The placeholder numbers do not follow argument order. CurInstanceId is argument 13 but
		' is shown on the second line. Argument 12 is already a string, so its ":g" format has no
		' effect.
		rtn = String.Format(sIndent & "MELRADEXFileRequest2 CurLastWriteTime={0}, CurAttributes={1}" & vbCrLf _
															 & sIndent & "CurFileSize={2:n0}, CurInstanceId={13:n0}, NewCreationTime={3}" & vbCrLf _
															 & sIndent & "NewLastAccessTime={4}, NewLastWriteTime={5}, NewFileSize={6:n0}" & vbCrLf _
															 & sIndent & "NewAttributes={7}" & vbCrLf _
															 & sIndent & "SecInfo={8}, SecFlags={9}, NetType={10}" & vbCrLf _
															 & sIndent & "Flags={11}" & vbCrLf _
															 & sIndent & "BkupFileCreateDate={12:g}" _
															 , Me.DateFromFiletime(Me.CurLastWriteTime), Me.CurAttributes.ToString _
															 , Me.CurFileSize, Me.DateFromFiletime(Me.NewCreationTime) _
															 , Me.DateFromFiletime(Me.NewLastAccessTime), Me.DateFromFiletime(Me.NewLastWriteTime), Me.NewFileSize _
															 , Me.NewAttributes.ToString _
															 , SecInfo.ToString, SecFlags.ToString, NetType.ToString, Flags.ToString _
															 , Me.DateFromFiletime(Me.BkupFileCreateDate), Me.CurInstanceId)
		rtn += vbCrLf

		' A null array and an empty array both print as "Nothing".
		If Me.SecurityDescriptor Is Nothing OrElse Me.SecurityDescriptor.Length = 0 Then
			rtn &= sIndent & "SecurityDescriptor=Nothing"
		ElseIf (DetailLevel And MELRADEXEnums.LogDetailLevels.TraceSecurityDescriptors) <> MELRADEXEnums.LogDetailLevels.none Then
			' The bytes are parsed from offset 0 as a non-container, non-directory-service object,
			' and the indent is passed on to the trace.
			rtn &= MELRADEXSecurityDescriptor.TraceSecurityDescriptor(New System.Security.AccessControl.CommonSecurityDescriptor(False, False, Me.SecurityDescriptor, 0), Indent)
		Else
			' Without the TraceSecurityDescriptors detail bit, only the byte count is logged.
			rtn &= sIndent & String.Format("SecurityDescriptor.Length={0:n0}", Me.SecurityDescriptor.Length)
		End If

		Return rtn
	End Function

	''' <summary>
	''' Turns a file time into a local date string. For example, 116444736000000000 is 1970-01-01
	''' 00:00 UTC, shown in local time.
	''' </summary>
	Private Function DateFromFiletime(ByVal Filetime As Long) As String
		Dim rtn As String

		' Zero prints as "0" rather than as a 1601 date, so unset fields stand out in the dump.
		If Filetime = 0 Then
			rtn = "0"
		Else
			'force date to something in valid range if it is not.
			Dim NoneZeroFileTime = Filetime
			' Values are clamped to the common min and max before conversion, because FromFileTime
			' throws ArgumentOutOfRangeException for values it cannot represent.
			If Filetime < MELRADEXCommon.MinFileTime Then
				NoneZeroFileTime = MELRADEXCommon.MinFileTime
			ElseIf Filetime > MELRADEXCommon.MaxFileTime Then
				NoneZeroFileTime = MELRADEXCommon.MaxFileTime
			End If

			Dim DateObj = DateTime.FromFileTime(NoneZeroFileTime)

			' The output uses the current culture's default date and time format.
			rtn = DateObj.ToString
		End If

		Return rtn
	End Function

	''' <summary>
	''' Makes a shallow copy, then adds a deep copy of Security descriptor
	''' </summary>
	Public Function Clone() As MELRADEXFileRequest2
		' MemberwiseClone copies value fields and shares references, so without the next step both
		' objects would share one descriptor array.
		Dim rtn As MELRADEXFileRequest2 = DirectCast(Me.MemberwiseClone(), MELRADEXFileRequest2)
		If Me.SecurityDescriptor IsNot Nothing Then
			' A length-0 array gives New Byte(-1) {}, which is a valid empty array. A null
			' descriptor stays null in the copy.
			rtn.SecurityDescriptor = New Byte(Me.SecurityDescriptor.Length - 1) {}
			System.Array.Copy(Me.SecurityDescriptor, rtn.SecurityDescriptor, Me.SecurityDescriptor.Length)
		End If
		Return rtn
	End Function


End Class

''' <summary>
''' Port of the FILE_UTILITY structure, with changes to the flag area simplifying the meaning
''' </summary>
<DataContract()> Public Class MELRADEXFileUtility

	''' <summary>
	''' Serializable state for one file utility call. Request selects the operation, and some fields
	''' act as inputs or outputs depending on it.
	''' </summary>
	<DataMember(Order:=1)> Public Property EventCategory() As MELRADEXCommon.EventCategory
	<DataMember(Order:=2)> Public Property ErrorCode() As Integer
	Public Enum MELRADEX_File_Utility_Req

		'''' Denotes requested operation for this structure
		ioReqNone = 0

		'''While ioReqPosition takes the MoveMethod() and FileOffset() parameter, and leaves the other inputs unused, it also updates
		'''FileOffset with the Offset value determined.  For example, Query current file position of FILE_BEGIN, FileOffset = 0
		'''This can be used to find the file size with move method of FILE_END, file offset = 0, and will return the file size.
		ioReqPosition = 1

		ioReqClose = 2

		'''Sets creation, last access and last write times to file.
		''' <remarks>Given that when NTFS creates a file, it imposes a last access time of now on the new file.
		''' Therefore, the act of closing a file may fail to honor the Flags(ioCreationTime Or ioLastAccessTime Or ioLastWriteTime)
		''' bit settings </remarks>
		ioReqSetDates = 3

		'''' Provides information about file in struct
		ioReqGetStatstics = 4

		'''' Recompute file CRC
		ioReqReComputeCRC = 6
	End Enum


	''' <summary>
	''' The values 32 and 128 are not defined here, so casts from stored integers may show raw
	''' numbers in ToString.
	''' </summary>
	<Flags()> Public Enum MELRADEX_File_Utility_Flags
		'''' No control exists over what state variables return when operations fail.
		ioNone = 0
		'''' Given that when NTFS creates a file, it imposes a last access time of now on the new file.
		'''' Therefore, the act of closing a file may fail to honor the Flags(ioCreationTime Or ioLastAccessTime Or ioLastWriteTime)
		'''' bit settings/ 
		''' 
		'''' Select this to set the creation time.
		'''' Overrides MELRADEX_File_Create_Read_New_Flags(MELRADEX_File_Position_Restart)
		ioCreationTime = 1

		'''' Select this to set the last ACCESS time.
		'''' Overrides MELRADEX_File_Create_Read_New_Flags(MELRADEX_File_Position_Restart)
		''' 
		'''' Given that when NTFS creates a file, it imposes a last access time of now on the new file.
		'''' Therefore, the act of closing a file may fail to honor the Flags(ioCreationTime Or ioLastAccessTime Or ioLastWriteTime)
		'''' bit settings/ 
		ioLastAccessTime = 2

		'''' Select this to set the last write time.
		'''' Overrides MELRADEX_File_Create_Read_New_Flags(MELRADEX_File_Position_Restart)
		ioLastWriteTime = 4

		'''' Select this to delete the file
		'''' on Close requests.
		ioDeleteFile = 8

		'''' Select this to prevent reposition calls on Read/Write operations
		'''' to speed up the processing per io
		ioDontReposition = 16
		''' <summary>
		''' Always reset
		''' </summary>
		ioCloseSuccess = 64
		''' <summary>Set by request flag</summary>
		ioIsArchiveFile = 256
	End Enum

	<DataMember(Order:=3)> Public Property Request() As MELRADEX_File_Utility_Req
	<DataMember(Order:=4)> Public Property FileOffset() As Long
	<DataMember(Order:=5)> Public Property MoveMethod() As System.IO.SeekOrigin
	''' <summary>
	''' These times are dumped as raw Long values. Unlike MELRADEXFileRequest2, they are not
	''' converted to dates.
	''' </summary>
	<DataMember(Order:=6)> Public Property CreationTime() As Long
	<DataMember(Order:=7)> Public Property LastAccessTime() As Long
	<DataMember(Order:=8)> Public Property LastWriteTIme() As Long
	<DataMember(Order:=9)> Public Property cbDataStream() As Long
	<DataMember(Order:=10)> Public Property cbAllStreams() As Long
	''' <summary>
	''' This array is deep-copied by Clone, unlike the other reference fields.
	''' </summary>
	<DataMember(Order:=11)> Public Property HashValue() As Byte()
	<DataMember(Order:=12)> Public Property Flags() As MELRADEX_File_Utility_Flags
	<DataMember(Order:=13)> Public Property Version() As Integer


	''' <summary>
	''' Flat multi-line dump for logging. Time fields appear as raw numbers.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim rtn As String
		Dim sHash As String = ""

		' A null hash prints as an empty string rather than failing.
		If HashValue IsNot Nothing Then
			sHash = MELRADEXCommon.DisplayHexFromBytes(Me.HashValue)
		End If

		rtn = String.Format("MELRADEXFileUtility: StructVersion={0}, MELRADEXCommon.EventCategory={1}" & vbCrLf _
												& "ErrorCode={2}, Request={3}, FileOffset={4:n0}, MoveMethod={5}" & vbCrLf _
												& "CreationTime={6}, LastAccessTime={7}, LastWriteTime={8}" & vbCrLf _
												& "cbDataStream={9:n0}, cbAllStreams={10:n0}, HashValue={11}" & vbCrLf _
												& "Flags={12}" _
												, Version, Me.EventCategory _
												, Me.ErrorCode, Me.Request.ToString, Me.FileOffset, Me.MoveMethod.ToString _
												, Me.CreationTime, Me.LastAccessTime, LastWriteTIme _
												, Me.cbDataStream, cbAllStreams, sHash _
												, Flags.ToString _
												)

		Return rtn
	End Function

	''' <summary>
	'''Makes a shallow copy, then adds a deep copy of HashValue() array
	''' </summary>
	Public Function Clone() As MELRADEXFileUtility
		' Shallow copy first. The hash array is then replaced with its own copy so that changes to
		' one object's bytes do not show in the other.
		Dim rtn As MELRADEXFileUtility = DirectCast(Me.MemberwiseClone(), MELRADEXFileUtility)
		If Me.HashValue IsNot Nothing Then
			' An empty hash gives a new empty array. A null hash stays null.
			rtn.HashValue = New Byte(Me.HashValue.Length - 1) {}
			System.Array.Copy(Me.HashValue, rtn.HashValue, Me.HashValue.Length)
		End If
		Return rtn
	End Function


End Class
