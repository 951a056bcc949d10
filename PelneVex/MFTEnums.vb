''' <summary>
''' Container for nested enums, referenced as MFTEnums.Name; it declares no members of its own.
''' </summary>
Public Class MFTEnums
    ''' <summary>
    ''' Stored as a 16-bit Short. No member is 3: numbering restarts at AzureTable = 4, giving
    ''' AzureFile 5, Amazon 6, Google 7 and FileCatalyst 8. Inserting an unnumbered member after
    ''' AzureTable changes the number of every member declared after it.
    ''' </summary>
    Enum StorageTypes As Short
        WindowsFileSystem = 0
        FTP
        AzureBlob
        AzureTable = 4
        AzureFile
        Amazon
        Google
        FileCatalyst
    End Enum

    ''' <summary>
    ''' Numbering starts at 1 and follows declaration order up to UDP = 15, so the order is part of
    ''' each value. A field left at its default of 0 matches no member.
    ''' </summary>
    Enum BindingTypes '_WCFServiceBusBinding enum (IDL: 0088)
        NetNamedPipe = 1
        NetTcp
        BasicHttp
        BasicHttps
        WSHttp
        WSHttps
        WSDualHttp
        MSMQ
        NetPeerTcp
        NetTcpContext
        WSFederationHttp
        WS2007Http
        WS2007FederationHttp
        NetTcpMTOM
        UDP
        GUI_SERVICE = 16                        ' The connection a client program uses to reach a service's status endpoint (net.tcp)
        GUI_SERVICE_AUTO = 17                   ' The same, made automatically (not edited by the user)
    End Enum

    ''' <summary>
    ''' None is 255, not 0; a field left at its default of 0 means UseDefault.
    ''' </summary>
    Enum EncryptionTypes '_EncryptionPolicyType enum (IDL: 00AD)
        UseDefault = 0                          ' The default encryption algorithm configured for the mediation layer of Service Bus will be used.
        Basic256 = 1                            ' 256-bit AES encryption, RSA key exchange, SHA1 signature algorithm, exclusive XML canonicalization.
        Basic256Rsa15 = 2                       ' 256-bit AES encryption, RSA V1.5 key exchange, SHA1 signature algorithm, exclusive XML canonicalization.
        Basic256Sha256 = 3                      ' 256-bit AES encryption, SHA256 digest algorithm, exclusive XML canonicalization.
        Basic256Sha256Rsa15 = 4                 ' 256-bit AES encryption, RSA V1.5 key exchange, SHA256 signature algorithm, exclusive XML canonicalization.
        Passphrase = 5                          ' Message encryption with a shared passphrase.
        TripleDes = 10                          ' 3DES encryption, RSA key exchange, SHA1 signature algorithm, exclusive XML canonicalization.
        TripleDesRsa15 = 11                     ' 3DES encryption, RSA V1.5 key exchange, SHA1 signature algorithm, exclusive XML canonicalization.
        TripleDesSha256 = 12                    ' 3DES encryption, SHA256 digest algorithm, exclusive XML canonicalization.
        TripleDesSha256Rsa15 = 13               ' 3DES encryption, RSA V1.5 key exchange, SHA256 signature algorithm, exclusive XML canonicalization.
        Transport = 100                         '0x0064 / 100 / 'Transport' Uses HTTPs or TCP encrypted transport.  It does not add encryption on the message level.
        TransportWithCredential = 101           '0x0065 / 101 / 'TransportWithCredential' Uses HTTPs or TCP encrypted transport with client and server certs for extra security.  It does not add encryption on the message level.
        None = 255                              '0x00FF / 255 / 'None' Turns off all encryption on the message and transport layer.
    End Enum

    '********************************************************
    <Flags()> Enum Server_Flags ' Offset	Name								Description
        HubCanInitiateConnection = &H1      ' 1					Server WCF client can initiate connection with sMFTHubService 
        Workstation = &H2                   ' 2					Server is a workstation 
        DFS_Root = &H20                     ' 32					Used internally
        FTP = &H40                          ' 64					FTP Server
        InheritSecurity = &H100             ' 256				Not used - to deprecated/remove
        LockingDriverInstalled = &H200      ' 512				Obsolete
        EndpointClient = &H400              ' 1024				Obsolete
        EndpointClientEnabled = &H800       ' 2048				Obsolete
        UseSQLWindowsAuth = &H1000          '4096               SQL instance should use windows / trusted connection
        UseSQLAuth = &H2000                 ' 8192				SQL instance should user SQL credentials
        CompressTransmissions = &H4000      ' 16384
        ForceUDPProtocol = &H8000           ' 32768
        ''' <summary>
        ''' Same name as RootPath_Flags.BlockFileActions (&amp;H8000) and
        ''' RuleSet_Flags.BlockFileActions (64) but a different bit, so a value from one of these
        ''' enums cannot be tested against another.
        ''' </summary>
        BlockFileActions = &H10000          '65536
        RequiresActivation = &H800000       ' &H800000/8388608     True if must be activated by license file to talk to allow SMB Connections
    End Enum

    <Flags()> Enum ServerFolder_Flags
        InheritSecurity = &H1  '1
        IsStatic = &H2         '2
    End Enum

    <Flags()> Enum Volume_Flags 'Name							            Description 
        None = 0
        NTFS = &H1                              ' &H00000001 / 1			True if volume is NTFS formatted 
        ReFS = &H2                              ' &H00000002 / 2		    If volume uses ReFS format (new file system in 2012)
        UnexpectedVolumeChange = &H8            ' &H00000008 / 8				True if Volume ID mismatch to current volume record (not reset)
        SupportsStreams = &H10                  ' &H00000010 / 16			True if volume supports Alt data streams 
        SupportsEncryption = &H20               ' &H00000020 / 32			True if volume supports EFS encryption attributes 
        UsesLocalTimeZones = &H40               ' &H00000040 / 64		    True if file time stamps are in time zone instead of UTC) (Win 98?)
        SupportsPersistantACLs = &H80           ' &H00000080 / 128			True if volume supports persistent ACLs
    End Enum

    ''' <summary>
    ''' Same numbers as MELRADEXEnums.ArchInternalTypes, but a separate Short type; passing a value
    ''' between them needs an explicit conversion.
    ''' </summary>
    Enum ArchInternalTypes As Short '* Internal Archive instance types
        Arch_None = 0
        Arch_Permanent = 1
        Arch_File = 2
        Arch_Delta = 3
        Arch_Delete = 4
        Arch_DirAdd = 5
        Arch_DirDel = 6
        Arch_Attr = 7
    End Enum

    <Flags()> Enum Rule_Flags '								Name				Description (not used in SureSync) 
        CopyLatest = &H1                        ' &H00000001 / 1      True if only most recently changed files should be copied 
        AttrOnCopies = &H4                      ' &H00000004 / 4      True if a Copy action created _SURESYNC.AUX file with file attr data 
        Permissions = &H8                       ' &H00000008 / 8      True if copies should occur even if Permissions are different
        Auditing = &H10                         ' &H00000010 / 16     True if copies should occur even if the Auditing info is different 
        CopyOwner = &H20                        ' &H00000020 / 32     True if the ownership of the object should be copied 
        ClearSourceArchive = &H40               ' &H00000040 / 64     True if the ARCHIVE file attr bit should be turned off on source 
        CopyOpen = &H80                         ' &H00000080 / 128    True if we should attempt to open/copy files that are in use 
        ForceDestClosed = &H100                 ' &H00000100 / 256    True if we should close a dest file if not sharing (e.g. open for execute) 
        FileMustExist = &H200                   ' &H00000200 / 512    True if file is monitored and source file must exist 
        FolderMustExist = &H400                 ' &H00000400 / 1024   True if folder is monitored and source folder must exist 
        KeepOrigSecurity = &H800                ' &H00000800 / 2048   Keep orig parent dir security for first/changed only files 
        CopyFolderSecurity = &H1000             ' &H00001000 / 4096   Sync Directory Security on file copies 
        CopyFileSecurity = &H2000               ' &H00002000 / 8192   Copy Security on file copies 
        SizeDiffDateSame = &H4000               ' &H00004000 / 16384  Update File Instances for Diff Size/Date-Same 
        SizeDiffDateSameOpts = &H8000           ' &H00008000 / 32768  LatestFile and 2 above - date pref - 0 = first, 1 = latest, 2 = archive 
        AllDestinations = &H10000               ' &H00010000 / 65536  True if latest file overwrites ALL the destination instances (file copy rule) 
        CompareBytes = &H40000                  ' &H00040000 / 262144 Do a byte by byte compare 
        CompareOneCRC = &H80000                 ' &H00080000 / 524288 Create a CRC once and save the value to compare each dest in turn 
        ArchivingSecurity = &H400000            ' &H00400000 / 4194304 FileAttrs ArchivingSecurity
        ArchiveAccessInherit = &H800000         ' &H00800000 / 8388608 FileAttrs ArchiveAccessInherit
        ArchiveAccessCopied = &H1000000         ' &H01000000 / 16777216 FileAttrs ArchiveAccessCopied
        ArchiveAccessCustom = &H2000000         ' &H02000000 / 33554432 FileAttrs ArchiveAccessCustom
        ScanAllSecurity = &H4000000             ' &H04000000 / 67108864 Read and evaluate all security for all files and folders
        OnlyUserAlters = &H8000000              ' &H08000000 / 134217728 COFV - See if the COFing is being done due to a user file change
        AdvCopyOpen = &H10000000                ' &H10000000 / 268435456 COFV - Allow advanced copy open - either backup semantics or legacy method for reads
        AdvCopyOpenForce = &H20000000           ' &H20000000 / 536870912 COFV - Force close the file after the copy via advanced copy open method (cannot share writes)
        ForceDeltasOff = &H40000000             ' &H40000000 / 1073741824 Force setting the delta file to Off regardless of the expressed system/job option
        ''' <summary>
        ''' The top two bits make the Integer negative: ForceDeltasOn alone is -2147483648, and
        ''' ForceDeltasOff Or ForceDeltasOn is -1073741824 (&amp;HC0000000). Test these with And,
        ''' never with a greater-than check.
        ''' </summary>
        ForceDeltasOn = &H80000000              ' &H80000000 / 2147483648 Force setting the delta file to On regardless of the expressed system/job option
    End Enum

    ''' <summary>
    ''' The Use...Method bits are single bits and do not share numbers with Rule_DefTypes. For
    ''' example, Mirror is 1 there, while UseMirrorMethod is &amp;H400000 here.
    ''' </summary>
    <Flags()> Enum Rule_Flags2 '							Name				Description (not used in SureSync) 
        AlwaysCompress = &H4000
        MatchSourceCompression = &H8000
        InheritCompression = &H10000
        DoNotCopyStreams = &H20000
        CopyReparseStream = &H80000             ' &H00080000 / 524288 Always copy the REPARSEPOINT attribute
        CopyIndexAttr = &H200000                ' &H00200000 / 2097152 bIndexAttr Copy the ADS INDEX_ROOT $I30 to the approp volume
        UseMirrorMethod = &H400000
        UseDifferingMethod = &H800000
        UseRecentMethod = &H1000000
        UseForcedMethod = &H2000000
        UseMultiWayMethod = &H4000000
        UseExchangingMethod = &H8000000
        DoNotMoveFolders = &H10000000               '&H10000000 / 268435456 TRUE if moved folders become the bits of new folders (preferred method)
    End Enum

    <Flags()> Enum Rule_PermissionMaskEnum 'Name		    Value                   'Description 
        RuleCopyNoSecurity = 0
        RuleCopyPermissions = &H1                   '1		I Copy Permsissionss - the other flags apply only if this is set
        RuleCopyAuditing = &H2                      '2		C Copy Auditing as well
        RuleCopyOwner = &H4                         '4		O Copy Owner as well
        ''' <summary>
        ''' Equals RuleCopyPermissions Or RuleCopyAuditing Or RuleCopyOwner (1 + 2 + 4).
        ''' </summary>
        RuleCopyAllSecurityObj = 7
    End Enum

    ''' <summary>
    ''' Every value from 0 to 13 has a name, so a loop from 0 To MaxIdx covers 14 named values.
    ''' </summary>
    Enum Rule_DefTypes As Integer
        Unknown = 0              '* Should never show 
        Mirror = 1              '* Create 
        MultiMirror = 2              '* Create and pass source name 
        Exchanging = 3              '* Version 2.0 tertiary exchanging algorithm 
        RecentMaster = 4              '* Version 2.0 add-only directional algorithm with source rule of latest 
        DifferingMaster = 5              '* Version 2.0 add-only directional algorithm with source rule of differing 
        ForcedMaster = 6              '* Version 2.0 add-only directional algorithm source rule based on set bit 
        Skip = 7              '* Skip 
        Delete = 8              '* Delete 
        Move = 9              '* Move 
        Compare = 10             '* Byte compare 
        RestoreAll = 11             '* Restore All Versions 
        RestoreDiff = 12             '* Restore Diffs from previous delta 
        RestoreLatest = 13
        ''' <summary>
        ''' Aliases RestoreLatest (13). A name lookup of 13 may return either name, and
        ''' Enum.GetNames lists both.
        ''' </summary>
        MaxIdx = RestoreLatest
    End Enum
    ''' <summary>
    ''' Shares 0 and 7-13 with Rule_DefTypes, but 1 means Copy here and Mirror there. Values 2-6
    ''' have no name here, so a loop from 0 To MaxIdx meets five unnamed values.
    ''' </summary>
    Enum Rule_Methods As Short
        Unknown = 0
        Copy = 1
        Skip = 7
        Delete = 8
        Move = 9
        Compare = 10
        RestoreAll = 11
        RestoreDiff = 12
        RestoreLatest = 13
        MaxIdx = RestoreLatest
    End Enum


    <Flags()> Enum RootPath_Flags '							                    Name				Description (not used in SureSync)   ' Offset /	Value		 
        ConvertUNC = &H1                                ' &H00000001 / 1     Root path needs conversion of UNC path 
        CreateRoot = &H2                                ' &H00000002 / 2     If the Root directory doesn't exist try to creat it 
        NoDates = &H4                                   ' &H00000004 / 4     Don't update disk file attributes when copying files 
        IgnoreCase = &H8                                ' &H00000008 / 8     Match filenames ignoring casing 
        Permissions = &H10                              ' &H00000010 / 16    Copy permission attributes 
        RasAutoClose = &H20                             ' &H00000020 / 32    RAS port should be closed automatically 
        SuprsVolCheck = &H40                            ' &H00000040 / 64    Suppress volume label checking 
        DateCreated = &H80                              ' &H00000080 / 128   Folder was just created 
        FirstUse = &H100                                ' &H00000100 / 256   First time folder has ever been synced 
        Archive = &H200                                 ' &H00000200 / 512   Folder is an archive folder 
        ArchiveClean = &H400                            ' &H00000400 / 1024  New Child Archive folders are appended 
        Delete = &H800                                  ' &H00000800 / 2048  Delete every time a scan comes through in NT5 
        FtpPathAbsolute = &H1000                        ' &H00001000 / 4096  The ftp path is treated as an absolute path.  Not a virtual path. 
        RuleSetChanged = &H2000                         ' &H00002000 / 8192  Rule set has changed for current path 
        DisableMonitoring = &H4000                      ' &H00004000 / 16384 Monitoring has been disabled for current root 
        BlockFileActions = &H8000                       ' &H00008000 / 32768 (use is obsolete - moved to Server level) Block all file actions in/out of a specific root.  Paths are fully monitored - just no actions performed 
        InheritSecurity = &H10000                       ' &H00010000 / 65536 Use parent folder perms when creating new folders 
    End Enum

    ''' <summary>
    ''' Trace bits sit at different positions from LogDetailLevels (TraceIO is &amp;H200 here and 16
    ''' there, TraceJrnl &amp;H400 here and 64 there), so values cannot be cast between the two.
    ''' </summary>
    <Flags()> Enum Schedule_Flags '							Name				Description (not used in SureSync)  Offset/Value		                                                     ' Bit offset / Value  
        WasHeld = &H1                                   ' &H00000001 / 1     True if last interval was held back 
        WasDone = &H2                                   ' &H00000002 / 2     True if this has been run for this and all past intervals 
        Retry = &H4                                     ' &H00000004 / 4     True if we should retry this job 
        InheritSecurity = &H8                           ' &H00000008 / 8     True if we should inherit the parent Folder Security 
        AlertMissed = &H10                              ' &H00000010 / 16    Used internally to track if a missed interval was alerted 
        DailyTerm = &H20                                ' &H00000020 / 32    True if daily terminating schedule for a range of days - e.g. daily for 30 days at 10 am start 
        AnyServer = &H40                                ' &H00000040 / 64    Ignore monitored servers - start the job anyway 
        TraceJob = &H80                                 ' &H00000080 / 128   Trace all script jobs for this schedule to use full log settings 
        TraceWrap = &H100                               ' &H00000100 / 256   Trace this job like a control wrap in logging - do not auto-archive based on size 
        TraceIO = &H200                                 ' &H00000200 / 512   Trace the IO job for this schedule 
        TraceJrnl = &H400                               ' &H00000400 / 1024  Trace the IO job for this schedule 
        TraceJrnlSkipped = &H800                        ' &H00000800 / 2048  Trace the skipped messages for this job - more troubleshoot 
        BlockLevel = &H1000                             ' &H00001000 / 4096  This schedule is block level based schedule 
        LockFiles = &H2000                              ' &H00002000 / 8192  This schedule should use file locking 
        TraceDriver = &H4000                            ' &H00004000 / 16384 Trace the kernel driver for this schedule/job

        WriteFileStatistics = &H8000                    ' &H00008000 / 32768 - With TraceIO - log XfrStats for each file in job (small jobs mainly to find out which files are targeted bytransmit sizes - turn off for LARGE jobs
        CancelCopiesAtIntervalEnd = &H10000             ' &H00010000 (unused currently) When interval ends, we'd like to STOP copies until the next interval occurs.
        TraceDetails = &H20000                          ' &H00020000 Debug level details only - no customers will ever ever ever want to see this
        ClearLocks = &H80000                            ' &H00080000 	Clear File Locks on next job/interval if set.
        TraceTransHeaders = &H100000                   ' &H00100000	When tracing IO - log file transmission events
        TraceMemory = &H200000
        RemoteStartScript = &H8000000                  ' &H08000000	Runs start script with context of the server MFTHubService
        RemoteEndScript = &H10000000
    End Enum

    Enum Schedule_RepeatValues As Byte
        None = 0
        FromStart = 1
        FromEnd = 2
    End Enum

    <Flags()> Enum ArchiveRuleInterval_Flags '						    Name				Description (not used in SureSync)            Offset/Value
        None = 0
        Days = 1
        Weeks = 2
        Months = 4
        Years = 8
    End Enum

    <Flags()> Enum DesktopFolders_Flags
        InheritSecurity = &H1  '1
    End Enum

    ''' <summary>
    ''' Starts at 1 and counts up in declaration order: RuleSets 2, Schedules 3, IntervalSets 4,
    ''' EndpointClients 5. The value 0 has no name.
    ''' </summary>
    Enum DesktopRootNodeTypes
        Computers = 1
        RuleSets
        Schedules
        IntervalSets
        EndpointClients
    End Enum

    ''' <summary>
    ''' Stored as a Short. NotSet is 0 and the rest count up in declaration order, from JobFail 1 to
    ''' Completion 10.
    ''' </summary>
    Enum AlertFilter_FilterTypes As Short
        NotSet = 0
        JobFail
        Offline
        DeadlineMissed
        MultiChanges
        Unlicensed
        MachineAuthentication
        AccountAuthentication
        Warning
        Exception
        Completion
        ''' <summary>
        ''' Aliases Completion (10). A filter type appended after Completion needs this alias moved
        ''' to it, or any loop bounded by LastEnumValue stops before the new type.
        ''' </summary>
        LastEnumValue = Completion
    End Enum

    <Flags()> Enum AlertFilter_Flags
        None = 0
        BlockAlert = &H1
    End Enum

    ''' <summary>
    ''' No member is 0, so a field of this type left at its default matches none of the three
    ''' states.
    ''' </summary>
    Enum AlertFilter_States As Integer 'computed value
        Inherited = 1
        Alert = 2
        Block = 3
    End Enum

    <Flags()> Enum Alert_Flags
        None = 0
    End Enum

    ''' <summary>
    ''' Each trace area has its own bit with its Wrap bit next to it (TraceIO &amp;H1 and
    ''' TraceIOWrap &amp;H2, TraceJournal &amp;H4 and TraceJournalWrap &amp;H8), and each bit is set
    ''' and tested on its own.
    ''' </summary>
    <Flags()> Enum Server_ServiceConfigsFlags  'Service Config Info Flags ' localExchangeCfg Offset/Value
        None = 0
        TraceIO = &H1                                   ' &H00000001 / 1   float window
        TraceIOWrap = &H2                               ' &H00000002 / 2   
        TraceJournal = &H4                              ' &H00000004 / 4
        TraceJournalWrap = &H8                          ' &H00000008 / 8
        TraceStatus = &H10                              ' &H00000010 / 16  offline window
        TraceStatusWrap = &H20                          ' &H00000020 / 32
        DiscoverOtherServices = &H40                    ' &H00000040 / 64 
        Scheduler = &H80                                ' &H00000080 / 128  098 - old storage location for lock bits
        TraceDriver = &H100                             ' &H00000100 / 256

        '/*** Important point to note here 512 and 2048 are now applicable to localExchangeCfg field only
        ImportedConfig = &H200                   '512     /* TRUE if import config file was loaded on start-up */
        ManualAdd = &H400                   '1024    /* TRUE if the server was added manually not through discovery */

        '/*** 2048 and 512 are now used for Server only and these flags should not be set on the local exchange ***/
        IsWorkstation = &H800                   '2048    /* TRUE if this server is a workstation - we don't log all events in the DB */
        '*** LOGGING ONLY LEVELS ***
        TraceClientJob = &H1000                        '/* Trace specific job or all jobs based on schedules set in client */
        TraceClientIO = &H2000                        '/* Trace specific client job IO */
        TraceClientJournal = &H4000                        '/* Trace inbound and outbound job messages per job job */
        TraceClientWrap = &H8000                        '/* Trace naturally by DB SP with no rollover */
        TraceTrayApp = &H10000 '65536 Verbose capture of all script job steps

        TraceHubService = &H20000                       '/* Trace HubService driver queue processing */
        TraceHubServiceWrap = &H40000
        DisplayUACPrompt = &H80000                       '/* Display prompt message before sending UAC elevation consent request to user. */
        TraceIOForAllRuleSets = &H100000 '1048576       Specific to request received on MFTHUb for RuleSetChange notification to Servers
        TraceJournalForAllRuleSets = &H200000 '2097152 Specific to request received on MFTHUb for RuleSetChange notification to Servers
        ImportedConfigFile = &H400000 '4194304  Specific to request received on MFTHUb for RuleSetChange notification to Servers
        IncludeStandAloneJobs = &H800000 '8388608 Specific to request received on MFTHUb for RuleSetChange notification to Servers
        IsEndpointClient = &H1000000 '16777216 Specific to Servers with at least one RuleSet assigned as a Endpoint Client
        UsingCustomConnection = &H2000000 '33554432 The user added or edited this server's connections
        UsesCOM = &H4000000 '67108864 A client program reaches this server through its communication services

    End Enum

    <Flags()> Enum SmtpProfile_Flags
        None = 0
        UseTLSEncryption = 1
    End Enum

    <Flags()> Enum AgentConfig_Flags '(IDL: 00CA)					localExchangeCfg		                        Name					Description (not used in SureSync)   ' Offset /	Value		 
        None = 0
        AnnounceToDiscovery = &H1                              ' &H00000001 / 1		        Tell the DiscoveryService that this server instance is running
        DiscoveryProxy = &H4                              ' &H00000004 / 4
        Discovered = &H8                              ' &H00000008 / 8					This server was manually added not through discovery
        LocalDefinition = &H10                             ' &H00000010 / 16		        This Server (machine) instance is a local instance (only reporting for self)

        Defaulted = &H20                             ' &H00000020 / 32		                ** NEW FLAG EventNotify driver should detect and topost appropriate ETW trace message
        UseForConfiguration = &H40                             ' &H00000040 / 64		        The hostname specified here has been altered to get the live MFTHubService config and should be ignored in constructing hostnames
        OmitAsDefaultConnection = &H80                             ' &H00000080 / 128		        The tag for the given agent address should prevent this service endpoint from appearing in the connection context (no active endpoint attempted)
        Source = &H100                             ' &H00000100 / 256		        The connection starts on this machine (client side)
        Server = &H200                             ' &H00000200 / 512		        The connection reaches a server's service
        IsUnsaved = &H400                          ' &H00000400 / 1024		        Added by the user and not yet checked and saved
        IsImport = &H800                           ' &H00000800 / 2048		        Came from an imported configuration file
    End Enum

    <Flags()> Enum AgentConnnection_Flags
        None = 0
        Defaulted = 1
    End Enum

    <Flags()> Enum FileState_Flags
        None = 0
        MayNotExist = &H1                               ' The file (or folder) must reside at the indicated path, but may not exist
        SHA512Crypto = &H2
        SHA256Crypto = &H4
        ArchiveAttrsOnly = &H8
        ForBackupFile = &H10
        FromJournal = &H20
    End Enum

    ''' <summary>
    ''' No member is 0, so an unset value prints as "0". LessThan Or GreaterThan is 3, which has no
    ''' name of its own and prints as "LessThan, GreaterThan".
    ''' </summary>
    <Flags()> Enum IntervalSizeFilter_Flags 'stored in PreferredUnitOfMeasure property field
        LessThan = 1
        GreaterThan = 2
    End Enum

    <Flags()> Enum RuleSet_Flags
        None = 0
        UseLocking = 1                              '1
        CopyEvenIfStreams = 2                              '2
        UseChangeJournals = 4                              '4
        NoFolderTruncate = 8                              '8
        FirstLevelFolders = 16                             '16 
        InheritSecurity = 32                             '32
        BlockFileActions = 64                             '64
    End Enum

    ''' <summary>
    ''' Covers the same trace areas as MELRADEXEnums.LogDetailLevels but at different bits
    ''' (TraceMemory is 256 here and 2 there), so values cannot be cast between the two.
    ''' </summary>
    <Flags()> Enum RuleSet_Flags2
        None = 0
        TraceWrap = 1
        TraceHubActions = 2
        TraceHubJournal = 4
        TraceHubScanning = 8
        TraceHubState = 16
        TraceHubStatus = 32
        TraceFileIO = 64
        TraceJournal = 128
        TraceMemory = 256
        TraceSecurityDescriptors = 512
        TraceSkippedEvents = 1024
        TraceTransmissionBuffers = 2048
        TraceTransmissionHeader = 4096
        TraceTransmissionSizes = 8192

    End Enum

    <Flags()> Enum ProductFlags
        none = 0
        SureSync = 1      '* Uses compare mode masks ONLY 
        MigratePro = 2      '* NEVER needs to run the NT4 service - always loaded by HubService.dll 
        ComAgent = 4
        ArchiveSource = 8      '* This pathway represents the location where archive files reside 
        Locking = 16     '* Volume/Server is using a locking driver 
        SQLProtect = 32    '* Volume/SQL Server is protected for corruption/lock out from Dirs/Files 
        SyncEndpoint = 128
        ComAgentLicenseRequired = 256
        MFTHub = 512
        MFTServer = 1024
        MFTClient = 2048
    End Enum

    ''' <summary>
    ''' The low bits &amp;H1-&amp;H10 are independent flags. Bits 16-23 hold exactly one scan reason
    ''' code, read as (value And ScanReasonMask) &gt;&gt; 16: ArchiveThin 1 up to VolChanged 13,
    ''' then LargeJrnl 208, BadUSN 224 and NewJournalId 240. For example, ScanSubfolders Or
    ''' ScanReason_Requested is &amp;H80001, and its reason code is 8.
    ''' </summary>
    <Flags()> Enum QueuedScan_Flags
        None = 0
        ScanSubfolders = &H1
        IsFile = &H2
        Scheduled = &H4
        FileStateScan = &H8
        RescanFolder = &H10
        ScanReasonMask = &HFF0000
        ''' <summary>
        ''' The reason codes overlap in bits, so HasFlag gives wrong answers: RenameUnMon
        ''' (&amp;H50000) contains the ArchiveThin bit &amp;H10000. Compare the masked value for
        ''' equality instead.
        ''' </summary>
        ScanReason_ArchiveThin = &H10000 '** Arch condensation needed
        ScanReason_NoJournal = &H20000 '* No journal
        ScanReason_RetryPathTooLong = &H30000 '* Retry of too long path doing scan logic
        ScanReason_AgentOptimize = &H40000
        ScanReason_RenameUnMon = &H50000 '* Unmon requested scanning due to RENAME_OLD/NEW_NAME journal pairs
        ScanReason_RenameFail = &H60000 '* Scan because 1st rename passed but corresponding 2nd rename failed
        ScanReason_Rules = &H70000
        ScanReason_Requested = &H80000
        ScanReason_FirstUse = &H90000
        ScanReason_JobChanged = &HA0000
        ScanReason_NotEnoughHistory = &HB0000
        ScanReason_FRNNotFound = &HC0000
        ''' <summary>
        ''' VolChanged (&amp;HD0000) and LargeJrnl (&amp;HD00000) differ only in the position of the
        ''' D, yet they are codes 13 and 208.
        ''' </summary>
        ScanReason_VolChanged = &HD0000
        '*/* These are internal use only.
        ScanReason_LargeJrnl = &HD00000 '** [13631488] Journal was to large during update, perform scan anyway
        ScanReason_BadUSN = &HE00000  '* Scanning because of a missing journal or bad USN value
        ScanReason_NewJournalId = &HF00000  '* Scanning because of a missing journal or bad USN value
    End Enum

    <Flags()> Enum QueuedAction_Flags
        ForBackupFile = &H1
        ForAchiveThin = &H2
        AllowCheckpoint = &H4
    End Enum

    ''' <summary>
    ''' Stored as a Byte, so every code must fit in 0-255. Codes are numbered explicitly, so
    ''' declaration order does not matter. Values 23-29 and 48 have no name, and converting a
    ''' received byte in those gaps gives an unnamed value without any error.
    ''' </summary>
    Enum QueuedAction_ActionCodes As Byte
        None = 0
        Copy = 1

        '* File Fixer Action Types
        Move = 2 '*
        Delete = 3 '*
        Alter = 4 '*
        Rename = 5 '*
        ArchiveAdd = 6
        ArchiveDelete = 7
        ArchiveAlter = 8

        '* Jobobject move first
        Compare = 9 '* Request for a specific object to be compared to all targets
        Create = 10 '* Create a temp file or folder on the given target path and file attrs
        FileExists = 11 '*
        FolderExists = 12 '*
        OpenFile = 13 '*
        CloseFile = 14 '*
        CloseFileSuccess = 15 '* This has to be a reply to closing a file - the dest doesn't need to close
        ReadFileBlock = 16 ' Perform a block read from an open file
        WriteFileBlock = 17 ' Perform a block write to an open file
        StartDeltaCopy = 18
        DeltaRequest = 19 '* Downblock reads and checksums to determine a delta list
        ReturningDeltas = 20
        JournalEvent = 21
        JournalEventBusy = 22

        FindData = 30
        ServerInfo = 31
        PathInfo = 32
        VolumeInfo = 33
        PrepareForCopy = 34
        ConnectToPath = 35
        FileUtility = 36
        PauseCopyBlockSends = 37 '* Source sends this to the target to say hold off sending block messages 
        ResumeCopyBlockSends = 38 '* Source sends this to the target to start sending them again 
        CopyBlockError = 39

        '********** INTERTRACE MESSAGES (NOT CHANGED BY MESSAGE PROPAGATION) ****************
        CancelFileActions = 40 '* Break out of blocking mode - sender with corresponding srcId will be changed to "not copying" flag inserted
        SQLBackupDb = 41 '* Origin of this message is SQLJOb, has to arrive at the JHub
        ForwardRequest = 42 '* Request from one service to another to change it's state 
        RefreshConfig = 43 '* Used to tell a service to reload it's config if an update has occured from a child node - any SERVICE
        SQLRestoreDb = 44
        CancelJobTasks = 45
        ExecuteStartScript = 46
        ExecuteEndScript = 47
        DeleteTempFiles = 49
    End Enum

    <Flags()> Enum TestConnection_Options
        None = 0
        CreateDefaultIfNeeded = 1
    End Enum

End Class
