Imports System.IO
Imports System.Threading
Imports DorleTra
Imports Xunit

Public Class DorleTraTests
  Private Shared ReadOnly Common As MELRADEXCommon = TestCommon.Instance

  <Fact>
  Public Sub ProgramContextNamesProductAndFolders()
    ' StartsWith shows that the versioned folder lies inside the shared data folder; the folder
    ' keeps a trailing backslash, while the registry key does not.
    Assert.StartsWith(Common.SharedDataFolder, Common.SharedDataFolderForProductVersion)
    Assert.EndsWith("\BackEndTests1\", Common.SharedDataFolderForProductVersion)
    Assert.EndsWith("\BackEndTests1", Common.ProductRegBaseKeyWithVer)
  End Sub

  <Fact>
  Public Sub RoutineTraceFollowsPushAndPop()
    ' Push returns the depth after the push. With n entries before, Outer is n+1; the two pushes
    ' leave n+2, which is Outer+1, and popping both leaves n, which is Outer-1.
    Dim Outer As Integer = Common.MELRADEX_RoutinePush("Tests.Outer", 0)
    Dim Inner As Integer = Common.MELRADEX_RoutinePush("Tests.Inner", 0)
    Assert.Equal(Outer + 1, Common.MELRADEX_StackEntries)
    Assert.Contains("Tests.Inner", Common.MELRADEX_DumpRoutineTrace())
    ' Pops go in reverse order of the pushes, each given the value its own push returned.
    Common.MELRADEX_RoutinePop(Inner)
    Common.MELRADEX_RoutinePop(Outer)
    Assert.Equal(Outer - 1, Common.MELRADEX_StackEntries)
  End Sub

  ''' <summary>
  ''' Each exception type, attached without an explicit number, gets its own fixed error number;
  ''' these five pairs are the ones checked.
  ''' </summary>
  <Theory>
  <InlineData(GetType(ArgumentNullException), 1029)>
  <InlineData(GetType(ArgumentException), 1028)>
  <InlineData(GetType(DivideByZeroException), 1036)>
  <InlineData(GetType(ApplicationException), 1027)>
  <InlineData(GetType(Data.RowNotInTableException), 1059)>
  Public Sub SavedErrorNumbersFollowTheExceptionType(ExceptionType As Type, Number As Integer)
    ' Clearing first means the number read back comes from this attach, not from an earlier test
    ' on the shared instance.
    Common.MELRADEX_ErrClear()
    Common.MELRADEX_ErrAttach(Exception:=CType(Activator.CreateInstance(ExceptionType), Exception))
    Assert.Equal(Number, Common.MELRADEX_ThreadException.ErrNumber)
  End Sub

  <Fact>
  Public Sub SavedErrorIsRaisedAndCrossesTheWire()
    Common.MELRADEX_ErrClear()
    Common.MELRADEX_ErrAttach(1234, "disk full", EventSeverity:=MELRADEXCommon.EventSeverity.Event_JobFail)
    Dim Raised As MELRADEXException = Assert.Throws(Of MELRADEXException)(Sub() Common.MELRADEX_ErrRaise())
    ' MELRADEXExceptionData is the form the services return, so rebuilding from it shows the
    ' number, severity and text survive the trip.
    Dim Rebuilt As MELRADEXException = New MELRADEXExceptionData(Raised).CreateMELRADEXException(Common)
    Assert.Equal(1234, Rebuilt.ErrNumber)
    Assert.Equal(MELRADEXCommon.EventSeverity.Event_JobFail, Rebuilt.EventSeverity)
    Assert.Contains("disk full", Rebuilt.Message)
  End Sub

  ''' <summary>
  ''' Runs the given writes against a log in a new Guid-named temp folder and returns the text of
  ''' every file found there, so no test depends on the log's file name or on how many files it
  ''' makes.
  ''' </summary>
  Private Shared Function LogText(Write As Action(Of MELRADEXLog)) As String
    Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & Path.DirectorySeparatorChar
    Using Log As New MELRADEXLog(Common, Folder, "Test", ".log")
      ' The folder is created after the log object exists but before anything is written.
      Directory.CreateDirectory(Folder)
      Write(Log)
      ' LogStop runs inside the Using, and the files are read only after the log is disposed.
      Log.LogStop()
    End Using
    Return String.Concat(Directory.GetFiles(Folder).Select(Function(F) File.ReadAllText(F)))
  End Function

  <Fact>
  Public Sub LogFileHoldsTheTrace()
    Dim Text As String = LogText(Sub(Log)
                                   Log.LogStart()
                                   Log.InsertMsg("first line", True, True)
                                 End Sub)
    ' LogStart with no arguments writes a header, seen here as 'TraceLog for BackEndTests'.
    Assert.Contains("TraceLog for BackEndTests", Text)
    Assert.Contains("first line", Text)
  End Sub

  <Fact>
  Public Sub LogStartWithoutInfoLinesWritesNoHeader()
    Dim Text As String = LogText(Sub(Log)
                                   ' With False as the first argument no header is written, while
                                   ' the plain line must still reach the file after DumpWrapTrace.
                                   Log.LogStart(False, 10)
                                   Log.InsertMsg("plain line", True, True)
                                   Log.DumpWrapTrace()
                                 End Sub)
    Assert.Contains("plain line", Text)
    Assert.DoesNotContain("TraceLog for", Text)
  End Sub

  <Fact>
  Public Sub SessionOfOneBlankKeepsTheMessage()
    Dim Text As String = LogText(Sub(Log)
                                   Log.LogStart()
                                   ' A session id of one blank must not hide the message; the id
                                   ' is then set back to empty, because Common is shared with the
                                   ' other tests.
                                   Common.ThreadSessionId = " "
                                   Log.InsertMsg("session line", True, True)
                                   Common.ThreadSessionId = ""
                                 End Sub)
    Assert.Contains("session line", Text)
  End Sub

  <Fact>
  Public Sub MessageTextsStayAbsentWithoutError()
    Common.MELRADEX_ErrClear()
    ' With the message texts absent, the description falls back to an 'Undefined Msg: ' text, and
    ' the ErrNumber check shows that this leaves no saved error.
    Assert.StartsWith("Undefined Msg: ", Common.MELRADEX_DescribeEstimate(TimeSpan.FromHours(3)))
    Assert.Equal(0, Common.MELRADEX_ThreadException.ErrNumber)
  End Sub

  <Fact>
  Public Sub ByteCountsAndDurationsConvert()
    Dim Bytes As Long
    ' 1.5 MB is 1.5 × 1048576 = 1572864 bytes, so MB counts by 1024 × 1024.
    Assert.True(Common.MELRADEX_StringToByteCount("1.5 MB", Bytes))
    Assert.Equal(1572864L, Bytes)
    ' Five times ONEGIG shows as '5.0GB': one decimal and no space before the unit.
    Assert.Equal("5.0GB", Common.MELRADEX_ByteCountToString(5L * MELRADEXCommon.ONEGIG))
    ' 3725 seconds is 1 hour (3600), 2 minutes (120) and 5 seconds; only the start of the text is
    ' checked.
    Assert.StartsWith("1 hour, 2 minutes, 5", MELRADEXCommon.TimeSpanDisplay(TimeSpan.FromSeconds(3725), True))
    ' With all 32 bits set, the text reads as the signed value -1.
    Assert.Equal(-1, Common.MELRADEX_HexToInteger("FFFFFFFF"))
    ' 90061 seconds is 1 day (86400) plus 3661 seconds, or 1 h 1 min 1 s; True puts the day field
    ' in front.
    Assert.Equal("1:01:01:01", Common.MELRADEX_FormatDuration(90061, True))
    ' 119.6 seconds rounds to 120, shown as 0:02:00.
    Assert.Equal("0:02:00", Common.MELRADEX_FormatDuration(119.6))
    ' A negative digit count rounds to the left of the point: 1234 to hundreds gives 1200.
    Assert.Equal(1200D, Common.MELRADEX_Round(1234D, -2))
  End Sub

  <Fact>
  Public Sub PathsSplitIntoFolderFileAndExtension()
    Assert.Equal("C:\dir", Common.MELRADEX_GetDirFromPath("C:\dir\f.txt"))
    Assert.Equal("f.txt", Common.MELRADEX_GetFileFromPath("C:\dir\f.txt"))
    Assert.Equal("txt", Common.MELRADEX_GetExtFromFile("f.txt"))
    Assert.Equal("C:\dir\", Common.MELRADEX_BackslashAtEnd("C:\dir"))
  End Sub

  <Fact>
  Public Sub SleepsAndWaitsLastTheirTime()
    ' The sleep of 60 must measure between 50 and 5000 on the timer, which leaves room for coarse
    ' ticks and a slow machine.
    Dim Start As Double = Common.MELRADEX_TimerValue()
    Common.MELRADEX_Sleep(60)
    Assert.InRange(Common.MELRADEX_TimerValue() - Start, 50.0, 5000.0)
    ' An event already set gives True, while one never set gives False once the wait of 100 runs
    ' out.
    Assert.True(MELRADEXCommon.EnabledEventWait(New ManualResetEvent(True), 1000))
    Assert.False(MELRADEXCommon.EnabledEventWait(New ManualResetEvent(False), 100, 20))
    Dim SetLater As New ManualResetEvent(False)
    ' The event is set 200 ms later from a task, so the call with default arguments must wait for
    ' it and return True.
    Threading.Tasks.Task.Delay(200).ContinueWith(Sub(T) SetLater.Set())
    Assert.True(MELRADEXCommon.EnabledEventWait(SetLater))
  End Sub

  <Fact>
  Public Sub FilesAreReplacedCountedAndDeleted()
    Dim Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Dim Target As String = Path.Combine(Folder, "a.txt")
    Common.ReplaceFileContents(Target, "12345")
    Assert.Equal("12345", File.ReadAllText(Target))
    ' ChrW(&HD800) is a lone high surrogate, not valid text by itself, so the write is expected to
    ' throw; the contents are written again afterwards to keep the byte count known.
    Assert.ThrowsAny(Of Exception)(Sub() Common.ReplaceFileContents(Target, ChrW(&HD800)))
    Common.ReplaceFileContents(Target, "12345")
    ' Five bytes for five ASCII digits means no byte order mark was written and the folder holds
    ' only this file.
    Assert.Equal(5L, Common.MELRADEX_BytesInFolder(Folder))
    Common.MoveFileWithRetry(Target, Path.Combine(Folder, "b.txt"))
    MELRADEXCommon.DeleteFileIfExists(Path.Combine(Folder, "b.txt"))
    ' After the move to b.txt and its deletion, no file is left in the folder.
    Assert.Empty(Directory.GetFiles(Folder))
  End Sub

  <Fact>
  Public Sub MachineFactsComeFromThisMachine()
    Assert.Equal(Environment.MachineName, MachineName.LocalMachine.ComputerName)
    Assert.Contains(Environment.MachineName, MELRADEXCommon.UserAndMachineNames)
    Assert.False(Common.Is_x64)
    Assert.False(String.IsNullOrEmpty(Common.OperatingSystemName))
  End Sub

  <Fact>
  Public Sub MessageBoxWithoutUserInterfaceAnswersTheDefaultAndLogsItsSeverity()
    ' The new Guid in the prompt lets this call's event log entry be told apart from earlier ones.
    Dim Prompt As String = "question " & Guid.NewGuid().ToString()
    ' Without a user interface, the call returns the default given as its last argument, here
    ' Retry.
    Assert.Equal(MsgBoxResult.Retry, Common.MELRADEXMsgBox(Prompt, MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation, "", MsgBoxResult.Retry))
    Using Events As New EventLog("Application")
      Dim Entry As EventLogEntry = Events.Entries.Cast(Of EventLogEntry)().Last(Function(E) E.Message.Contains(Prompt))
      ' Exclamation style is logged as a Warning, and the message starts with the program name, a
      ' colon and the prompt.
      Assert.Equal(EventLogEntryType.Warning, Entry.EntryType)
      Assert.StartsWith(Common.MELRADEX_ProgramName & ": " & Prompt, Entry.Message)
    End Using
  End Sub

  <Fact>
  Public Sub TracedMemoryIsVerifiedFreedAndItsOverrunReported()
    ' The separate instance runs in debug mode; the suffix check below shows that its allocations
    ' carry guard bytes past the requested size.
    Dim Traced As New MELRADEXCommon("TracedMemory", MELRADEXCommon.ProductIds.None, "1.0", "1.0.0.0", False, MELRADEXCommon.MELRADEXProgramIds.Miscellaneous)
    Traced.DebugMode = True
    Dim Buffer As IntPtr = Traced.MELRADEX_MemoryAllocate(8)
    Traced.MELRADEX_MemoryVerify(Buffer)
    ' Offset 8 is the first byte past the 8 requested, inside the suffix; flipping its lowest bit
    ' makes MemoryVerify fail with 'Memory suffix is corrupted'.
    Dim Kept As Byte = Runtime.InteropServices.Marshal.ReadByte(Buffer, 8)
    Runtime.InteropServices.Marshal.WriteByte(Buffer, 8, Kept Xor CByte(1))
    Assert.StartsWith("Memory suffix is corrupted", Assert.Throws(Of ApplicationException)(Sub() Traced.MELRADEX_MemoryVerify(Buffer)).Message)
    ' The byte is restored, so MemoryFree sees an intact suffix.
    Runtime.InteropServices.Marshal.WriteByte(Buffer, 8, Kept)
    Traced.MELRADEX_MemoryFree(Buffer)
    ' Buffer is a local, so MemoryFree can only zero it through a ByRef parameter; the assert
    ' shows that it does.
    Assert.Equal(IntPtr.Zero, Buffer)
  End Sub
End Class

Public Class PelneVexTests
  <Fact>
  Public Sub KeyShowsItsHubAndRecordNumber()
    ' The hub id sits from bit 48 up: (3 << 48) + 1234567 shows as '[3]' followed by 1234567 with
    ' group separators, as 'n0' formats it in the current culture.
    Assert.Equal("[3]" & 1234567L.ToString("n0"), PelneVex.MELRADEXEnums.DisplayKeyWithHubId((3L << 48) + 1234567))
  End Sub
End Class
