''' <summary>
''' Container for nested enums, referenced as MELRADEXEnums.Name; it has no instance state, and its
''' only method is shared.
''' </summary>
Public Class MELRADEXEnums
    ''' <summary>
    ''' The hub number sits in the top 16 bits and the record number in the low 48 bits. Example:
    ''' key 844424931366535 is 3 &lt;&lt; 48 plus 1234567 and shows as "[3]1,234,567" under a
    ''' culture that groups with commas. The shift keeps the sign, so a negative key shows a
    ''' negative hub number, while the mask always gives 0 to 281474976710655.
    ''' </summary>
    Public Shared Function DisplayKeyWithHubId(Key As Int64) As String
        Return String.Format("[{0:n0}]{1:n0}", Key >> 48, Key And &HFFFFFFFFFFFF&)
    End Function
    ''' <summary>
    ''' Not a Flags enum: each value is one scan reason code in the byte at bits 16-23, matching the
    ''' ScanReason values of MFTEnums.QueuedScan_Flags, so keep both in step. Mask with
    ''' MonFlags2_ScanReason and compare for equality; single-bit tests overlap (&amp;HB0000
    ''' contains the &amp;H80000 bit).
    ''' </summary>
    Enum SPIDMChange_MonFlags2
        MonFlags2_None = 0
        MonFlags2_ScanRequested = &H80000
        MonFlags2_ScanJrnlSmall = &HB0000
        MonFlags2_ScanLargeJrnl = &HD00000   'For below - we send a Full Vol sigal so they go on the queue again - but the delta is below threshold
        MonFlags2_ScanBadUSN = &HE00000      'The prev USN is no longer in the journal file - need a full volume scan
        MonFlags2_ScanNewJrnl = &HF00000
        MonFlags2_ScanOptimize = &H40000
        MonFlags2_ScanReason = &HFF0000
    End Enum
    Enum SyncObjectTypes
        SyncSchedule = 0
        SyncRelation = 1
        SyncRealTime = 2
    End Enum
    <Flags()>
    Enum SyncPropFlags
        None = 0
        RunNow = 1
        Scheduled = 2
        Deleted = 4
        Cancel = 8
        Busy = &H10
        Held = &H20
        NewObj = &H40
        Preview = &H100
        ReSeq = &H200
        Restore = &H400
        RefreshTree = &H800
        SignalFromExternal = &H1000
        HasArchivePaths = &H2000
        BetweenIntervals = &H4000
        SecurityChange = &H8000 '32768
        PriorityChange = &H10000
        FTPChange = &H20000
        ArchiveChange = &H40000
        AlertsChange = &H80000
        ServersChange = &H100000 '1048576
    End Enum


    ''' <summary>
    ''' Not a Flags enum. Modified is 3, RenameNew is 5 and FMOpen is 6, so a bit test for Added
    ''' also matches Modified and RenameNew; compare whole values.
    ''' </summary>
    Enum MonitorChangeEvents
        NoFlagsSet = 0
        MonitorChange_Added = &H1  ' the monitored entity was added
        MonitorChange_Removed = &H2  ' the monitored entity was removed
        MonitorChange_Modified = (MonitorChange_Added Or MonitorChange_Removed)
        MonitorChange_RenameOld = &H4  ' named the old-named entity from a vol tree change request
        MonitorChange_RenameNew = &H5  ' named the new-named entity from a vol tree change request
        MonitorChange_FMOpen = &H6 'used internally for FM to record an open time at start of scan
    End Enum

    Enum PropertyPageTypes
        Root = 0
        Jobs = 1
        Job = 2
        Restores = 3
        Restore = 4
        Schedules = 5
        Schedule = 6
        Monitors = 7
        Monitor = 8
        Rule = 9
        Schedulers = 10
        AlertUsers = 11
        ArchiveRules = 12
        ''' <summary>
        ''' Shares 12 with ArchiveRules, so the number alone cannot tell these two pages apart, and
        ''' converting 12 to a name may give either one.
        ''' </summary>
        Options = 12
        Servers = 13
        Workstations = 14
        Listen = 15
        Connection = 16
    End Enum

    ''' <summary>
    ''' Same numbers as MFTEnums.ArchInternalTypes, but a separate 16-bit type; moving a value
    ''' between the two needs an explicit conversion.
    ''' </summary>
    Enum ArchInternalTypes As Short '* Internal Archive instance types
        Arch_None = 0 '* Not valid 
        Arch_Permanent = 1 '* The rule OR .aux file entry has been archived in the permanent archive 
        Arch_File = 2 '* The file HAS been archived 
        Arch_Delta = 3 '* A delta for this file has been archived 
        Arch_Delete = 4 '* The deletion of this file has been archived 
        Arch_DirAdd = 5 '* add of folder tracks are ALWAYS archived immediately 
        Arch_DirDel = 6 '* Directory was Deleted 
        Arch_Attr = 7 '* The REPARSE_DATA_BUFFER data is being archived 
    End Enum
    <Flags()>
    Enum LogDetailLevels
        None = 0
        TraceSkippedEvents = 1 '* All jobs 
        TraceMemory = 2 '* All system messaging as registered 
        TraceDriver_WPP = 4 '* All driver messages would go here 
        TraceAllJobsFileIO = 8 '* All jobs 
        TraceIO = 16 '* Only specfic jobs traced based on schedule trace options in control configs 
        TraceJob = 32 '* Only specific script mode jobs 
        TraceJrnl = 64 '* Traces inbound and rare outbound messages 
        TraceSecurityDescriptors = 128 '* Collects security blocking info for serious bug hunting 
        TraceTransmissionBuffers = 256 '* Specific message & block traced in JHub 
        TraceTransmissionSizes = 512 '* Used within JHub/JServer to trace buffer pool early in transmission 
        TraceTransmissionHeader = 1024 '* Traces all job messages for sync exchange - mode when job or all job 
        TraceAllJobsJrnl = 2048
        TraceHubJournal = 4096 '* send jhub change journaling info to log 
        TraceHubScan = 8192 '* send jhub scanning info to log 
        TraceHubState = 16384 '* send jhub saving state info to log 
        TraceHubActions = 32768 '* send jhub update actions info to log 
        TraceEntityIODetails = 65536
        TraceRebexDetails = 131072
        TraceHubStatus = 262144
        Throttle = 524288
        MessageDetail = 1048576
    End Enum
    <Flags()>
    Enum PermissionGrantedFlags
        None = 0
        AllowFullControl = 1
        AllowModify = 2
        AllowExecute = 4
        AllowRead = 8
        AllowViewStatus = &H10
        AllowStopJob = &H20
        DenyFullControl = &H40
        DenyModify = &H80
        DenyExecute = &H100
        DenyRead = &H200
        DenyViewStatus = &H400
        DenyStopJob = &H800
        AllowAlterAlerts = &H1000
        DenyAlterAlerts = &H2000
        ''' <summary>
        ''' Sums to 4159 (&amp;H103F): every Allow bit and no Deny bit. The first six Deny bits are
        ''' their Allow bit shifted left by 6 (AllowRead 8, DenyRead &amp;H200); the alert pair at
        ''' &amp;H1000/&amp;H2000 does not follow that shift.
        ''' </summary>
        FullPermissions = AllowFullControl Or AllowModify Or AllowExecute Or AllowRead Or _
                                       AllowViewStatus Or AllowStopJob Or AllowAlterAlerts
    End Enum

    Enum JobObjectStatus
        None = 0
        Busy = 1
        Ready = 2
        WaitingToRun = 3
        Held = 4
        BetweenIntervals = 5
        OnlyStateUpdates = 6
    End Enum
    <Flags()>
    Enum SIDTransform_Flags
        None = 0
        TransLocalUsers = 1
        TransLocalGroups = 2
        KeepBUILTINGroups = 8
        KeepDomainUsers = 16
        KeepDomainGroups = 32
        NeedAccounts = 64
        CompareOnly = 128
        CompareFails = 256
    End Enum
    <Flags()>
    Enum MELRADEX_FILE_COPY_Flags
        None = 0
        CanSeeDests = 1
    End Enum
    Enum CreationFlags
        ''' <summary>
        ''' Values 1-5 match the CreateFile creation dispositions; 0 is not a disposition CreateFile
        ''' accepts.
        ''' </summary>
        None = 0
        CREATE_NEW = 1
        CREATE_ALWAYS = 2
        OPEN_EXISTING = 3
        OPEN_ALWAYS = 4
        TRUNCATE_EXISTING = 5
    End Enum

    <Flags()>
    Enum AccessFlags
        None = 0
        ''' <summary>
        ''' &amp;H80000000 is a negative Integer here (-2147483648). Convert it unchecked to UInt32
        ''' where an unsigned mask is needed, and test it with And rather than a size comparison.
        ''' The same holds for FILE_FLAG_WRITE_THROUGH and USN_REASON_CLOSE.
        ''' </summary>
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        FILE_WRITE_ATTRIBUTES = &H100
        READ_CONTROL = &H20000
        WRITE_DAC = &H40000
        WRITE_OWNER = &H80000
        ACCESS_SYSTEM_SECURITY = &H1000000 'allow updating Files/Folders with system ACLs
    End Enum

    <Flags()>
    Enum FileFlags
        None = 0
        FILE_FLAG_WRITE_THROUGH = &H80000000
        FILE_FLAG_OVERLAPPED = &H40000000
        FILE_FLAG_NO_BUFFERING = &H20000000
        FILE_FLAG_RANDOM_ACCESS = &H10000000
        FILE_FLAG_SEQUENTIAL_SCAN = &H8000000
        FILE_FLAG_DELETE_ON_CLOSE = &H4000000
        ''' <summary>
        ''' CreateFile needs this flag to open a handle to a directory.
        ''' </summary>
        FILE_FLAG_BACKUP_SEMANTICS = &H2000000
        FILE_FLAG_POSIX_SEMANTICS = &H1000000
        FILE_FLAG_OPEN_REPARSE_POINT = &H200000
        FILE_FLAG_OPEN_NO_RECALL = &H100000
    End Enum

    <Flags()>
    Enum ShareFlags
        None = 0
        FILE_SHARE_READ = 1
        FILE_SHARE_WRITE = 2
        FILE_SHARE_DELETE = 4
        ''' <summary>
        ''' Equals READ Or WRITE, so a Flags ToString of 3 prints this single name rather than the
        ''' two parts.
        ''' </summary>
        FILE_SHARE_READWRITE = 3   'Added for convenience
    End Enum

    ''' <summary>
    ''' These bits belong to this enum only. Windows identifies privileges by name strings that are
    ''' looked up as LUIDs, so these numbers cannot go to the token APIs directly.
    ''' </summary>
    <Flags()>
    Enum TokenPrivileges
        SE_NONE = 0
        SE_ASSIGNPRIMARYTOKEN_NAME = 1
        SE_AUDIT_NAME = 2
        SE_BACKUP_NAME = 4
        SE_CHANGE_NOTIFY_NAME = 8
        SE_CREATE_PAGEFILE_NAME = &H10
        SE_CREATE_PERMANENT_NAME = &H20
        SE_CREATE_TOKEN_NAME = &H40
        SE_DEBUG_NAME = &H80
        SE_INC_BASE_PRIORITY_NAME = &H100
        SE_INCREASE_QUOTA_NAME = &H200
        SE_LOAD_DRIVER_NAME = &H400
        SE_LOCK_MEMORY_NAME = &H800
        SE_MACHINE_ACCOUNT_NAME = &H1000
        SE_PROF_SINGLE_PROCESS_NAME = &H2000
        SE_REMOTE_SHUTDOWN_NAME = &H4000
        SE_RESTORE_NAME = &H8000
        SE_SECURITY_NAME = &H10000
        SE_SHUTDOWN_NAME = &H20000
        SE_SYSTEM_ENVIRONMENT_NAME = &H40000
        SE_SYSTEM_PROFILE_NAME = &H80000
        SE_SYSTEMTIME_NAME = &H100000
        SE_TAKE_OWNERSHIP_NAME = &H200000
        SE_TCB_NAME = &H400000
        SE_UNSOLICITED_INPUT_NAME = &H800000
    End Enum
    ' The following represent windows constants for kernel API use
    Enum DriveTypes
        DRIVE_UNKNOWN = 0
        DRIVE_NO_ROOT_DIR = 1
        DRIVE_REMOVABLE = 2
        DRIVE_FIXED = 3
        DRIVE_REMOTE = 4
        DRIVE_CDROM = 5
        DRIVE_RAMDISK = 6
    End Enum

    <Flags()>
    Enum USN_ReasonCodes
        None = 0
        USN_REASON_DATA_OVERWRITE = &H1
        USN_REASON_DATA_EXTEND = &H2
        USN_REASON_DATA_TRUNCATION = &H4
        USN_REASON_NAMED_DATA_OVERWRITE = &H10
        USN_REASON_NAMED_DATA_EXTEND = &H20
        USN_REASON_NAMED_DATA_TRUNCATION = &H40
        USN_REASON_FILE_CREATE = &H100
        USN_REASON_FILE_DELETE = &H200
        USN_REASON_EA_CHANGE = &H400
        USN_REASON_SECURITY_CHANGE = &H800
        USN_REASON_RENAME_OLD_NAME = &H1000
        USN_REASON_RENAME_NEW_NAME = &H2000
        USN_REASON_INDEXABLE_CHANGE = &H4000
        USN_REASON_BASIC_INFO_CHANGE = &H8000
        USN_REASON_HARD_LINK_CHANGE = &H10000
        USN_REASON_COMPRESSION_CHANGE = &H20000
        USN_REASON_ENCRYPTION_CHANGE = &H40000
        USN_REASON_OBJECT_ID_CHANGE = &H80000
        USN_REASON_REPARSE_POINT_CHANGE = &H100000
        USN_REASON_STREAM_CHANGE = &H200000
        ''' <summary>
        ''' Held as -2147483648 in this Integer enum; a journal record's UInt32 reason needs an
        ''' unchecked conversion before it is compared.
        ''' </summary>
        USN_REASON_CLOSE = &H80000000
    End Enum
End Class
