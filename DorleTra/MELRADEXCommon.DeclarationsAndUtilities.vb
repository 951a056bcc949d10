' Declares the nested status types and enums shared by the MELRADEXCommon partial class and
' supplies its general helpers: folder byte totals, culture lookup, file-time clamping, name and
' e-mail formatting, shared data folders, the machine SID, stack text, file-name cleaning, version
' parsing, and retried file deletes and moves. Most instance helpers bracket their work with
' MELRADEX_RoutinePush and a matching MELRADEX_RoutinePop in Finally. They hand caught exceptions
' to MELRADEX_AssertErrAttach before rethrowing or swallowing them. Logging goes through the
' cMELRADEXLog field. The task-to-log map m_TaskLogs is read only under SyncLock m_ThreadListLock,
' and its readers copy out what they need before the lock is released.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class MELRADEXCommon
   Implements IDisposable

#Region "Enums/Constants/Error Handling decl"


   ''' <summary>
   ''' Pairs a task's log with the time it was last used; InactiveLogTaskIds compares
   ''' LogTaskId_LastAccess against a caller's cutoff to find stale entries in m_TaskLogs, which is
   ''' keyed by task id.
   ''' </summary>
   Private Class TaskLogStatus
      Public cMELRADEXLog As MELRADEXLog
      Public LogTaskId_LastAccess As Date
   End Class
   'Class to track log tasks

   Private Class ThreadStatus
      Public LogTaskId As String
      Public ProgFlow As List(Of ProgFlowStackEntry)

      Public ThreadException As MELRADEXException
      Public cMELRADEXLog As MELRADEXLog
      Public SessionId As String
   End Class
   'Class that track the Log TaskID, the unHandledException Handler Exception and Prog Flow stack

#Region "API/Enum Decl"

   ''' <summary>
   ''' ERROR_SUCCESS and NO_ERROR share the value 0, so turning a 0 back into a name with ToString
   ''' cannot tell them apart; INVALID_HANDLE_VALUE is the only negative member.
   ''' </summary>
   Friend Enum APIErrors As Integer
      INVALID_HANDLE_VALUE = -1
      ERROR_SUCCESS = 0
      NO_ERROR = 0
      ERROR_FILE_NOT_FOUND = 2
      ERROR_PATH_NOT_FOUND = 3
      ERROR_ACCESS_DENIED = 5
      ERROR_INVALID_DATA = 13
      ERROR_INVALID_DRIVE = 15
      ERROR_HANDLE_EOF = 38
      ERROR_INSUFFICIENT_BUFFER = 122
      ERROR_INVALID_NAME = 123
      ERROR_EXTENDED_ERROR = 1208
      ERROR_INTERNET_EXTENDED_ERROR = 12003
   End Enum

   ''' <summary>
   ''' Layout for the Win32 time-zone structure; MarshalAs fixes each name array at 32 Shorts when
   ''' marshalled, and Initialize allocates the two name arrays, which otherwise start as Nothing
   ''' like any array field of a new structure.
   ''' </summary>
   Private Structure TIME_ZONE_INFORMATION
      Public Bias As Integer
      <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public StandardName() As Short
      Public StandardDate As SYSTEMTIME
      Public StandardBias As Integer
      <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public DaylightName() As Short
      Public DaylightDate As SYSTEMTIME
      Public DaylightBias As Integer

      Public Sub Initialize()
         ' An upper bound of QS_PAINT - 1 gives each name array QS_PAINT elements.
         ReDim StandardName(QS_PAINT - 1)
         ReDim DaylightName(QS_PAINT - 1)
      End Sub
   End Structure

#End Region 'API/Enum Decl

   ''' <summary>
   ''' Values are explicit and have gaps (none from 70 to 72 or 74 to 76, and several past 100), so
   ''' the members cannot be walked by incrementing a number or treated as a dense range; the
   ''' underlying type is Short.
   ''' </summary>
   Public Enum EventCategory As Short
      None = 0
      JobStart = 1
      Rep = 2
      Del = 3
      Stamp = 4
      Add = 5
      ArchAdd = 6
      ArchDel = 7
      ArchAttr = 8
      UserRescan = 9
      FileLocked = 10
      NoStart = 11
      Abort = 12
      RelationSkip = 13
      PathSkip = 14
      NoFRN = 15
      RenameNew = 16
      ActionBusy = 17
      RelDateRetry = 18
      FileSizeRetry = 19
      FlushingJrnl = 20
      Mismatch = 21
      MultChanges = 22
      ProcessFault = 23
      CannotStamp = 24
      CannotDelete = 25
      DirReadError = 26
      NoSecCopy = 27
      RenameNonMonitored = 28
      ReturnToQueue = 29
      BadState = 30
      AccessDenied = 31
      StreamsErr = 32
      DiskFull = 33
      NoJournal = 34
      USNTooOld = 35
      SchedMissed = 36
      License = 37
      FileSize = 38
      CannotCreate = 39
      CannotDate = 40
      Changed = 41
      FileBusy = 42
      NoDate = 43
      Resolved = 44
      NewFolder = 45
      FileCancel = 46
      JobCancel = 47
      Timeout = 48
      RetryPath = 49
      VolumeChanged = 50
      RenameFail = 51
      DailyTerm = 52
      NotFound = 53
      InvalidSyntax = 54
      OpenFile = 55
      RetriesFailed = 56
      HashMismatch = 57
      DeltaHash = 58
      AlreadyExists = 59
      DroppedPath = 60
      AdvOpenFileRetry = 61
      RelStart = 62
      RelEnd = 63
      JobEnd = 64
      ScheduleTerm = 65
      ReSchedule = 66
      JobCounts = 67
      RelCounts = 68
      IntCounts = 69
      Trace = 73
      Monitor = 77
      StreamSkip = 78
      Compare = 102
      NameTooLong = 104
      DBError = 106
      AgentRestored = 107
      AgentNoResp = 108
      EncryNoSup = 111
      AlertFail = 114
      AgentLogon = 115
      CompareUnEq = 116
      NoVolInfo = 117
      RuleRemapped = 118
      NoServerInfo = 119
      ArchiveBase = 121
      AgentNotConn = 122
      PathLogonFail = 123
      LongNameSup = 124
      MonRestored = 125
      MonFail = 126
      NoResponse = 127
      ArchSeq = 128
      NumDelWarning = 129
      ReQueue = 130
      FullFolderScan = 131
      FolderScan = 132
      Exception = 133
      JournalStats = 134
      ClearedBusy = 135
      Info = 136
      DBConcurrency = 137
      UnexpectedValue = 138
      AgentConnecting = 139
      AlreadyCanceled = 140
      BetweenIntervals = 141
      PreserveSecurityFailed = 142
      AuditFolderDelete = 143
      TruncateDelete = 144
      AccountAuthentication = 145
      DeadlineMissed = 146
      MachineAuthentication = 147
      Crash = 148
   End Enum

   ''' <summary>
   ''' Values increase from Event_Trace to Event_AppFail, so numeric comparison orders severities;
   ''' Event_Fatal is an alias for Event_AppFail (90), so the name ToString gives for 90 is not
   ''' fixed to either one.
   ''' </summary>
   Public Enum EventSeverity As Integer
      Event_None = 0
      Event_Trace = 6
      Event_Detail = 10
      Event_JobSum = 20
      Event_Information = 25
      Event_Exception = 30
      Event_Warning = 50
      Event_JobFail = 70
      Event_AppFail = 90
      Event_Fatal = Event_AppFail
   End Enum

   Private Enum LocaleDefaultType As Integer
      LOCALE_SYSTEM_DEFAULT = &H800
      LOCALE_USER_DEFAULT = &H400   'Same as Culture.CurrentCulture.LCID.
   End Enum

#End Region

#Region "Class Variables"

   'Current product name, set with MELRADEX_CmdLineR for service controller and CreateLogEntry
   'Current product version, set with MELRADEX_CmdLineR for service controller and CreateLogEntry

   'so we have a LogTaskId --> Log Mapping
   'To keep allow thread safe access to the m_threads

#End Region 'ClassVariables

#Region "Disk Space"

   ''' <summary>
   ''' Sums FileInfo.Length over every file Directory.GetFiles returns, recursing only when
   ''' ProcessSubfolders is True; GetFiles builds its whole list before the loop starts, so the
   ''' periodic MELRADEX_DoEvents yield applies only to the summing.
   ''' </summary>
   Public Function MELRADEX_BytesInFolder(ByVal FolderPath As String,
                                     Optional ByVal ProcessSubfolders As Boolean = True) As Long
      ' Every 100th file triggers MELRADEX_DoEvents; for 250 files it runs after files 100 and
      ' 200.
      Const AS_INTERVAL As Integer = 100   'Allow simple array operations for speed
      Dim ErrNum As Integer
      Dim FileCount As Integer
      Dim RawBytes As Long

      RawBytes = 0
      Try
         ErrNum = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_BytesInFolder", -2)

         Dim MySearchOption As SearchOption = SearchOption.AllDirectories
         If Not ProcessSubfolders Then MySearchOption = SearchOption.TopDirectoryOnly
         For Each FullPath As String In Directory.GetFiles(FolderPath, "*", MySearchOption)
            Dim FileAccess As New FileInfo(FullPath)
            RawBytes += FileAccess.Length
            FileCount += 1
            If FileCount Mod AS_INTERVAL = 0 Then
               MELRADEX_DoEvents()
            End If
         Next    'Each FullPath As String In

      Catch exIO As DirectoryNotFoundException
         ' A DirectoryNotFoundException is recorded and swallowed, returning the total reached so
         ' far, which is 0 when the folder itself is missing.
         MELRADEX_AssertErrAttach(exIO, "", "")
         'Return nothing

      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         ' Any other exception is recorded and rethrown, so only a missing directory is turned
         ' into a return value.
         Throw
      Finally
         ' Pops with the ErrNum returned by the push so the routine stack stays balanced on a
         ' normal return, a swallowed error and a rethrow alike.
         MELRADEX_RoutinePop(ErrNum)
      End Try

      Return RawBytes
      'Get the total number of bytes in all the files in a folder
   End Function

#End Region

#Region "String/Object methods"

#Region "Culture"

   'Hey cultures-- MELRADEX_Lookup returns the first culture object that matches either its display name or is specific culture name for a particular 
   'culture (on the current system). Another option is EnglishName (won’t work on systems that use Windows 2000 or Windows XP), and I think 
   'TwoLetterISOLanguageName might be a reasonable fall-back. I would allow a match of any of these— that’s how I handle locale names in InstallShield 
   'MSI projects, where the locale is specified by LCID, EnglishName, and also TwoLetterISOLanguageName when populating the ISO3166 property and 
   'string table.
   'Function to lookup the name of a CultureInfo object
   'for a particular Culture on a specific machine
   Public Function MELRADEX_LookupCulture(ByVal CultureName As String) As CultureInfo

#Disable Warning BC42105 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?

      ' Returns the first culture from GetCultures(AllCultures) whose display, specific, English,
      ' native or ISO/Windows language name equals CultureName, comparing uppercased text; the
      ' result is Nothing for empty input or no match.
      Dim ErrNum As Integer

      Try
         ErrNum = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_LookupCulture", -2)

         ' Len treats Nothing like an empty string, so both exit here and the function returns
         ' Nothing without scanning.
         If Len(CultureName) = 0 Then Exit Function

         'Go through every culture and try to match the name with a Culture DisplayName
         For Each cCulture As CultureInfo In CultureInfo.GetCultures(CultureTypes.AllCultures)

            With cCulture
               ' The first Case value equal to the uppercased input wins and Exit For stops the
               ' scan, so the result depends on GetCultures order: an input of "de" may match one
               ' culture by Name and another by TwoLetterISOLanguageName, and whichever comes
               ' first is returned.
               Select Case CultureName.ToUpperInvariant
                  Case .DisplayName.ToUpperInvariant,
                     .Name.ToUpperInvariant,
                     .EnglishName.ToUpperInvariant,
                     .TwoLetterISOLanguageName.ToUpperInvariant,
                     .ThreeLetterISOLanguageName.ToUpperInvariant,
                     .ThreeLetterWindowsLanguageName,
                     .NativeName.ToUpperInvariant

                     MELRADEX_LookupCulture = cCulture

                     ' Records the matched culture's Name alongside the caller's input.
                     cMELRADEXLog.InsertMsg(String.Format("Found CultureName={0} from Display Name={1}.",
                                                     .Name, CultureName), True, True)
                     Exit For
               End Select
            End With
         Next 'cCulture
      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         ' On an exception the caller gets CurrentCulture rather than an error; a scan that simply
         ' finds no match still returns Nothing.
         MELRADEX_LookupCulture = CultureInfo.CurrentCulture
      Finally
         MELRADEX_RoutinePop(ErrNum)
      End Try

#Enable Warning BC42105 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
   End Function

#End Region 'Culture

   ''' <summary>
   ''' Reports whether the operating system is 64-bit by testing for the ProgramFiles(x86)
   ''' environment variable, which exists there even for 32-bit processes; the Static locals cache
   ''' the answer per MELRADEXCommon instance after the first read.
   ''' </summary>
   Public ReadOnly Property Is_x64() As Boolean
      Get
         Static Checked As Boolean   'True to check
         Static Result As Boolean

         If Not Checked Then
            Result = Len(Environment.GetEnvironmentVariable("ProgramFiles(x86)")) > 0
            Checked = True
         End If
         Is_x64 = Result
      End Get

   End Property 'Is_x64

   ''' <summary>
   ''' Tests the current process, not the OS: IntPtr is 8 bytes only in a 64-bit process, so a
   ''' 32-bit process on 64-bit Windows gives Is_x64 True but Is_x64Mode False.
   ''' </summary>
   Public ReadOnly Property Is_x64Mode() As Boolean
      Get
         Is_x64Mode = Marshal.SizeOf(IntPtr.Zero) = 8
      End Get

   End Property 'Is_x64Mode

   Public Function ValidFileTime(ByVal FileTime As Long,
                                 Optional ByRef RangeError As Boolean = False) As Long
      'ValidFileTime takes a Windows API FileTime value and checks for invalid dates, NOT for a zero file time
      'If RangeError is true, either MinFileTime (if <= 12/31/1600) or MaxFileTime (if >= 12/31/9999) is returned

      ValidFileTime = FileTime
      ' RangeError is cleared first so a zero or in-range value reports False even if the caller
      ' passed True.
      RangeError = False
      ' Zero passes through unchanged and is never treated as a range error.
      If FileTime = 0 Then Exit Function

      ' Out-of-range values are clamped; a value one below MinFileTime returns MinFileTime with
      ' RangeError True.
      If FileTime < MinFileTime Then
         ValidFileTime = MinFileTime
         RangeError = True
      ElseIf FileTime > MaxFileTime Then
         ValidFileTime = MaxFileTime
         RangeError = True
      End If
   End Function

   ''' <summary>
   ''' Clamps through ValidFileTime before DateTime.FromFileTime, which converts to local time, and
   ''' passes RangeError back by reference; a zero FileTime yields the file-time epoch in local
   ''' time.
   ''' </summary>
   Public Function DateFromFileTime(ByVal FileTime As Long,
                                    Optional ByRef RangeError As Boolean = False) As DateTime
      'DateFromFileTime takes a Windows API FileTime value and checks for invalid dates
      'If RangeError is true, either MinFileTime (if <= 12/31/1600) or MaxFileTime (if >= 12/31/9999) is returned

      DateFromFileTime = DateTime.FromFileTime(ValidFileTime(FileTime, RangeError))
   End Function

   ''' <summary>
   ''' Joins name parts in the order prefix, first, middle, last, then comma-separated suffix and
   ''' honors, skipping empty optional parts; NamePrefix "Dr.", FirstName "A", LastName "C" and
   ''' Honors "PhD" give "Dr. A C, PhD".
   ''' </summary>
   Public Function MELRADEX_FormalName(ByVal FirstName As String,
                                  ByVal LastName As String,
                                  Optional MiddleName As String = "",
                                  Optional NameSuffix As String = "",
                                  Optional Honors As String = "",
                                  Optional NamePrefix As String = "") As String
      'Generate formal name from Name parts
      Dim FormalName As New StringBuilder(256)

      If Len(NamePrefix) > 0 Then
         FormalName.Append(NamePrefix)
         FormalName.Append(" "c)
      End If

      If Len(FirstName) > 0 Then
         FormalName.Append(FirstName)
         FormalName.Append(" "c)
      End If

      If Len(MiddleName) > 0 Then
         FormalName.Append(MiddleName)
         FormalName.Append(" "c)
      End If
      ' LastName is appended even when empty, and each earlier part already carries the single
      ' space that separates it from the last name.
      FormalName.Append(LastName)
      If Len(NameSuffix) > 0 Then
         FormalName.Append(", ")
         FormalName.Append(NameSuffix)
      End If
      If Len(Honors) > 0 Then
         FormalName.Append(", ")
         FormalName.Append(Honors)
      End If

      Return FormalName.ToString
   End Function

#Disable Warning BC42105 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?

   'Anchor ValidEMailAddress ' used for topic links.
   Public Function ValidEMailAddress(ByVal EMailAddress As String) As Boolean
      ' Returns False for Nothing or empty input and otherwise tests the address with a regular
      ' expression; failures inside the match are recorded and rethrown.
      Dim ErrNum As Integer

      Try
         ErrNum = MELRADEX_RoutinePush("MELRADEXCommon.ValidEMailAddress", -2)

         If Len(EMailAddress) = 0 Then
            Return False
         End If

         Return Regex.IsMatch(EMailAddress,
                                "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*")
      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         Throw
      Finally
         MELRADEX_RoutinePop(ErrNum)
      End Try

#Enable Warning BC42105 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
   End Function

#Region "Folders"

   ''' <summary>
   ''' Prefers the PUBLIC environment variable and falls back to the all-users application data
   ''' folder when it is unset or empty, then drops any trailing backslash so callers append "\..."
   ''' segments themselves.
   ''' </summary>
   Public ReadOnly Property SharedDataFolder() As String
      Get
         'CSIDL_COMMON_APPDATA A file system directory that contains application data for all users. A typical path is C:\Documents and Settings\All Users\Application Data
         Dim PublicAppData As String = Environment.GetEnvironmentVariable("PUBLIC")
         If Len(PublicAppData) = 0 Then
            PublicAppData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
         End If
         Return MELRADEX_NoBackslashAtEnd(PublicAppData, "")

      End Get
   End Property

   Public ReadOnly Property SharedDataFolderForProductVersion() As String
      Get
         'CSIDL_COMMON_APPDATA A file system directory that contains application data for all users. A typical path is C:\Documents and Settings\All Users\Application Data
         Dim PubProdFolder As String
         ' Takes the text before the first dot of m_ProductVersion as the major number;
         ' m_ProductVersion must already be set, since Split on Nothing throws.
         Dim ProductVersionAsString As String = m_ProductVersion.Split(New Char() {"."c})(0)
         Dim FileVersion As Integer
         Integer.TryParse(ProductVersionAsString, FileVersion)
         ' A major part that is 0 or does not parse leaves the folder unversioned; otherwise the
         ' number is appended to the product name with no separator, so product X at version 7.2.1
         ' yields a folder named X7; the result always ends with a backslash, unlike
         ' SharedDataFolder.
         If FileVersion = 0 Then
            PubProdFolder = SharedDataFolder & "\Brightwater Labs\" & m_ProductName & "\"
         Else
            PubProdFolder = SharedDataFolder & "\Brightwater Labs\" & m_ProductName & FileVersion.ToString & "\"
         End If
         Return PubProdFolder

      End Get
   End Property

   Public ReadOnly Property BaseFolderForProduct() As String
      Get
         'CSIDL_COMMON_APPDATA A file system directory that contains application data for all users. A typical path is C:\Documents and Settings\All Users\Application Data
         Dim PubProdFolder As String
         ' Gives only a relative path that starts with a backslash and has no root, version number
         ' or trailing backslash.
         PubProdFolder = "\Brightwater Labs\" & m_ProductName
         Return PubProdFolder

      End Get
   End Property

#End Region 'Folders

   ''' <summary>
   ''' Looks the machine name up as an account with LookupAccountName, converts the binary SID to
   ''' its string form and returns it; on failure it returns an empty string and leaves the Win32
   ''' error in ErrorCode.
   ''' </summary>
   Public Function MELRADEX_GetLocalComputerSID(ByRef ErrorCode As Integer) As String
      Dim ErrNum As Integer
      Dim NameUse As Integer
      Dim ptrSID As IntPtr = IntPtr.Zero
      Dim ptrSIDString As IntPtr = IntPtr.Zero

#Disable Warning BC42105 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
      MELRADEX_GetLocalComputerSID = ""

      Try
         ErrNum = MELRADEX_RoutinePush("MELRADEXCommon.GetLocalComputerSID", -2)

         ' The SID buffer comes from the MELRADEX memory pool and is released with
         ' MELRADEX_MemoryFree in Finally; cbSID and the domain-name capacity both start at
         ' QS_ALLINPUT.
         ptrSID = MELRADEX_MemoryAllocate(QS_ALLINPUT)
         Dim cbSID As Integer = QS_ALLINPUT
         Dim cbReferencedDomainName As Integer = QS_ALLINPUT
         Dim ReferencedDomainName As New StringBuilder(cbReferencedDomainName)

         'Start with local system
         If Not LookupAccountName(System.Environment.MachineName, System.Environment.MachineName,
                                    ptrSID, cbSID, ReferencedDomainName, cbReferencedDomainName,
                                    NameUse) Then
            ' The first call's error decides the retry: 122 (ERROR_INSUFFICIENT_BUFFER in
            ' APIErrors) or 1004 grows the domain-name buffer to the size the call reported and
            ' retries on the local system, while 1332 retries the name with "$" appended, the form
            ' a computer account name takes in a domain.
            ErrorCode = Marshal.GetLastWin32Error
            If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("LookupAccountName returned error {0}", ErrorCode), True, True)
            If ErrorCode = 122 OrElse ErrorCode = 1004 Then
               ReferencedDomainName.EnsureCapacity(cbReferencedDomainName)
               ErrorCode = 0
               If Not LookupAccountName(Nothing, System.Environment.MachineName,
                                          ptrSID, cbSID, ReferencedDomainName, cbReferencedDomainName,
                                          NameUse) Then
                  ErrorCode = Marshal.GetLastWin32Error
                  If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("LookupAccountName returned error {0}", ErrorCode), True, True)
                  ' Exit Try jumps straight to Finally, so a failed retry returns the empty string
                  ' with ErrorCode holding that retry's error.
                  Exit Try
               End If
            End If
            ' Reached only when the first call failed with 1332, because a successful retry in the
            ' branch above has reset ErrorCode to 0.
            If ErrorCode = 1332 Then
               ErrorCode = 0
               If Not LookupAccountName(Nothing, System.Environment.MachineName & "$",
                                          ptrSID, cbSID, ReferencedDomainName, cbReferencedDomainName,
                                          NameUse) Then
                  ErrorCode = Marshal.GetLastWin32Error
                  If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("LookupAccountName returned error {0}", ErrorCode), True, True)
                  Exit Try
               End If
            End If
         End If

         ' ConvertSidToStringSid allocates the string itself; that memory is freed with LocalFree
         ' in Finally, not with the pool's MELRADEX_MemoryFree.
         If Not ConvertSidToStringSid(ptrSID, ptrSIDString) Then
            ErrorCode = GetLastError
            If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("ConvertSidToStringSid returned error {0}", ErrorCode), True, True)
            Exit Try
         End If

         MELRADEX_GetLocalComputerSID = Marshal.PtrToStringUni(ptrSIDString).Trim
      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         Throw
      Finally
         ' Both pointers are checked against IntPtr.Zero so an exit before either allocation frees
         ' nothing.
         If ptrSID <> IntPtr.Zero Then
            MELRADEX_MemoryFree(ptrSID)
         End If

         'get rid of memory allocated by APIs (not our memory pool), check for errors
         If ptrSIDString <> IntPtr.Zero Then
            LocalFree(ptrSIDString)
         End If
         MELRADEX_RoutinePop(ErrNum)
      End Try
   End Function

#End Region

#Region "Utility Properties"

   ''' <summary>
   ''' Default property indexed by a date: instance(cutoff) lists the task ids whose last access is
   ''' strictly earlier than the cutoff, in m_TaskLogs enumeration order; the ids are copied into a
   ''' new array under the lock, so the caller can use it after other threads change the map.
   ''' </summary>
   Default Public ReadOnly Property InactiveLogTaskIds(ByVal ExpireDate As Date) As String()
      Get
         Dim LogTaskIds As New List(Of String)

         SyncLock m_ThreadListLock
            For Each Task As KeyValuePair(Of String, TaskLogStatus) In m_TaskLogs
               If Task.Value.LogTaskId_LastAccess < ExpireDate Then
                  LogTaskIds.Add(Task.Key)
               End If
            Next
         End SyncLock
         Return LogTaskIds.ToArray
      End Get
   End Property 'InactiveLogTaskIds

#Region "User Info"

   Public Shared ReadOnly Property UserAndMachineNames() As String
      Get
         UserAndMachineNames = String.Format("{0}\{1} on {2}",
                                             System.Environment.UserDomainName,
                                             System.Environment.UserName,
                                             MachineName.LocalMachine.ComputerName)

      End Get
   End Property 'UserNames

#End Region 'UserInfo

#End Region ' Utility Properties

#Region "Time"

   ''' <summary>
   ''' Rounds the minutes-and-seconds part to the nearest multiple of NumSeconds while keeping days
   ''' and hours; fractional seconds are dropped because Duration.Seconds is a whole component, and
   ''' NumSeconds outside 1 to 60 becomes 1.
   ''' </summary>
   Public Shared Function RoundSeconds(ByVal Duration As TimeSpan,
                                       Optional NumSeconds As Integer = 1) As TimeSpan
      If NumSeconds < 1 OrElse NumSeconds > 60 Then NumSeconds = 1
      ' CInt rounds halves to even: 1h 2m 37.8s with NumSeconds 5 gives 157 / 5 = 31.4, so 155
      ' seconds and 1h 2m 35s; with NumSeconds 60, 2m 30s gives 2.5, which rounds to 2 (2m), while
      ' 3m 30s gives 3.5, which rounds to 4 (4m).
      Dim NewSeconds As Integer = CInt((Duration.Minutes * 60 + Duration.Seconds) / NumSeconds) * NumSeconds
      Dim Result As TimeSpan = TimeSpan.FromDays(Duration.Days)
      Result = Result.Add(TimeSpan.FromHours(Duration.Hours))
      Return Result.Add(TimeSpan.FromSeconds(NewSeconds))
   End Function

#Region "Stack Trace"

   ''' <summary>
   ''' Rebuilds the call stack as one "at Method" line per frame, skipping SkipFrames frames and,
   ''' when NeedFileInfo is True, adding the source file name and line; it parses
   ''' StackTrace.ToString after MELRADEX_RemoveStringsInParens and relies on those lines lining up
   ''' with frame indexes, so GetFrame(TraceFrame) supplies the file details for the same line.
   ''' </summary>
   Public Shared Function StackTrace(ByVal NeedFileInfo As Boolean,
                                     Optional SkipFrames As Integer = 1) As String

      Dim myStrBuilder As New StringBuilder(2048)

      Dim myStackTrace As New System.Diagnostics.StackTrace(SkipFrames, NeedFileInfo)
      Dim sFilteredStackTrace() As String = Split(MELRADEX_RemoveStringsInParens(myStackTrace.ToString),
                                                  Environment.NewLine)
      For TraceFrame As Integer = 0 To myStackTrace.FrameCount - 1
         Dim myStackFrame As System.Diagnostics.StackFrame = myStackTrace.GetFrame(TraceFrame)

         ' After the first four frames the trace is cut at the first line mentioning "System.",
         ' and a frame 0 inside the MELRADEXException constructor is left out so the trace starts
         ' at the code that created the exception.
         If TraceFrame > 3 AndAlso sFilteredStackTrace(TraceFrame).Contains("System.") Then
            Exit For
         ElseIf TraceFrame = 0 AndAlso sFilteredStackTrace(TraceFrame).Contains("MELRADEXException..ctor") Then
            Continue For
         End If

         ' Splitting into at most three parts yields "at", the method name and any remaining
         ' location text, so a line with fewer than two tokens is skipped.
         Dim aSFParts() As String = Split(Trim(sFilteredStackTrace(TraceFrame)), " ", 3)
         If aSFParts.Length < 2 Then
            Continue For
         End If
         If myStrBuilder.Length > 0 Then
            myStrBuilder.Append(Environment.NewLine)
         End If
         myStrBuilder.Append("at ")
         myStrBuilder.Append(aSFParts(1))
         ' File details are added only when asked for and when the line has location text; only
         ' the file name, not its folder, is written.
         If NeedFileInfo AndAlso aSFParts.Length > 2 AndAlso Len(Trim(aSFParts(2))) > 0 Then
            'at System.Deployment.Application.ApplicationIdentity..ctor(String identity)

            myStrBuilder.Append(" in ")
            myStrBuilder.Append(Path.GetFileName(myStackFrame.GetFileName))
            myStrBuilder.Append(", Line=")
            myStrBuilder.Append(myStackFrame.GetFileLineNumber)
         End If
         myStackFrame = Nothing
      Next

      Dim result As String = myStrBuilder.ToString
      StackTrace = result
   End Function

   ''' <summary>
   ''' Parses only the first remaining frame the same way as StackTrace: returns the method name, or
   ''' "Method in File, Line=N" when NeedFileInfo is set and location text exists, and an empty
   ''' string when that line has no method token.
   ''' </summary>
   Public Shared Function StackFrame(ByVal NeedFileInfo As Boolean,
                                     Optional SkipFrames As Integer = 1) As String

      Dim myStackTrace As New System.Diagnostics.StackTrace(SkipFrames, NeedFileInfo)
      ' The split limit of 2 separates just the first line from the rest, which is never examined.
      Dim sFilteredStackTrace() As String = Split(MELRADEX_RemoveStringsInParens(myStackTrace.ToString), System.Environment.NewLine, 2)
      If sFilteredStackTrace.Length = 0 Then
         Return ""
      End If

      Dim aSFParts() As String = Split(Trim(sFilteredStackTrace(0)), " ", 3)
      If aSFParts.Length < 2 Then
         Return ""
      End If

      If NeedFileInfo AndAlso aSFParts.Length > 2 AndAlso Len(Trim(aSFParts(2))) > 0 Then
         Dim myStackFrame As System.Diagnostics.StackFrame = myStackTrace.GetFrame(0)
         Return String.Format("{0} in {1}, Line={2}",
                              aSFParts(1), Path.GetFileName(myStackFrame.GetFileName), myStackFrame.GetFileLineNumber)
      End If


      'at System.Deployment.Application.ApplicationIdentity..ctor(String identity)


      Return aSFParts(1)

   End Function
#End Region 'StackTrace()

#End Region ' Time

#Region "Utility"

   ''' <summary>
   ''' Trims the name and delegates to the StringBuilder overload, which edits the builder in place.
   ''' </summary>
   Public Function ForceValidFileName(ByVal FileName As String) As String
      Dim Result As New StringBuilder(Trim(FileName))
      Me.ForceValidFileName(Result)
      Return Result.ToString()

   End Function

   ''' <summary>
   ''' Cleans a name in place: strips leading and trailing spaces (spaces only, not tabs), then
   ''' turns every character Path.GetInvalidFileNameChars reports into an underscore, so " a:b?.txt
   ''' " becomes "a_b_.txt".
   ''' </summary>
   Public Sub ForceValidFileName(ByVal FileName As System.Text.StringBuilder)
      With FileName
         While .Length > 0 AndAlso .Chars(0) = " "c
            .Remove(0, 1)
         End While

         While .Length > 0 AndAlso .Chars(.Length - 1) = " "c
            .Remove(.Length - 1, 1)
         End While

         If .Length > 0 Then
            For Each InvalidChar As Char In System.IO.Path.GetInvalidFileNameChars()
               .Replace(InvalidChar, "_"c)
            Next

            ' The double quote, tabs and line breaks become underscores, U+2018, U+2019, U+0093
            ' and U+0094 become an apostrophe, and each ellipsis character becomes three dots,
            ' lengthening the name by two per occurrence.
            .Replace(""""c, "_"c)
            .Replace(ChrW(&H2018), "'"c)
            .Replace(ChrW(&H2019), "'"c)
            .Replace(ChrW(&H93), "'"c)
            .Replace(ChrW(&H94), "'"c)
            .Replace(System.Environment.NewLine, "_")
            .Replace(ControlChars.Tab, "_"c)
            .Replace(ControlChars.Cr, "_"c)
            .Replace(ControlChars.Lf, "_"c)
            .Replace("…", "...")
         End If
      End With

   End Sub   'ForceValidFileName()

   ''' <summary>
   ''' Compares string arrays element by element with ComparisonType; Nothing and an empty array
   ''' count as equal and different lengths never match; elements of Array1 must not be Nothing,
   ''' since Equals is called on them; {"a"} and {"A"} match under OrdinalIgnoreCase but not under
   ''' the default Ordinal.
   ''' </summary>
   Public Shared Function StringArraysMatch(ByVal Array1() As String,
                                            ByVal Array2() As String,
                                            Optional ComparisonType As System.StringComparison = StringComparison.Ordinal) As Boolean
      Dim MatchArray As Boolean

      If Array1 Is Nothing Then
         MatchArray = Array2 Is Nothing OrElse Array2.Length = 0
      ElseIf Array2 Is Nothing Then
         MatchArray = Array1.Length = 0
      ElseIf Array1.Length <> Array2.Length Then
         MatchArray = False
      Else
         MatchArray = True
         ' Arrays longer than EVENTLOG_AUDIT_FAILURE are checked with Parallel.For, which visits
         ' every element without stopping at the first mismatch; a mismatch only ever sets
         ' MatchArray to False.
         If Array1.Length > EVENTLOG_AUDIT_FAILURE Then
            Parallel.For(0, Array1.Length,
                         Sub(idx As Integer)
                            If Not Array1(idx).Equals(Array2(idx), ComparisonType) Then MatchArray = False
                         End Sub)
         Else
            ' The sequential path stops at the first mismatch.
            For idx As Integer = 0 To Array1.Length - 1
               If Not Array1(idx).Equals(Array2(idx), ComparisonType) Then
                  MatchArray = False
                  Exit For
               End If
            Next
         End If 'If Array1.Length
      End If
      Return MatchArray

   End Function

#End Region 'Utility

#Region "Product Version Info"

   ''' <summary>
   ''' Reads the file version of the assembly that called this method, not of the assembly holding
   ''' MELRADEXCommon, through that assembly's file Location.
   ''' </summary>
   Public Shared Function MELRADEX_AssemblyFileVersion() As String
      Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly.Location).FileVersion

   End Function

   ''' <summary>
   ''' Returns the product version string of the calling assembly, read the same way.
   ''' </summary>
   Public Shared Function MELRADEX_ProductVersion() As String
      Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly.Location).ProductVersion
   End Function

#End Region 'Assembly Product Version

   ''' <summary>
   ''' Turns a dotted version into four bytes; parts past the fourth are ignored and a part that is
   ''' not a number from 0 to 255 leaves 0, because Byte.TryParse writes 0 on failure;
   ''' "10.2.300.x.5" gives {10, 2, 0, 0}, and Nothing gives all zeros.
   ''' </summary>
   Public Function ParseVersionString(ByVal VersionString As String) As Byte()
      Dim aVersionInfo() As String
      Dim VersionArray(3) As Byte

      If VersionString IsNot Nothing Then
         aVersionInfo = VersionString.Split(New Char() {"."c})

         For i As Integer = 0 To UBound(aVersionInfo)
            If i > 3 Then Exit For
            Byte.TryParse(aVersionInfo(i), VersionArray(i))
         Next
      End If
      Return VersionArray

   End Function

   Public Function BytesToInt(ByVal bytes As Byte()) As Integer
      ' If the system architecture is little-endian (that is, little end first), 
      ' reverse the byte array. 
      If BitConverter.IsLittleEndian Then Array.Reverse(bytes)
      Dim i As Integer = BitConverter.ToInt32(bytes, 0)
      Return i
   End Function

   ''' <summary>
   ''' Keeps trying for up to 15 seconds, measured in UTC; after a successful Delete it polls every
   ''' 250 ms until the file is gone, since a delete can stay pending while other handles are open,
   ''' and returns quietly if the deadline passes first; IOException is retried every 250 ms until
   ''' the deadline, then rethrown, while other exceptions propagate at once.
   ''' </summary>
   Public Shared Sub DeleteFileIfExists(ByVal Path As String)
      Dim EndBefore As Date = DateTime.UtcNow.AddSeconds(15)

      While File.Exists(Path)
         Try
            File.Delete(Path)

            While File.Exists(Path)
               If DateTime.UtcNow > EndBefore Then
                  Exit Sub
               End If
               System.Threading.Thread.Sleep(250)
            End While
         Catch exIO As IOException
            If DateTime.UtcNow > EndBefore Then
               Throw
            End If
            System.Threading.Thread.Sleep(250)
         End Try
      End While
   End Sub 'DeleteFileIfExists

   ''' <summary>
   ''' Logs the move when logging is active, then retries File.Move every 250 ms for up to 15
   ''' seconds while it throws IOException, rethrowing after the deadline; since File.Move also
   ''' throws IOException when DestFileName exists, an existing destination is retried the full 15
   ''' seconds, and other exceptions are not retried.
   ''' </summary>
   Public Sub MoveFileWithRetry(ByVal SourceFileName As String,
                                ByVal DestFileName As String)
      Dim EndBefore As Date = DateTime.UtcNow.AddSeconds(15)

      If cMELRADEXLog.LogIsActive Then
         cMELRADEXLog.InsertMsg(String.Format("Moving '{0}' to '{1}'",
                                         SourceFileName, DestFileName), True, True)
      End If

      Do

         Try
            Call File.Move(SourceFileName, DestFileName)
            Exit Do
         Catch exio As IOException
            If DateTime.UtcNow > EndBefore Then
               Throw
            End If
            System.Threading.Thread.Sleep(250)
         End Try

      Loop

   End Sub 'MoveFileWithRetry

#Region "IDisposable Support"

   ''' <summary>
   ''' Treats Nothing as empty, trims the ends and collapses each run of spaces to one; only U+0020
   ''' is collapsed, so inner tabs survive; "  a   b  " becomes "a b", and the rebuild runs only
   ''' when a double space is present.
   ''' </summary>
   Public Function SingleSpaceBetweenWords(ByVal SourceText As String) As String
      SingleSpaceBetweenWords = If(SourceText, "").Trim

      If SingleSpaceBetweenWords.Contains("  ") Then
         Dim Result As New StringBuilder(SingleSpaceBetweenWords.Length)
         Dim LastIsSpace As Boolean
         For i As Integer = 0 To SingleSpaceBetweenWords.Length - 1
            If SingleSpaceBetweenWords.Substring(i, 1) = " " Then
               If LastIsSpace Then
                  Continue For
               Else
                  LastIsSpace = True
               End If
            Else
               LastIsSpace = False
            End If
            Result.Append(SingleSpaceBetweenWords.Substring(i, 1))
         Next
         SingleSpaceBetweenWords = Result.ToString
      End If

   End Function

   ''' <summary>
   ''' Dumps one task log per pass: each pass takes m_ThreadListLock, walks to the first task id not
   ''' yet in NotifyDeveloper, records it whether or not its log is active, and stops at an active
   ''' log; the dump runs after the lock is released, so the map may change between passes, and the
   ''' loop ends on a pass that finds no unseen task with an active log.
   ''' </summary>
   Public Sub DumpWrapTracesForAllTasks()
      Dim NotifyDeveloper As New HashSet(Of String)

      Do
         Dim NotifyDeveloperLog As MELRADEXLog = Nothing
         SyncLock m_ThreadListLock
            For Each Task As KeyValuePair(Of String, TaskLogStatus) In m_TaskLogs
               If Not NotifyDeveloper.Contains(Task.Key) Then
                  NotifyDeveloper.Add(Task.Key)
                  If Task.Value.cMELRADEXLog IsNot Nothing AndAlso Task.Value.cMELRADEXLog.LogIsActive Then
                     NotifyDeveloperLog = Task.Value.cMELRADEXLog
                     Exit For
                  End If
               End If
            Next
         End SyncLock
         If NotifyDeveloperLog Is Nothing Then Exit Do
         NotifyDeveloperLog.DumpWrapTrace(False)
      Loop

   End Sub

#End Region 'IDisposable Support

End Class 'MELRADEXCommon
