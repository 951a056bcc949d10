' Defines a serializable work item for file tasks: a DataContract message carrying the action to
' perform, its paths, retry counters, transfer statistics, timing and attached payloads such as
' buffers, find data or delta requests. Members marked DataMember travel in the serialized form in
' the sequence their Order values give, while the rest are local state that
' MergeUnSerializedMembers copies over from another instance. Clone makes a shallow copy with a
' fresh identity and its own ActionPaths, and CloneReferences deep-copies the attached payload
' objects into a given destination. CompareTo orders requests by WhenToProcess and then
' RequestOrder, and the default FullPath property builds path strings from an ActionPath root,
' Subfolder and a file name.
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading
Imports DorleTra
Imports PelneVex
Imports DalvaTix.MELRADEXCrypto

''' <summary>
''' The KnownType entries register the payload classes with the data contract serializer, so
''' instances of them can be read back even where the runtime type differs from a member's declared
''' type.
''' </summary>
<DataContract(), KnownType(GetType(ServerInfo)), KnownType(GetType(MELRADEXPathRequest)), _
    KnownType(GetType(MELRADEXFileUtility)), KnownType(GetType(FileBuffer)), KnownType(GetType(MELRADEXVolumeInfoData)), _
    KnownType(GetType(MELRADEXFindData)), KnownType(GetType(DeltaRequest))>
Public Class FileTaskRequest
    Implements IComparable(Of FileTaskRequest)

    ''' <summary>
    ''' Shared by every instance and not part of the serialized contract; the per-instance
    ''' RequestOrder below is a separate value, and it is the one CompareTo uses as its tie-breaker.
    ''' </summary>
    Public Shared Property s_RequestOrder As Long

    ''' <summary>
    ''' Shared and writable, so a change here affects every request in the process; being Shared, it
    ''' is never serialized.
    ''' </summary>
    Public Shared SerializedOverheadSize As Integer = 2800

    ''' <summary>
    ''' Each constructed instance gets a new Guid from this initializer. Deserialized instances take
    ''' their id from the stream instead, because the data contract serializer runs neither field
    ''' initializers nor constructors. Clone replaces it with a new Guid.
    ''' </summary>
    Private _RequestId As Guid = Guid.NewGuid
    <DataMember(Order:=1)>
    Public Property RequestId() As Guid
        Get
            Return _RequestId
        End Get
        Set(ByVal value As Guid)
            _RequestId = value
        End Set
    End Property

    ''' <summary>
    ''' Clone sets this to the source's ParentRequestId, or to the source's RequestId when that is
    ''' empty. Every clone in a chain therefore points at the first request rather than at its
    ''' direct predecessor.
    ''' </summary>
    Private _ParentRequestId As Guid
    <DataMember(Order:=2)>
    Public Property ParentRequestId() As Guid
        Get
            Return _ParentRequestId
        End Get
        Set(ByVal value As Guid)
            _ParentRequestId = value
        End Set
    End Property

    Private _JobId As Guid
    <DataMember(Order:=3)>
    Public Property JobId() As Guid
        Get
            Return _JobId
        End Get
        Set(ByVal value As Guid)
            _JobId = value
        End Set
    End Property

    Private _JobDisplayId As String
    <DataMember(Order:=4)>
    Public Property JobDisplayId() As String
        Get
            Return _JobDisplayId
        End Get
        Set(ByVal value As String)
            _JobDisplayId = value
        End Set
    End Property

    Private _OriginFileTaskId As Guid
    <DataMember(Order:=5)>
    Public Property OriginFileTaskId() As Guid
        Get
            Return _OriginFileTaskId
        End Get
        Set(ByVal value As Guid)
            _OriginFileTaskId = value
        End Set
    End Property

    Private _DestinationFileTaskId As Guid
    <DataMember(Order:=6)>
    Public Property DestinationFileTaskId() As Guid
        Get
            Return _DestinationFileTaskId
        End Get
        Set(ByVal value As Guid)
            _DestinationFileTaskId = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this property stamps any value at or before the sentinel early date with the current
    ''' UTC time. That includes the Date.MinValue a freshly constructed instance holds. A read
    ''' therefore has a side effect, and the returned value is never that early.
    ''' </summary>
    Private _WhenToProcess As Date
    <DataMember(Order:=7, IsRequired:=True)>
    Public Property WhenToProcess() As Date
        Get
            ' Both the getter and the setter force DateTimeKind.Unspecified, so the value carries
            ' no UTC or local marker into serialization or comparisons. Example: a new request
            ' first read at 10:00 UTC returns 10:00 with kind Unspecified, and later reads return
            ' that same stored value.
            If _WhenToProcess <= #1/1/1900# Then _
                _WhenToProcess = Date.SpecifyKind(Date.UtcNow, DateTimeKind.Unspecified)
            Return _WhenToProcess
        End Get
        Set(ByVal value As Date)
            _WhenToProcess = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    Private _FileAction As ZendaTec.FileTaskRequest.ActionRequests
    <DataMember(Order:=8)>
    Public Property FileAction() As ZendaTec.FileTaskRequest.ActionRequests
        Get
            Return _FileAction
        End Get
        Set(ByVal value As ZendaTec.FileTaskRequest.ActionRequests)
            _FileAction = value
        End Set
    End Property

    ''' <summary>
    ''' IsCopyAction consults this only when FileAction is ForwardRequest; Clone resets it to None.
    ''' </summary>
    Private _ForwardedFileAction As ZendaTec.FileTaskRequest.ActionRequests
    <DataMember(Order:=9)>
    Public Property ForwardedFileAction() As ZendaTec.FileTaskRequest.ActionRequests
        Get
            Return _ForwardedFileAction
        End Get
        Set(ByVal value As ZendaTec.FileTaskRequest.ActionRequests)
            _ForwardedFileAction = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of both the FolderScan flag and FileActionsFlags.Folder; nothing in this class
    ''' keeps them in agreement.
    ''' </summary>
    Private _IsFolder As Boolean

    <DataMember(Order:=10)>
    Public Property IsFolder() As Boolean
        Get
            Return _IsFolder
        End Get
        Set(ByVal value As Boolean)
            _IsFolder = value
        End Set
    End Property

    Private _Subfolder As String
    <DataMember(Order:=11)>
    Public Property Subfolder() As String
        Get
            Return _Subfolder
        End Get
        Set(ByVal value As String)
            _Subfolder = value
        End Set
    End Property

    ''' <summary>
    ''' Constructors start this at -1, which lies outside every ActionPaths index. The DataMember is
    ''' required, so a serialized form that lacks it fails to deserialize.
    ''' </summary>
    Private _SourcePathIdx As Integer
    <DataMember(Order:=12, IsRequired:=True)>
    Public Property SourcePathIdx() As Integer
        Get
            Return _SourcePathIdx
        End Get
        Set(ByVal value As Integer)
            _SourcePathIdx = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized, unlike FileRetriesAllowed and FileRetryDelay. The attempt count therefore
    ''' survives a round trip, while the limits have to be restored with MergeUnSerializedMembers.
    ''' </summary>
    Private _FileRetriesAttempted As Integer
    <DataMember(Order:=13)>
    Public Property FileRetriesAttempted() As Integer
        Get
            Return _FileRetriesAttempted
        End Get
        Set(ByVal value As Integer)
            _FileRetriesAttempted = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized along with OpenRetryDelay, whereas OpenRetriesAllowed is local state only.
    ''' </summary>
    Private _OpenRetriesAttempted As Integer
    <DataMember(Order:=14)>
    Public Property OpenRetriesAttempted() As Integer
        Get
            Return _OpenRetriesAttempted
        End Get
        Set(ByVal value As Integer)
            _OpenRetriesAttempted = value
        End Set
    End Property

    ''' <summary>
    ''' Exception data that travels with the request, as opposed to the ex property further down,
    ''' which is not serialized. ToString prints ex when it is set and falls back to this otherwise.
    ''' Clone keeps both only when KeepActionResults is True.
    ''' </summary>
    Private _exData As DorleTra.MELRADEXExceptionData
    <DataMember(Order:=15)>
    Public Property exData() As DorleTra.MELRADEXExceptionData
        Get
            Return _exData
        End Get
        Set(ByVal value As DorleTra.MELRADEXExceptionData)
            _exData = value
        End Set
    End Property

    ''' <summary>
    ''' Constructors set this to the sentinel early date rather than leaving Date.MinValue. Unlike
    ''' WhenToProcess, its getter does not replace the sentinel, and the DataMember is required.
    ''' </summary>
    Private _TaskQueueTime As Date
    <DataMember(Order:=16, IsRequired:=True)>
    Public Property TaskQueueTime() As Date
        Get
            Return _TaskQueueTime
        End Get
        Set(ByVal value As Date)
            _TaskQueueTime = Date.SpecifyKind(value, System.DateTimeKind.Unspecified)
        End Set
    End Property

    ''' <summary>
    ''' The low 16 bits and the top 8 bits are independent flags. Bits 16 to 23, covered by
    ''' ScanReasonFlags, instead hold a single numeric scan reason rather than separate bits.
    ''' </summary>
    <System.Flags()>
    Public Enum RequestFlags As Integer 
        None = &H0
        CompareOneCRC = &H1    'needed for FileTask
        CompareBytes = &H2     'needed for FileTask
        TransmitTaskIdHeader = &H4 'prepare to transmit the task id
        TransmitTaskIdRHeader = &H8 'prepare to transmit the task id
        IgnoreFileResumes = &H10 'Ignore file resume information and make a full copy
        FolderScan = &H20
        DoNotLogAction = &H40  'Do not log the action in the JournalProcessor
        CopyReparseStream = &H80 'Get the reparse data from the file and write it to the destination
        FileLockHeld = &H100    'Files Exists will obtain a lock to the file and get the FILE object
        MultiChanges = &H200    'Process received additional changes after the originating event
        RetryFileEvent = &H400   'this event is a retry
        CopyWhileLocked = &H800 'copying a file that is in use after a time out
        RequestWasSplit = &H1000   'Request was divided into sub tasks due to folder size or block cache/network load
        PreserveRequestOrder = &H2000 'try to keep tasks in the order they are added to the work queue
        PathDroppedDuringProcessing = &H4000 'a path had too many errors during processing and has been dropped
        DeleteTempFilesOnClose = &H8000 'This request has a copy file which will be created with a temp file name and renamed to its final file name after the close action
        ''' <summary>
        ''' Mask Flags with this and compare the result for equality with a ScanReason_ value;
        ''' testing a reason with And alone misfires because the reasons share bits. Example:
        ''' ScanReason_RetryPathTooLong is &amp;H30000, so Flags And ScanReason_NoJournal is
        ''' non-zero for it even though the reason is not NoJournal.
        ''' </summary>
        ScanReasonFlags = &HFF0000     'PathScanReasons bit mask
        ScanReason_ArchiveThin = &H10000  'requesting the scan to thin the archive folders in a folder
        ScanReason_NoJournal = &H20000 'scanning due to journal lost, disabled or unavailable
        ScanReason_RetryPathTooLong = &H30000 'scanning due to path to long retry
        ScanReason_AgentOptimize = &H40000 'scanning due to agent requested optimizing
        ScanReason_RenameUnMon = &H50000 'scanning due to rename away
        ScanReason_RenameFail = &H60000 'scanning due to rename away fail
        ScanReason_Rules = &H70000  'scanning due to a rule change or from scanning to check rules
        ScanReason_Requested = &H80000  'scanning due to management request
        ScanReason_FirstUse = &H90000  'scanning due to first use based on rule
        ScanReason_JobChanged = &HA0000  'scanning due to job being changed
        ScanReason_NotEnoughHistory = &HB0000   'scanning due to not enough data in the journal disabled or unavailable
        ScanReason_FRNNotFound = &HC0000    'scanning due to journal data does not match catalog data
        ScanReason_VolChanged = &HD0000     'scanning due to a volume being removed or fomated
        ScanReason_LargeJrnl = &HD00000   'scanning due to a journal being marked "Too Large"
        ScanReason_BadUSN = &HE00000      'scanning a file with a requested change missing from the journal
        ScanReason_NewJournalId = &HF00000  'scanning due to journal ID change
        ''' <summary>
        ''' Independent flag bits resume above the scan reason field and run from bit 24 to bit 31.
        ''' ForArchiveThin occupies the sign bit of the Integer base type, so any Flags value that
        ''' includes it is negative.
        ''' </summary>
        AllowFolderDelete = &H1000000    'agent is designated to be able to delete folders
        IsResponse = &H2000000        'this item is returned from server or agent which should be written back to the FileActionsRow
        DelayFileCopies = &H4000000  'Waiting for first block of an agent to complete before copying other blocks (used for delta file compares)
        HashSHA512Crypto = &H8000000     'cryptographic hash used for file compares
        HashSHA256Crypto = &H10000000     'cryptographic hash used for file compares
        ForBackupFile = &H20000000       'backing up files to destination
        SymKeyForDecryt = &H40000000     'request wants us to get the SymKey by decrypting the task request
        ForArchiveThin = &H80000000
    End Enum

    ''' <summary>
    ''' Also changed by the PrimaryFileName setter, which adds or removes FolderScan; IsFolderScan
    ''' reads this field directly.
    ''' </summary>
    Private _Flags As ZendaTec.FileTaskRequest.RequestFlags
    <DataMember(Order:=17)>
    Public Property Flags() As ZendaTec.FileTaskRequest.RequestFlags
        Get
            Return _Flags
        End Get
        Set(ByVal value As ZendaTec.FileTaskRequest.RequestFlags)
            _Flags = value
        End Set
    End Property

    Private _AgentCompressLevel As Integer
    <DataMember(Order:=18)>
    Public Property AgentCompressLevel() As Integer
        Get
            Return _AgentCompressLevel
        End Get
        Set(ByVal value As Integer)
            _AgentCompressLevel = value
        End Set
    End Property

    Private _HasFtpActionPath As Boolean
    <DataMember(Order:=19)>
    Public Property HasFtpActionPath() As Boolean
        Get
            Return _HasFtpActionPath
        End Get
        Set(ByVal value As Boolean)
            _HasFtpActionPath = value
        End Set
    End Property

    Private _ThreadPriority As System.Threading.ThreadPriority
    <DataMember(Order:=20)>
    Public Property ThreadPriority() As System.Threading.ThreadPriority
        Get
            Return _ThreadPriority
        End Get
        Set(ByVal value As System.Threading.ThreadPriority)
            _ThreadPriority = value
        End Set
    End Property

    Private _MaxNetLoad As Integer
    <DataMember(Order:=21)>
    Public Property MaxNetLoad() As Integer
        Get
            Return _MaxNetLoad
        End Get
        Set(ByVal value As Integer)
            _MaxNetLoad = value
        End Set
    End Property

    Private _PeakBandwidth As Integer
    <DataMember(Order:=22)>
    Public Property PeakBandwidth() As Integer
        Get
            Return _PeakBandwidth
        End Get
        Set(ByVal value As Integer)
            _PeakBandwidth = value
        End Set
    End Property

    Private _MaxDataBlocksize As Integer
    <DataMember(Order:=23)>
    Public Property MaxDataBlocksize() As Integer
        Get
            Return _MaxDataBlocksize
        End Get
        Set(ByVal value As Integer)
            _MaxDataBlocksize = value
        End Set
    End Property

    Private _BlocksTransmitted As Integer
    <DataMember(Order:=24)>
    Public Property BlocksTransmitted() As Integer
        Get
            Return _BlocksTransmitted
        End Get
        Set(ByVal value As Integer)
            _BlocksTransmitted = value
        End Set
    End Property

    Private _BytesTransmitted As Long
    <DataMember(Order:=25)>
    Public Property BytesTransmitted() As Long
        Get
            Return _BytesTransmitted
        End Get
        Set(ByVal value As Long)
            _BytesTransmitted = value
        End Set
    End Property

    Private _BytesCopied As Long
    <DataMember(Order:=26)>
    Public Property BytesCopied() As Long
        Get
            Return _BytesCopied
        End Get
        Set(ByVal value As Long)
            _BytesCopied = value
        End Set
    End Property

    Private _TransmissionTime As Double
    <DataMember(Order:=27)>
    Public Property TransmissionTime() As Double
        Get
            Return _TransmissionTime
        End Get
        Set(ByVal value As Double)
            _TransmissionTime = value
        End Set
    End Property

    Private _ComServiceAccessName As String
    <DataMember(Order:=28)>
    Public Property ComServiceAccessName() As String
        Get
            Return _ComServiceAccessName
        End Get
        Set(ByVal value As String)
            _ComServiceAccessName = value
        End Set
    End Property

    Private _OriginServiceAccessName As String
    <DataMember(Order:=29)>
    Public Property OriginServiceAccessName() As String
        Get
            Return _OriginServiceAccessName
        End Get
        Set(ByVal value As String)
            _OriginServiceAccessName = value
        End Set
    End Property

    Private _AgentReg1 As String
    <DataMember(Order:=30)>
    Public Property AgentReg1() As String
        Get
            Return _AgentReg1
        End Get
        Set(ByVal value As String)
            _AgentReg1 = value
        End Set
    End Property

    Private _AgentReg2 As String
    <DataMember(Order:=31)>
    Public Property AgentReg2() As String
        Get
            Return _AgentReg2
        End Get
        Set(ByVal value As String)
            _AgentReg2 = value
        End Set
    End Property

    ''' <summary>
    ''' This member and the payload members after it, through DeltaRequest, are shared by reference
    ''' between a request and its Clone. CloneReferences gives a destination its own copies of them.
    ''' </summary>
    Private _FileUtility As MELRADEXFileUtility
    <DataMember(Order:=32)>
    Public Property FileUtility() As MELRADEXFileUtility
        Get
            Return _FileUtility
        End Get
        Set(ByVal value As MELRADEXFileUtility)
            _FileUtility = value
        End Set
    End Property

    Private _FindData As MELRADEXFindData
    <DataMember(Order:=33)>
    Public Property FindData() As MELRADEXFindData
        Get
            Return _FindData
        End Get
        Set(ByVal value As MELRADEXFindData)
            _FindData = value
        End Set
    End Property

    Private _ServerInfo As ServerInfo
    <DataMember(Order:=34)>
    Public Property ServerInfo() As ServerInfo
        Get
            Return _ServerInfo
        End Get
        Set(ByVal value As ServerInfo)
            _ServerInfo = value
        End Set
    End Property

    Private _PathRequest As MELRADEXPathRequest
    <DataMember(Order:=35)>
    Public Property PathRequest() As MELRADEXPathRequest
        Get
            Return _PathRequest
        End Get
        Set(ByVal value As MELRADEXPathRequest)
            _PathRequest = value
        End Set
    End Property

    Private _VolumeInfo As MELRADEXVolumeInfoData
    <DataMember(Order:=36)>
    Public Property VolumeInfo() As MELRADEXVolumeInfoData
        Get
            Return _VolumeInfo
        End Get
        Set(ByVal value As MELRADEXVolumeInfoData)
            _VolumeInfo = value
        End Set
    End Property

    Private _Buffer As FileBuffer
    <DataMember(Order:=37)>
    Public Property Buffer() As FileBuffer
        Get
            Return _Buffer
        End Get
        Set(ByVal value As FileBuffer)
            _Buffer = value
        End Set
    End Property
    
    Private _DeltaRequest As DeltaRequest
    <DataMember(Order:=38)>
    Public Property DeltaRequest() As DeltaRequest
        Get
            Return _DeltaRequest
        End Get
        Set(ByVal value As DeltaRequest)
            _DeltaRequest = value
        End Set
    End Property

    ''' <summary>
    ''' The DataMember sits on the field, so deserialization writes it directly and bypasses the
    ''' setter below. The FolderScan flag and the ActionPaths file names are then whatever the
    ''' stream carried. The initializer gives constructed instances an empty name, but deserialized
    ''' ones depend on the stream.
    ''' </summary>
    <DataMember(Order:=39)>
    Private _PrimaryFileName As String = "" 'some actions (close file and file compare) do not use an action path entry.
    Public Property PrimaryFileName() As String
        Get
            Return _PrimaryFileName
        End Get
        Set(ByVal value As String)
            _PrimaryFileName = value
            ' A name of "." or a name ending in "*" marks a folder scan, and any other name clears
            ' FolderScan. Example: "*.doc" sets the flag, while "report.doc" and "a*b" clear it,
            ' since only the last character is checked. The mask in the Else branch names every
            ' other defined RequestFlags bit, so a new flag value must be added to it or this
            ' setter will clear it.
            If _PrimaryFileName = "." OrElse _PrimaryFileName.EndsWith("*") Then
                'this is a folder scan
                'all folder scan tasks will use the wild card character to find files
                'or the "." Which means scan all files and file folders in this folder and subfolders
                Flags = Flags Or RequestFlags.FolderScan
            Else
                'remove the folder scan flag
                Flags = Flags And (RequestFlags.CompareOneCRC Or RequestFlags.CompareBytes Or RequestFlags.TransmitTaskIdHeader Or RequestFlags.TransmitTaskIdRHeader Or RequestFlags.IgnoreFileResumes Or RequestFlags.DoNotLogAction Or RequestFlags.CopyReparseStream Or RequestFlags.FileLockHeld Or RequestFlags.MultiChanges Or RequestFlags.RetryFileEvent Or RequestFlags.CopyWhileLocked Or RequestFlags.RequestWasSplit Or RequestFlags.PreserveRequestOrder Or RequestFlags.PathDroppedDuringProcessing Or RequestFlags.DeleteTempFilesOnClose Or RequestFlags.ScanReasonFlags Or RequestFlags.AllowFolderDelete Or RequestFlags.IsResponse Or RequestFlags.DelayFileCopies Or RequestFlags.HashSHA512Crypto Or RequestFlags.HashSHA256Crypto Or RequestFlags.ForBackupFile Or RequestFlags.SymKeyForDecryt Or RequestFlags.ForArchiveThin)
            End If
            'PrimaryFileName and ActionPaths.FileName must have the same value
            For Each ap As ZendaTec.ActionPath In Me.ActionPaths
                ' Every ActionPath's FileName is overwritten with the new name. Assigning
                ' ActionPaths afterwards leaves the new entries with their own names. The loop
                ' relies on ActionPaths not being Nothing, which both constructors ensure.
                ap.FileName = _PrimaryFileName
            Next
        End Set
    End Property

    Private _FileActnFlags As ZendaTec.FileTaskRequest.FileActionsFlags
    <DataMember(Order:=40)>
    Public Property FileActnFlags() As ZendaTec.FileTaskRequest.FileActionsFlags
        Get
            Return _FileActnFlags
        End Get
        Set(ByVal value As ZendaTec.FileTaskRequest.FileActionsFlags)
            _FileActnFlags = value
        End Set
    End Property

    ''' <summary>
    ''' Values after None count up implicitly until FindData, which is pinned to 30.
    ''' JournalEventBusy is therefore 22, and 23 to 29 are unassigned. Inserting a member shifts the
    ''' numbers of the members that follow it, up to the next explicit value.
    ''' </summary>
    Public Enum ActionRequests As Integer
        None = 0
        Copy
        Move
        Delete
        Alter
        Rename
        ArchiveAdd
        ArchiveDelete
        ArchiveAlter
        Compare
        Create
        FileExists
        FolderExists
        OpenFile
        CloseFile
        CloseFileSuccess
        ReadFileBlock
        WriteFileBlock
        StartDeltaCopy
        DeltaRequest
        ReturningDeltas
        JournalEvent
        JournalEventBusy
        FindData = 30
        ServerInfo
        PathInfo
        VolumeInfo
        PrepareForCopy
        ConnectToPath
        FileUtility
        PauseCopyBlockSends     'pause sending network traffic while job runs in backup window
        ResumeCopyBlockSends    'resume sending network traffic at the end of a job's backup window
        CopyBlockError
        CancelFileActions       'stop working this job until further notice
        SQLBackupDb             'backup transaction logs or databases from related SQL server to local or remote file
        ForwardRequest
        RefreshConfig
        SQLRestoreDb
        CancelJobTasks
        ExecuteStartScript
        ExecuteEndScript
        ResendBlock
        DeleteTempFiles
    End Enum

    ''' <summary>
    ''' Folder2 uses the top bit, which makes it negative in the default Integer base type.
    ''' </summary>
    <System.Flags()> _
    Public Enum FileActionsFlags
        None = 0
        HasSubs = 1
        MultRules = 2
        Folder = 4
        RuleParent = 8
        Actions = 16
        DontScan = 64
        UnNestDir = 128
        Overridden = 4096
        NoRuleApplies = 8192
        Folder2 = &H80000000
    End Enum

    ''' <summary>
    ''' Required in the serialized form. Constructors create it either empty or filled with NumPaths
    ''' new entries. Clone and ToString tolerate a Nothing array and Nothing entries, but FullPath
    ''' indexes it directly.
    ''' </summary>
    Private _ActionPaths() As ActionPath
    <DataMember(Order:=42, IsRequired:=True)>
    Public Property ActionPaths() As ActionPath()
        Get
            Return _ActionPaths
        End Get
        Set(ByVal value As ActionPath())
            _ActionPaths = value
        End Set
    End Property

    ''' <summary>
    ''' The DataMember is on the property, so deserialization runs this setter and rebuilds
    ''' ComServerNameUpper, which is not serialized itself. Every assignment also discards
    ''' ServiceItem, even when the same name is set again.
    ''' </summary>
    Private _ComServerName As String
    <DataMember(Order:=43)>
    Public Property ComServerName() As String
        Get
            Return _ComServerName
        End Get
        Set(ByVal value As String)
            _ComServerName = value
            If _ComServerName IsNot Nothing Then
                ComServerNameUpper = _ComServerName.ToUpperInvariant
            Else
                ComServerNameUpper = Nothing
            End If
            ServiceItem = Nothing
        End Set
    End Property

    Private _OriginComServerName As String
    <DataMember(Order:=44)>
    Public Property OriginComServerName() As String
        Get
            Return _OriginComServerName
        End Get
        Set(ByVal value As String)
            _OriginComServerName = value
        End Set
    End Property

    Private _ViaServiceBus As Boolean
    <DataMember(Order:=45)>
    Public Property ViaServiceBus() As Boolean
        Get
            Return _ViaServiceBus
        End Get
        Set(ByVal value As Boolean)
            _ViaServiceBus = value
        End Set
    End Property

    Private _QueuedActionId As Long
    <DataMember(Order:=48)>
    Public Property QueuedActionId() As Long
        Get
            Return _QueuedActionId
        End Get
        Set(ByVal value As Long)
            _QueuedActionId = value
        End Set
    End Property

    ''' <summary>
    ''' CompareTo falls back to this value when WhenToProcess compares equal. Requests due at the
    ''' same moment therefore come out in ascending RequestOrder.
    ''' </summary>
    Private _RequestOrder As Long
    <DataMember(Order:=49)>
    Public Property RequestOrder() As Long
        Get
            Return _RequestOrder
        End Get
        Set(ByVal value As Long)
            _RequestOrder = value
        End Set
    End Property

    Private _OpenRetryDelay As Integer
    <DataMember(Order:=50)>
    Public Property OpenRetryDelay() As Integer
        Get
            Return _OpenRetryDelay
        End Get
        Set(ByVal value As Integer)
            _OpenRetryDelay = value
        End Set
    End Property

    ''' <summary>
    ''' May be Nothing, in which case ToString and CloneReferences skip it. CloneReferences
    ''' otherwise gives the destination a new list of deep-copied buffers.
    ''' </summary>
    Private _FileBuffers As List(Of FileBuffer)
    <DataMember(Order:=51)>
    Public Property FileBuffers() As List(Of FileBuffer)
        Get
            Return _FileBuffers
        End Get
        Set(ByVal value As List(Of FileBuffer))
            _FileBuffers = value
        End Set
    End Property

    Private _HubServerName As String
    <DataMember(Order:=53)>
    Public Property HubServerName() As String
        Get
            Return _HubServerName
        End Get
        Set(ByVal value As String)
            _HubServerName = value
        End Set
    End Property

    ''' <summary>
    ''' ToString reports only whether a key is present and never prints the key text.
    ''' </summary>
    Private _SymKey As String
    <DataMember(Order:=54)>
    Public Property SymKey() As String
        Get
            Return _SymKey
        End Get
        Set(ByVal value As String)
            _SymKey = value
        End Set
    End Property

    ''' <summary>
    ''' Constructed instances start with this provider. Deserialized ones take the serialized value,
    ''' since initializers are not run for them.
    ''' </summary>
    Private _SymKeyType As Symmetric.Provider = Symmetric.Provider.AESOfMELRADEX
    <DataMember(Order:=55)>
    Public Property SymKeyType() As Symmetric.Provider
        Get
            Return _SymKeyType
        End Get
        Set(ByVal value As Symmetric.Provider)
            _SymKeyType = value
        End Set
    End Property

    Private _UseUdpTransport As Boolean
    <DataMember(Order:=56)>
    Public Property UseUdpTransport() As Boolean
        Get
            Return _UseUdpTransport
        End Get
        Set(ByVal value As Boolean)
            _UseUdpTransport = value
        End Set
    End Property

    ''' <summary>
    ''' Not serialized. The ComServerName setter keeps it as the invariant upper-case form of that
    ''' name, so a direct assignment here can leave the two out of step.
    ''' </summary>
    Private _ComServerNameUpper As String
    Public Property ComServerNameUpper() As String
        Get
            Return _ComServerNameUpper
        End Get
        Set(ByVal value As String)
            _ComServerNameUpper = value
        End Set
    End Property

    ''' <summary>
    ''' This property and the other time properties that follow are not serialized. Their setters
    ''' strip the DateTimeKind, and MergeUnSerializedMembers carries them from one instance to
    ''' another.
    ''' </summary>
    Private _TaskStartTime As Date
    Public Property TaskStartTime() As Date
        Get
            Return _TaskStartTime
        End Get
        Set(ByVal value As Date)
            _TaskStartTime = Date.SpecifyKind(value, System.DateTimeKind.Unspecified)
        End Set
    End Property

    Private _TaskFinishTime As Date
    Public Property TaskFinishTime() As Date
        Get
            Return _TaskFinishTime
        End Get
        Set(ByVal value As Date)
            _TaskFinishTime = Date.SpecifyKind(value, System.DateTimeKind.Unspecified)
        End Set
    End Property

    Private _JrnlStartTime As Date
    Public Property JrnlStartTime() As Date
        Get
            Return _JrnlStartTime
        End Get
        Set(ByVal value As Date)
            _JrnlStartTime = Date.SpecifyKind(value, System.DateTimeKind.Unspecified)
        End Set
    End Property

    ''' <summary>
    ''' Not serialized; Clone copies it only when KeepActionResults is True, and ToString prefers it
    ''' over exData.
    ''' </summary>
    Private _ex As MELRADEXException
    Public Property ex As MELRADEXException
        Get
            Return _ex
        End Get
        Set(value As MELRADEXException)
            _ex = value
        End Set
    End Property

    ''' <summary>
    ''' OpenRetriesAllowed, FileRetriesAllowed and FileRetryDelay are local settings that are not
    ''' serialized. Only the attempt counters and OpenRetryDelay travel, so a receiving instance has
    ''' to regain the limits through MergeUnSerializedMembers.
    ''' </summary>
    Private _OpenRetriesAllowed As Integer
    Public Property OpenRetriesAllowed() As Integer
        Get
            Return _OpenRetriesAllowed
        End Get
        Set(ByVal value As Integer)
            _OpenRetriesAllowed = value
        End Set
    End Property

    Private _FileRetriesAllowed As Integer
    Public Property FileRetriesAllowed() As Integer
        Get
            Return _FileRetriesAllowed
        End Get
        Set(ByVal value As Integer)
            _FileRetriesAllowed = value
        End Set
    End Property

    Private _FileRetryDelay As Integer
    Public Property FileRetryDelay() As Integer
        Get
            Return _FileRetryDelay
        End Get
        Set(ByVal value As Integer)
            _FileRetryDelay = value
        End Set
    End Property

    ''' <summary>
    ''' StartDeltaCopy counts as a copy only as the direct action. A ForwardRequest is judged by
    ''' ForwardedFileAction against a shorter list that omits it. Example: ForwardRequest with
    ''' ForwardedFileAction Move gives True, but with StartDeltaCopy it gives False.
    ''' </summary>
    Public ReadOnly Property IsCopyAction As Boolean
        Get
            Select Case FileAction
                Case ActionRequests.Copy, ActionRequests.Move, ActionRequests.Compare, ActionRequests.StartDeltaCopy, _
                    ActionRequests.SQLBackupDb, ActionRequests.SQLRestoreDb
                    Return True
                Case ActionRequests.ForwardRequest
                    Select Case ForwardedFileAction
                        Case ActionRequests.Copy, ActionRequests.Move, ActionRequests.Compare, _
                            ActionRequests.SQLBackupDb, ActionRequests.SQLRestoreDb
                            Return True
                        Case Else
                            Return False
                    End Select
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Private _EventTime As Date
    Public Property EventTime() As Date
        Get
            Return _EventTime
        End Get
        Set(ByVal value As Date)
            _EventTime = Date.SpecifyKind(value, System.DateTimeKind.Unspecified)
        End Set
    End Property

    Private _JrnlItemNumber As Integer
    Public Property JrnlItemNumber() As Integer
        Get
            Return _JrnlItemNumber
        End Get
        Set(ByVal value As Integer)
            _JrnlItemNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Untyped and not serialized. MemberwiseClone hands the same object to any Clone, and
    ''' MergeUnSerializedMembers does not copy it.
    ''' </summary>
    Private _JobState As Object
    Public Property JobState() As Object
        Get
            Return _JobState
        End Get
        Set(ByVal value As Object)
            _JobState = value
        End Set
    End Property

    ''' <summary>
    ''' Untyped and not serialized. Clone passes the same object to the copy, and every
    ''' ComServerName assignment resets it to Nothing.
    ''' </summary>
    Private _ServiceItem As Object
    Public Property ServiceItem() As Object
        Get
            Return _ServiceItem
        End Get
        Set(ByVal value As Object)
            _ServiceItem = value
        End Set
    End Property

    ''' <summary>
    ''' Not serialized and not copied by MergeUnSerializedMembers, so a deserialized request keeps
    ''' Guid.Empty here unless it is set directly.
    ''' </summary>
    Private _SourceId As Guid
    Public Property SourceId() As Guid
        Get
            Return _SourceId
        End Get
        Set(ByVal value As Guid)
            _SourceId = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the field directly, so unlike WhenToProcess it has no side effect. Its value follows
    ''' whatever the PrimaryFileName setter last did to FolderScan.
    ''' </summary>
    Public ReadOnly Property IsFolderScan As Boolean
        Get
            Return (_Flags And RequestFlags.FolderScan) <> RequestFlags.None
        End Get
    End Property

    Private _IdxRel As Integer
    Public Property IdxRel() As Integer
        Get
            Return _IdxRel
        End Get
        Set(ByVal value As Integer)
            _IdxRel = value
        End Set
    End Property

    Private _NodeItemId As String
    Public Property NodeItemId() As String
        Get
            Return _NodeItemId
        End Get
        Set(ByVal value As String)
            _NodeItemId = value
        End Set
    End Property

    Private _RuleNum As Integer
    Public Property RuleNum() As Integer
        Get
            Return _RuleNum
        End Get
        Set(ByVal value As Integer)
            _RuleNum = value
        End Set
    End Property

    Private _ChangeEvent As MELRADEXEnums.MonitorChangeEvents
    Public Property ChangeEvent() As MELRADEXEnums.MonitorChangeEvents
        Get
            Return _ChangeEvent
        End Get
        Set(ByVal value As MELRADEXEnums.MonitorChangeEvents)
            _ChangeEvent = value
        End Set
    End Property

    Private _MonReason As MELRADEXEnums.USN_ReasonCodes
    Public Property MonReason() As MELRADEXEnums.USN_ReasonCodes
        Get
            Return _MonReason
        End Get
        Set(ByVal value As MELRADEXEnums.USN_ReasonCodes)
            _MonReason = value
        End Set
    End Property

    Private _RetryReason As DorleTra.MELRADEXCommon.EventCategory
    Public Property RetryReason() As DorleTra.MELRADEXCommon.EventCategory
        Get
            Return _RetryReason
        End Get
        Set(ByVal value As DorleTra.MELRADEXCommon.EventCategory)
            _RetryReason = value
        End Set
    End Property

    ''' <summary>
    ''' Constructors start it at -1, as they do SourcePathIdx, but this index is not serialized.
    ''' </summary>
    Private _TriggerPathIdx As Integer
    Public Property TriggerPathIdx() As Integer
        Get
            Return _TriggerPathIdx
        End Get
        Set(ByVal value As Integer)
            _TriggerPathIdx = value
        End Set
    End Property

    Private _QID As Guid
    Public Property QID() As Guid
        Get
            Return _QID
        End Get
        Set(ByVal value As Guid)
            _QID = value
        End Set
    End Property

    Private _InQueueTable As Boolean
    Public Property InQueueTable() As Boolean
        Get
            Return _InQueueTable
        End Get
        Set(ByVal value As Boolean)
            _InQueueTable = value
        End Set
    End Property

    ''' <summary>
    ''' Not serialized. Clone always clears it, and MergeUnSerializedMembers fills it only when this
    ''' request has none.
    ''' </summary>
    Private _FileActionsRow As Object
    Public Property FileActionsRow() As Object
        Get
            Return _FileActionsRow
        End Get
        Set(ByVal value As Object)
            _FileActionsRow = value
        End Set
    End Property

    ''' <summary>
    ''' The DataMember sits on the field, so the creation stamp survives serialization. The property
    ''' is read-only, and only MergeUnSerializedMembers rewrites the field after construction.
    ''' MemberwiseClone copies it, so a Clone reports the original creation time.
    ''' </summary>
    <DataMember(Order:=41)>
    Private m_WhenCreated As Date = Date.SpecifyKind(Date.UtcNow, System.DateTimeKind.Unspecified)
    Public ReadOnly Property WhenCreated() As Date
        Get
            Return m_WhenCreated
        End Get
    End Property

    ''' <summary>
    ''' Assigned once per constructor call from the shared counter. Deserialized instances keep 0
    ''' because no constructor runs for them. Clone copies the source's value, so the number is not
    ''' unique across clones.
    ''' </summary>
    Private _InstanceId As Long
    Friend ReadOnly Property InstanceId As Long
        Get
            Return _InstanceId
        End Get
    End Property

    ''' <summary>
    ''' Process-wide counter advanced with Interlocked.Increment, so concurrent constructions never
    ''' receive the same value; the first instance gets 1.
    ''' </summary>
    Private Shared s_InstanceId As Long

    ''' <summary>
    ''' Sets every local time field to the sentinel early date, sets both path indexes to -1, and
    ''' starts ActionPaths as an empty array so that the PrimaryFileName loop and ToString have an
    ''' array to iterate.
    ''' </summary>
    Public Sub New()
        TaskQueueTime = #1/1/1900#
        SourcePathIdx = -1
        ActionPaths = New ActionPath() {}
        OriginFileTaskId = Guid.Empty
        DestinationFileTaskId = Guid.Empty
        TriggerPathIdx = -1
        EventTime = #1/1/1900#
        JrnlStartTime = #1/1/1900#
        TaskStartTime = #1/1/1900#
        TaskFinishTime = #1/1/1900#
        _InstanceId = Interlocked.Increment(s_InstanceId)
    End Sub

    ''' <summary>
    ''' Unlike the parameterless constructor, this one leaves TaskQueueTime and the other time
    ''' fields at Date.MinValue. ReDim through the property sizes ActionPaths to NumPaths entries,
    ''' and the loop fills each one with a new ActionPath. A NumPaths of 0 gives an empty array.
    ''' </summary>
    Public Sub New(ByVal NumPaths As Integer)
        SourcePathIdx = -1
        TriggerPathIdx = -1
        ReDim ActionPaths(NumPaths - 1)
        OriginFileTaskId = Guid.Empty
        DestinationFileTaskId = Guid.Empty
        _InstanceId = Interlocked.Increment(s_InstanceId)
        For PIdx As Integer = 0 To UBound(ActionPaths)
            ActionPaths(PIdx) = New ActionPath
        Next
    End Sub

    ''' <summary>
    ''' Uses LogDetailLevels.None as the detail level passed to each ActionPath section.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ToString(MELRADEXEnums.LogDetailLevels.None)
    End Function

    ''' <summary>
    ''' Builds a multi-line log dump. It writes fixed lines of scalar fields, then a
    ''' blank-line-separated section for each attached payload that is present, then each non-null
    ''' ActionPath rendered at DetailLevel. Reading WhenToProcess here stamps an unset value with
    ''' the current time, so logging a request can set when it will process.
    ''' </summary>
    Public Overloads Function ToString(DetailLevel As MELRADEXEnums.LogDetailLevels) As String
        Const crlf As String = ControlChars.CrLf

        Dim work As New StringBuilder(4096)

        With work
            .Append("FileTaskRequest ")
            .Append("FileAction=")
            .Append(FileAction.ToString)
            .Append(", ForwardedFileAction=")
            .Append(ForwardedFileAction.ToString)
            .AppendFormat(", ViaServiceBus={0}", ViaServiceBus)
            .Append(crlf)
            .AppendFormat("IdxRel={0:n0}", IdxRel)
            .Append(", Subfolder=")
            .Append(Subfolder)
            .Append(", PrimaryFileName=")
            .Append(PrimaryFileName)
            .Append(crlf)
            .Append("IsFolder=")
            .Append(IsFolder.ToString)
            .Append(", NodeItemId=")
            .Append(NodeItemId)
            .Append(", AgentCompressLevel=")
            .Append(AgentCompressLevel.ToString)
            .Append(", HasFtpActionPath=")
            .Append(HasFtpActionPath.ToString)
            .AppendFormat(", JrnlItemNumber={0}", JrnlItemNumber)
            .Append(crlf)
            .Append("ChangeEvent=")
            .Append(ChangeEvent.ToString)
            .Append(", MonReason=")
            .Append(MonReason.ToString)
            .Append(", TriggerPathIdx=")
            .Append(TriggerPathIdx)
            .Append(", QID=")
            .Append(QID.ToString)
            .Append(", InQueueTable=")
            .Append(InQueueTable.ToString)
            .Append(crlf)
            .AppendFormat("FileRetriesAllowed={0:n0}", FileRetriesAllowed)
            .AppendFormat(", FileRetriesAttempted={0:n0}", FileRetriesAttempted)
            .AppendFormat(", FileRetryDelay={0:n0}", FileRetryDelay)
            .AppendFormat(", OpenRetriesAllowed={0:n0}", OpenRetriesAllowed)
            .AppendFormat(", OpenRetriesAttempted={0:n0}", OpenRetriesAttempted)
            .AppendFormat(", OpenRetryDelay={0:n0}", OpenRetryDelay)
            .Append(crlf)
            .AppendFormat("RequestOrder={0:n0}", RequestOrder)
            .AppendFormat(", RetryReason={0}", RetryReason)
            .Append(", WhenToProcess=")
            .Append(WhenToProcess.ToString)
            .Append(", EventTime=")
            .Append(EventTime.ToString)
            .Append(", WhenCreated=")
            .Append(WhenCreated.ToString)
            .AppendFormat(", InstanceId={0:n0}", InstanceId)
            .Append(crlf)
            .Append("JrnlStartTime=")
            .Append(JrnlStartTime.ToString)
            .Append(", TaskQueueTime=")
            .Append(TaskQueueTime.ToString)
            .Append(", TaskStartTime=")
            .Append(TaskStartTime.ToString)
            .Append(", TaskFinishTime=")
            .Append(TaskFinishTime.ToString)
            .Append(crlf)
            .Append("RuleNum=")
            .Append(RuleNum.ToString)
            .Append(", SourcePathIdx=")
            .Append(SourcePathIdx.ToString)
            .Append(", FileActnFlags=")
            .Append(FileActnFlags.ToString)
            .Append(", Flags=")
            .Append(Flags.ToString)
            .Append(crlf)
            .Append("MaxNetLoad=")
            .Append(MaxNetLoad.ToString)
            .AppendFormat(", MaxDataBlocksize={0:n0}", MaxDataBlocksize)
            .AppendFormat(", PeakBandwidth={0:n0}", PeakBandwidth)
            .Append(", ThreadPriority=")
            .Append(ThreadPriority.ToString)
            .Append(crlf)
            .AppendFormat("BlocksTransmitted={0:n0}", BlocksTransmitted)
            .AppendFormat(", BytesTransmitted={0:n0}", BytesTransmitted)
            .AppendFormat(", BytesCopied={0:n0}", BytesCopied)
            .AppendFormat(", TransmissionTime={0:n2}", TransmissionTime)
            .Append(crlf)
            .Append("ComServerName=")
            .Append(ComServerName)
            .Append(", ComServiceAccessName=")
            .Append(ComServiceAccessName)
            ' Len returns 0 for Nothing, so a missing key prints nothing. A present key is
            ' reported only as (Present), along with its provider.
            If Len(SymKey) > 0 Then .AppendFormat(", SymKey=(Present), SymKeyType={0}", SymKeyType)
            .Append(crlf)
            .Append("OriginComServerName=")
            .Append(OriginComServerName)
            .Append(", OriginServiceAccessName=")
            .Append(OriginServiceAccessName)
            .AppendFormat(", HubServerName={0}", HubServerName)
            .AppendFormat(", UseUdpIfAvailable={0}", UseUdpTransport)
            .Append(crlf)
            .AppendFormat("SourceId={0}", SourceId)
            .Append(", AgentReg1=")
            ' The registration values print only as (present), and only when longer than two
            ' characters; shorter or missing values leave the label empty.
            If Len(AgentReg1) > 2 Then .Append("(present)")
            .Append(", AgentReg2=")
            If Len(AgentReg2) > 2 Then .Append("(present)")
            .Append(crlf)
            .AppendFormat("RequestId={0}", RequestId.ToString)
            .AppendFormat(", OriginFileTaskId={0}", OriginFileTaskId.ToString)
            .Append(crlf)
            .AppendFormat("DestinationFileTaskId={0}", DestinationFileTaskId.ToString)
            .AppendFormat(", ParentRequestId={0}", ParentRequestId.ToString)
            .Append(crlf)
            ' QueuedActionId is formatted through DisplayKeyWithHubId rather than printed as a raw
            ' number.
            .AppendFormat("JobDisplayId={0}, JobId={1}, QueuedActionId={2}", _
                                JobDisplayId, JobId.ToString, MELRADEXEnums.DisplayKeyWithHubId(QueuedActionId))
            If FileActionsRow Is Nothing Then
                .Append(", FileActionsRow=(Nothing)")
            Else
                .Append(", FileActionsRow=(Present)")
            End If
            ' The live exception takes precedence over the serialized exception data, so only one
            ' of the two is printed.
            If ex IsNot Nothing Then
                .Append(crlf)
                .Append(crlf)
                .Append("ex=")
                .Append(ex.ToString)
            ElseIf exData IsNot Nothing Then
                .Append(crlf)
                .Append(crlf)
                .Append("exdata=")
                .Append(exData.ToString)
            End If
            If FileUtility IsNot Nothing Then
                .Append(crlf)
                .Append(crlf)
                .Append(FileUtility.ToString)
            End If
            If FindData IsNot Nothing Then
                .Append(crlf)
                .Append(crlf)
                .Append(FindData.ToString)
            End If
            If PathRequest IsNot Nothing Then
                .Append(crlf)
                .Append(crlf)
                .Append(PathRequest.ToString)
            End If
            If ServerInfo IsNot Nothing Then
                .Append(crlf)
                .Append(crlf)
                .Append(ServerInfo.ToString)
            End If
            If VolumeInfo IsNot Nothing Then
                .Append(crlf)
                .Append(crlf)
                .Append(VolumeInfo.ToString)
            End If
            If Buffer IsNot Nothing Then
                .Append(crlf)
                .Append(crlf)
                .Append(Buffer.ToString)
            End If
            If FileBuffers IsNot Nothing Then
                For Each fb As FileBuffer In FileBuffers
                    .Append(crlf)
                    .Append(crlf)
                    .Append(fb.ToString)
                Next
            End If

            If DeltaRequest IsNot Nothing Then
                .Append(crlf)
                .Append(crlf)
                .Append(DeltaRequest.ToString)
            End If

            ' Nothing entries are filtered out, and each remaining entry is written with index 0
            ' and the caller's detail level.
            If ActionPaths IsNot Nothing AndAlso ActionPaths.Length > 0 Then
                .Append(crlf)
                .Append(crlf)
                .AppendFormat("ActionPaths.Length={0:n0}", ActionPaths.Length)
                For Each ap As ZendaTec.ActionPath In From ap1 As ActionPath In ActionPaths Where ap1 IsNot Nothing
                    If ap Is Nothing Then Continue For
                    .Append(crlf)
                    .Append(ap.ToString(0, DetailLevel))
                    .Append(crlf)
                Next
            End If
            .Append(crlf)
            Return .ToString
        End With
    End Function

    ''' <summary>
    ''' Starts from MemberwiseClone, so every field is first copied as is, including InstanceId,
    ''' WhenCreated and the payload objects. The steps below then give the copy a new RequestId, no
    ''' FileActionsRow, no forwarded action, its own ActionPath objects and reset results. ForRetry,
    ''' KeepActionResults and KeepStats decide how much of the outcome carries over. Payload objects
    ''' stay shared until CloneReferences copies them.
    ''' </summary>
    Public Function Clone(Optional ForRetry As Boolean = False, Optional KeepActionResults As Boolean = False, Optional KeepStats As Boolean = False) As FileTaskRequest
        Dim ReturnItem As FileTaskRequest = CType(Me.MemberwiseClone, FileTaskRequest)

        With ReturnItem
            .ServiceItem = ServiceItem
            .FileActionsRow = Nothing
            .RequestId = Guid.NewGuid
            .ForwardedFileAction = ActionRequests.None
            .ParentRequestId = ParentRequestId
            ' Example: cloning request A, whose parent is empty, gives a copy whose parent is A's
            ' id. Cloning that copy again keeps A's id, so all descendants name the root request.
            If .ParentRequestId = Guid.Empty Then .ParentRequestId = RequestId
            If ActionPaths IsNot Nothing Then
                ' ReDim through the property replaces the array reference that MemberwiseClone
                ' shared with the source. Each non-null entry is then cloned, and Nothing entries
                ' stay Nothing.
                ReDim .ActionPaths(UBound(ActionPaths))
                For pIdx As Integer = 0 To UBound(.ActionPaths)
                    If ActionPaths(pIdx) IsNot Nothing Then .ActionPaths(pIdx) = ActionPaths(pIdx).Clone
                Next
            End If

            ' KeepActionResults decides whether the request-level exception state carries over to
            ' the copy.
            If KeepActionResults Then
                .ex = ex
                .exData = exData
            Else
                .ex = Nothing
                .exData = Nothing
            End If

            ' Without KeepStats the transfer counters restart at zero, and the loop below also
            ' clears each path's BytesDeleted and CopyStats.
            If Not KeepStats Then
                .BlocksTransmitted = 0
                .BytesCopied = 0
                .BytesTransmitted = 0
                .TransmissionTime = 0
            End If

            If ActionPaths IsNot Nothing Then
                For pIdx As Integer = 0 To UBound(ReturnItem.ActionPaths)
                    If ReturnItem.ActionPaths(pIdx) IsNot Nothing Then
                        With ReturnItem.ActionPaths(pIdx)
                            ' ForRetry takes precedence over KeepActionResults. Paths whose source
                            ' result was NeedsRetry or NeedsOpenRetry go back to Busy with no
                            ' exception, and so does the source path. Every other path is left as
                            ' ActionPath.Clone produced it. Example: a source path and a
                            ' destination at NeedsRetry both become Busy, while a third path at
                            ' NoAction stays as cloned.
                            If ForRetry Then
                                If ActionPaths(pIdx).ActionResult = ActionPath.ActionResults.NeedsRetry OrElse ActionPaths(pIdx).ActionResult = ActionPath.ActionResults.NeedsOpenRetry _
                                        OrElse ActionPaths(pIdx).IsSourcePath Then
                                    .ActionResult = ActionPath.ActionResults.Busy
                                    .ResultEx = Nothing
                                End If
                            ElseIf KeepActionResults Then
                                .ActionResult = ActionPaths(pIdx).ActionResult
                                .ResultEx = Nothing
                            Else
                                .ActionResult = ActionPath.ActionResults.NoAction
                                .ResultEx = Nothing
                            End If
                            If Not KeepStats Then
                                .BytesDeleted = 0
                                .CopyStats = Nothing
                            End If
                            ' NewFileName is kept only together with the action results.
                            If Not KeepActionResults Then .NewFileName = ""
                            ' Or keeps any True value copied from the source, so the flag can turn
                            ' on here but never off. A path turns it on only if it is FTP and Busy
                            ' after the step above.
                            ReturnItem.HasFtpActionPath = ReturnItem.HasFtpActionPath Or (.IsFTP And .ActionResult = ActionPath.ActionResults.Busy)
                        End With
                    End If
                Next
            End If


        End With

        Return ReturnItem
    End Function

    ''' <summary>
    ''' Gives Destination its own copies of the payload objects that Clone leaves shared, recursing
    ''' into each FileBuffer's own references. It also copies this request's RequestId onto
    ''' Destination, which overrides the new id Clone assigned when Destination is a Clone result.
    ''' Payloads that are Nothing here leave Destination's values unchanged, and ActionPaths are not
    ''' handled.
    ''' </summary>
    Public Sub CloneReferences(ByVal Destination As FileTaskRequest)
        With Destination
            .RequestId = Me.RequestId
            If Me.Buffer IsNot Nothing Then
                .Buffer = Me.Buffer.Clone
                Me.Buffer.CloneReferences(.Buffer)
            End If
            If Me.DeltaRequest IsNot Nothing Then .DeltaRequest = Me.DeltaRequest.Clone
            If Me.FileBuffers IsNot Nothing Then
                ' The list is presized to the source count and filled with clones, so the two
                ' requests never share a list or a buffer object.
                .FileBuffers = New List(Of FileBuffer)(Me.FileBuffers.Count)
                For Each fb As FileBuffer In Me.FileBuffers
                    Dim nfb As FileBuffer = fb.Clone
                    fb.CloneReferences(nfb)
                    .FileBuffers.Add(nfb)
                Next
            End If
            If Me.FileUtility IsNot Nothing Then .FileUtility = Me.FileUtility.Clone
            If Me.FindData IsNot Nothing Then .FindData = Me.FindData.Clone
            If Me.PathRequest IsNot Nothing Then .PathRequest = Me.PathRequest.Clone
            If Me.ServerInfo IsNot Nothing Then .ServerInfo = Me.ServerInfo.Clone
            If Me.VolumeInfo IsNot Nothing Then .VolumeInfo = Me.VolumeInfo.Clone
            If Me.exData IsNot Nothing Then .exData = Me.exData.Clone
        End With
    End Sub

    ''' <summary>
    ''' Copies from SourceFileTask the members that serialization drops, such as retry limits,
    ''' journal and rule details, path indexes and timings. A request rebuilt from its serialized
    ''' form can regain them this way. WhenCreated is copied as well, even though it is serialized.
    ''' FileActionsRow is taken only when this request has none, and SourceId, JobState, ServiceItem
    ''' and ex are not copied.
    ''' </summary>
    Public Sub MergeUnSerializedMembers(ByVal SourceFileTask As FileTaskRequest)
        With SourceFileTask
            EventTime = .EventTime
            JrnlItemNumber = .JrnlItemNumber
            FileRetriesAllowed = .FileRetriesAllowed
            FileRetryDelay = .FileRetryDelay
            OpenRetriesAllowed = .OpenRetriesAllowed
            JrnlStartTime = .JrnlStartTime
            TaskStartTime = .TaskStartTime
            TaskFinishTime = .TaskFinishTime
            IdxRel = .IdxRel
            NodeItemId = .NodeItemId
            RuleNum = .RuleNum
            ChangeEvent = .ChangeEvent
            MonReason = .MonReason
            TriggerPathIdx = .TriggerPathIdx
            QID = .QID
            InQueueTable = .InQueueTable
            m_WhenCreated = .WhenCreated
            If FileActionsRow Is Nothing Then FileActionsRow = .FileActionsRow
        End With
    End Sub

    ''' <summary>
    ''' Sorts ascending by WhenToProcess, with ties broken by RequestOrder. Its getters stamp unset
    ''' times with the current time, so comparing can assign a processing time. Example: two
    ''' requests due at the same instant with RequestOrder 5 and 7 compare as -1, so 5 sorts first.
    ''' other must not be Nothing.
    ''' </summary>
    Public Function CompareTo(other As FileTaskRequest) As Integer Implements IComparable(Of FileTaskRequest).CompareTo
        'Compare the processing dates first including the order in which the request was queued and added to the queue so we pull in order
        'if the process dates are the same
        Dim Result As Integer
        If WhenToProcess > #1/1/1900# AndAlso other.WhenToProcess > #1/1/1900# Then
            Result = WhenToProcess.CompareTo(other.WhenToProcess)
        Else
            Result = 0
        End If
        If Result = 0 Then Result = RequestOrder.CompareTo(other.RequestOrder)

        Return Result
    End Function

    ''' <summary>
    ''' Default indexed property, so request(i) returns a path string for ActionPaths(i). PathIndex
    ''' must be inside the array bounds or the array access throws, while a Nothing entry yields
    ''' placeholder text. The parts are joined with no separator added, so RootPath and Subfolder
    ''' must carry their own trailing separator.
    ''' </summary>
    Default Public Overloads ReadOnly Property FullPath(ByVal PathIndex As Integer, Optional ByVal ForPath As Boolean = False) As String
        Get
            Dim Result As String = $"[Unknown Root Idx {PathIndex}]"
            Dim BadPathIdx As Boolean = True
            If ActionPaths(PathIndex) IsNot Nothing Then
                Result = ActionPaths(PathIndex).RootPath
                BadPathIdx = False
            End If
            ' ForPath, or a root that is Nothing or empty, switches to the entry's own FileName;
            ' otherwise PrimaryFileName is appended. Example: root D:\Data\, Subfolder Logs\ and
            ' PrimaryFileName a.txt give D:\Data\Logs\a.txt. A Nothing entry at index 2 with
            ' ForPath False gives [Unknown Root Idx 2]Logs\a.txt.
            If ForPath OrElse String.IsNullOrEmpty(Result) Then
                If Not BadPathIdx Then
                    Result &= Subfolder & ActionPaths(PathIndex).FileName
                Else
                    Result &= Subfolder & "[PathIndex Invalid]"
                End If
            Else
                Result &= Subfolder & PrimaryFileName
            End If
            Return Result
        End Get
    End Property



End Class
