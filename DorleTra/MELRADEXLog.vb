Imports System.Threading
Imports System.ServiceModel
Imports System.Text
Imports System.IO

''' <summary>
''' Provides logging and tracing services for applications.
''' </summary>
''' <remarks>
''' Support is provided to write to a log file, which may be enabled and disabled as needed.<br/>
''' Text is kept in memory in a wrap trace when a log file is not open.
''' </remarks>
Public Class MELRADEXLog
  Implements IDisposable
  Private Const ModuleName As String = "MELRADEXLog"

  Private m_cMELRADEX As MELRADEXCommon            ' Base methods
  Private m_LogFolder As String = ""     ' User or session specified folder to contain logs 
  Private m_LogFileNamePrefix As String ' File name before time stamp
  Private m_LogFileNameExtension As String ' Extension after timestamp
  Private m_LogFullPath As String         ' Placeholder for next or present log file to use
  Private m_LogWriter As LogWriter        ' Open log file being used
  Private m_LogLock As Mutex = New Mutex(False) ' Mutex to save log file from multiple threads
  Private m_IncludeTimeStamp As Boolean  ' True to write a time stamp with each line
  Private m_IncludeDurations As Boolean  ' True to use one line per event and to display duration of prior line
  Private m_LogFileSize As Decimal       ' Running total of size of the log file
  Private Const m_MaxLogFileSize As Decimal = 100 * 1024 * 1024    ' Max size before splitting log file (decimal constant allows 128 bits so no overflow)
  Private m_TraceMemory As Boolean
  Private m_WrapTrace() As String        ' Wrap trace holding lines when log not active
  Private m_WrapTraceStart As Integer    ' Start of wrap trace elements. = next when buffer is full
  Private m_WrapTraceNext As Integer = -1 ' Next entry in m_WrapTrace() to use when log not open. -1 means wrap trace is disabled
  Private m_GenerateInfoLines As Boolean = True  ' TRUE to insert blank lines indenting data so it is clear a new entry has been made and that includes time and thread info
  Private m_LastDateDisplayed As DateTime ' Last date displayed in the log file
  Private m_NumWrapTraces As Integer       ' Count of how any times the wrap trace has been displayed
  Private m_ThreadLogging As Dictionary(Of Integer, Boolean) = Nothing ' List of thread IDs with flag if trace is being actively written by that thread
  Private m_ThreadLoggingLock As New Object ' Thread lock for the flag area

  Private m_ThreadOptionList As New Dictionary(Of Integer, ThreadOptions) ' List of buffered lines to delay the output until later

  ''' <summary>
  ''' One per managed thread id. It holds the lines waiting to be written and the last time used to
  ''' measure durations.
  ''' </summary>
  Private Class ThreadOptions
    Public ThreadBufferedLines As Queue(Of String)
    Public ThreadBufferedLinesMax As Integer
    Public LastTimeStamp As Double
  End Class

''' <summary>Dir to place logs by default. First usage sets the initial value.</summary>
''' <remarks>All logs start in the same folder</remarks>
  Private Shared s_DefaultLogFolder As String

  ''' <summary>GUID associated with this class</summary>
  Friend ReadOnly Property ClassGuid() As Guid = Guid.NewGuid
#Region "Properties--------------------------------------------------------------------------------"
  ''' <summary>TRUE causes each log output to add a count of how many Window handles are in use</summary>
  Public Shared Property LogHandleCount As Boolean

  ''' <summary>Default detail level if none is specified for an entry</summary>
  ''' <remarks>There is no functional difference based on this value; it is entirely up to you to use the value</remarks>
  Public Property DetailLevel() As Integer

  ''' <summary>True causes file names to begin with the date such as 151127 where yy then MM then dd format </summary>
  ''' <remarks>False causes the name to end with the YYMMDD HHMMSS</remarks>
  Public Property StartFileNameWithDate() As Boolean = True

  ''' <summary>Get default (application) folder for all logs. Set new default and close any current log file</summary>
  ''' <value>Dir to place application logs.</value>
  ''' <remarks>Folder using the logfolder name</remarks>
  Public Property LogFolder() As String
    Get
      ' A stored "\" reads as empty, so OpenLogFile replaces it with the product folder.
      If m_LogFolder = "\" Then Return ""
      Return m_LogFolder
    End Get
    Set(ByVal Value As String)
      Dim S As String

      S = Trim(Value)
      If Len(S) > 0 Then
        S = m_cMELRADEX.MELRADEX_BackslashAtEnd(S, "\")
        ' The first non-empty folder set by any instance becomes the default for instances built
        ' without a folder.
        If Len(MELRADEXLog.s_DefaultLogFolder) = 0 Then MELRADEXLog.s_DefaultLogFolder = S ' First time set this app-wide
      End If

      If S = m_LogFolder Then Return ' No change so no reason to take any action

      ' The message before LogStop goes to the old file and the one after LogStart goes to the new
      ' one. LogStart(True, True) turns timestamps, durations and info lines back on.
      If LogIsOpen() Then
        ' When a trace is open, close the current trace if opened to a different name, 
        InsertMsg("Closing trace to change to new trace folder: " & S)
        LogStop()
        Dim Old = m_LogFolder
        m_LogFolder = S
        LogStart(True, True)
        InsertMsg("Trace folder changed from: " & Old)
      Else
        m_LogFolder = S
      End If
    End Set
  End Property

  ''' <summary>The filename will start with this text, then the date (YYMMDD) and time (HHMMSS)</summary>
  ''' <value>Filename prefix</value>
  Public Property LogFileNamePrefix() As String
    Get
      Return m_LogFileNamePrefix
    End Get
    Set(ByVal Value As String)
      m_LogFileNamePrefix = m_cMELRADEX.ForceValidFileName(Value)
    End Set
  End Property

  Public Property LogFileNameExtension() As String
    Get
      Return m_LogFileNameExtension
    End Get
    Set(ByVal Value As String)
      m_LogFileNameExtension = m_cMELRADEX.ForceValidFileName(Value)
      ' "log" is stored as ".log", so the name always has exactly one dot before the extension.
      If Not m_LogFileNameExtension.StartsWith(".") Then
        m_LogFileNameExtension = "." & m_LogFileNameExtension
      End If
    End Set
  End Property

  Public ReadOnly Property LogIsActive() As Boolean
    Get
      ' Active means a file is open or the wrap buffer is set up. m_WrapTraceNext of -1 means no
      ' buffer.
      Return (m_LogWriter IsNot Nothing) OrElse (m_WrapTraceNext >= 0)
    End Get
  End Property

#End Region

#Region "Public Methods----------------------------------------------------------------------------"
  ''' <summary>
  ''' Starts logging (appending to an existing log) or resuming logging
  ''' </summary>
  ''' <param name="GenerateInfoLines">[optional--default=True] True to generate information lines in the text and time stamp file</param>
  ''' <param name="WrapTraceSize">Number of buffer lines to save when logging is not turned on or a log is not active yet</param>
  ''' <returns>True if successful. False if not.</returns>
  Public Function LogStart(ByVal GenerateInfoLines As Boolean, ByVal WrapTraceSize As Integer) As Boolean
    Return LogStart(False, False, GenerateInfoLines, WrapTraceSize)
  End Function
  ''' <summary>
  ''' Starts logging (appending to an existing log) or resuming logging
  ''' </summary>
  ''' <param name="IncludeTimeStamp">TRUE to include a time and date for each line; False to only have trace when needed</param>
  ''' <param name="IncludeDurations">TRUE to include durations on separate lines</param>
  ''' <param name="WrapTraceSize">Number of buffer lines to save when logging is not turned on or a log is not active yet</param>
  ''' <returns>True if successful. False if not.</returns>
  ''' <remarks>Typically used by the application to start traces when desired. When user clicks on the trace option, the log continues from that point on.
  ''' The objects keep track if they are being traced so traces started after the trace is started are still traced.</remarks>
  Public Function LogStart(Optional IncludeTimeStamp As Boolean = True, Optional IncludeDurations As Boolean = True, Optional WrapTraceSize As Integer = 0) As Boolean
    Return LogStart(IncludeTimeStamp, IncludeDurations, True, WrapTraceSize)
  End Function

  ''' <summary>
  ''' Starts logging (appending to an existing log) or resuming logging
  ''' </summary>
  ''' <param name="IncludeTimeStamp">TRUE to include a time and date for each line; False to only have trace when needed</param>
  ''' <param name="IncludeDurations">TRUE to include durations on separate lines</param>
  ''' <param name="GenerateInfoLines">[optional--default=True] True to generate information lines in the text and time stamp file</param>
  ''' <param name="WrapTraceSize">Number of buffer lines to save when logging is not turned on or a log is not active yet</param>
  ''' <returns>True if successful. False if not.</returns>
  ''' <remarks>Typically used by the application to start traces when desired. When user clicks on the trace option, the log continues from that point on.
  ''' The objects keep track if they are being traced so traces started after the trace is started are still traced.</remarks>
  Public Function LogStart(ByVal IncludeTimeStamp As Boolean, ByVal IncludeDurations As Boolean, ByVal GenerateInfoLines As Boolean, ByVal WrapTraceSize As Integer) As Boolean
    Dim Successful As Boolean = False
    Try
      ' System.Threading.Mutex can be re-entered by the thread that owns it. The nested WaitOne
      ' calls in OpenLogFile, DumpWrapTrace and InsertMsg do not deadlock, but each WaitOne needs
      ' its own ReleaseMutex.
      m_LogLock.WaitOne()

      ' If a file is already open, the timestamp, duration and info-line options passed here are
      ' ignored.
      If m_LogWriter IsNot Nothing Then
        Successful = True
        Exit Try
      End If

      ' If function not already active, start logging
      ' Note the time stamp information at the same time
      m_IncludeTimeStamp = IncludeTimeStamp : m_IncludeDurations = IncludeDurations
      m_GenerateInfoLines = GenerateInfoLines

      ' If called to wrap trace and not immediately start logging, set up for that
      If WrapTraceSize > 0 Then
        ' Only an inactive wrap trace is set up, so a second call with a different size keeps the
        ' existing buffer and its lines.
        If m_WrapTraceNext = -1 Then
          ' The array gets WrapTraceSize slots, but one slot always stays empty so that start =
          ' next can mean "empty". WrapTraceSize = 5 gives indices 0..4 and holds at most 4 lines.
          ReDim m_WrapTrace(WrapTraceSize - 1)
          m_WrapTraceStart = 0
          m_WrapTraceNext = 0
        End If
      ElseIf LogIsActive Then ' already logging or if wrap trace, need to give a trace header and separator line
        DumpWrapTrace(True)
      Else
        OpenLogFile()
      End If
      Successful = True  ' Done
    Catch Ex As Exception
      Try
        LogStop()
        m_cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4107), m_LogFullPath) & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(Ex), MsgBoxStyle.Critical, "", MsgBoxResult.Cancel)
      Catch Ex2 As Exception

      End Try
    Finally
      m_LogLock.ReleaseMutex()
    End Try
    Return Successful
  End Function

  ''' <summary>
  ''' Start the logging to the file
  ''' </summary>
  Private Sub OpenLogFile()
    Try
      m_LogLock.WaitOne()

      If m_LogWriter IsNot Nothing Then Exit Try ' No change of status if already logging to file 

      ' Write information about this trace to the log file, and if not, then its for first time
      ' Note the time stamp information at the same time

      ' Make sure directory exists and continue even if error trying to make log others will not generate trace
      ' even if the one called from LogStart did encounter the problem
      If Len(LogFolder) = 0 Then
        If m_cMELRADEX.NoUserInterface Then
          m_LogFolder = m_cMELRADEX.SharedDataFolderForProductVersion & "Traces\"
        Else
          Dim VVersionNum As Integer
          Integer.TryParse(m_cMELRADEX.ProductVersion.Split("."c)(0), VVersionNum) 'maj.min.bld.aaa = split at .; item 0= maj
          If VVersionNum = 0 Then
            m_LogFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & m_cMELRADEX.BaseFolderForProduct & "\Traces\"
          Else
            m_LogFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & m_cMELRADEX.BaseFolderForProduct & VVersionNum.ToString & "\Traces\"
          End If
        End If
      End If
      If Not System.IO.Directory.Exists(m_LogFolder) Then
        Try
          System.IO.Directory.CreateDirectory(m_LogFolder)
        Catch ex As Exception
          ' Backup path using generic destination if already have a double-check system for primary collection which cannot be written to
          m_LogFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & m_cMELRADEX.BaseFolderForProduct & "\Traces\"
          If Not System.IO.Directory.Exists(m_LogFolder) Then
            System.IO.Directory.CreateDirectory(m_LogFolder)
          End If
        End Try
      End If
      Dim Suffix As String = m_LogFileNamePrefix
      ' The machine name is added once. A prefix already ending with the upper-case name is left
      ' alone.
      If Not Suffix.EndsWith(MachineName.LocalMachine.ComputerNameUpper) Then Suffix = Suffix & " " & MachineName.LocalMachine.ComputerName

      Dim BaseName As String
      If Me.StartFileNameWithDate Then
        ' A name like "yyMMdd HHmmss prefix machine" plus the extension. If that exists, "-1",
        ' "-2" and so on are added before the extension until the name is free.
        BaseName = String.Format("{0}{1:yyMMdd HHmmss} {2}", m_LogFolder, Now, Suffix)
        m_LogFullPath = BaseName & m_LogFileNameExtension
        Dim NamePart As Integer = 0
        While File.Exists(m_LogFullPath)
          NamePart += 1
          m_LogFullPath = BaseName & "-" & NamePart.ToString & m_LogFileNameExtension
        End While
      Else
        BaseName = String.Format("{0}{1} {2:yyMMdd HHmmss}", m_LogFolder, Suffix, Now)
        m_LogFullPath = BaseName & m_LogFileNameExtension
        Dim NamePart As Integer = 0
        While File.Exists(m_LogFullPath)
          NamePart += 1
          m_LogFullPath = BaseName & "-" & NamePart.ToString & m_LogFileNameExtension
        End While
      End If
      m_LogWriter = New LogWriter(m_LogFullPath)
      m_LogFileSize = 0D
      ' Only write start-of-log information if GenerateInfoLines= True
      If m_GenerateInfoLines Then
        m_LogWriter.WriteLine(Environment.NewLine & String.Format("TraceLog for {0}, {1}, Product={2} {3}", m_cMELRADEX.ProductName, m_cMELRADEX.MELRADEX_ProgramName, m_cMELRADEX.MELRADEX_ProductNameFromId(m_cMELRADEX.MELRADEX_ProductId), m_cMELRADEX.ProductVersion) & _
        ", PublishedVersion=" & m_cMELRADEX.MELRADEX_PublishedVersion & ", AssemblyVersion=" & m_cMELRADEX.AssemblyVersion & Environment.NewLine & _
        "Interactive=" & Environment.UserInteractive & _
        ", Process ID=" & MELRADEXCommon.GetCurrentProcessId & _
        ", UserId=" & Environment.UserDomainName & "\" & m_cMELRADEX.MELRADEX_GetLogonId & _
        ", Machine=" & MachineName.LocalMachineName & ", Cluster=" & MachineName.LocalMachineClusterName & Environment.NewLine & _
        "TraceFile='" & m_LogFullPath & "'" & Environment.NewLine & _
        "OS Version=" & Environment.OSVersion.VersionString & ", " & m_cMELRADEX.OperatingSystemName & ", Processor Count=" & Environment.ProcessorCount & ", x64 mode=" & m_cMELRADEX.Is_x64Mode & ", .Net Ver=" & Environment.Version.ToString & Environment.NewLine & _
        String.Format("CurrentCulture={0}, CurrentUICulture={1}, CultureName={2}, UICultureName={3}", System.Threading.Thread.CurrentThread.CurrentCulture.EnglishName, System.Threading.Thread.CurrentThread.CurrentUICulture.EnglishName, System.Threading.Thread.CurrentThread.CurrentCulture.Name, System.Threading.Thread.CurrentThread.CurrentUICulture.Name) & Environment.NewLine & _
        "CommandLine=" & Environment.CommandLine & Environment.NewLine & _
        "Local times displayed. ")
      End If
      ' A date no day can match, so the first line written to the new file begins with a date
      ' header.
      m_LastDateDisplayed = #1/1/1900#
    Catch Ex As Exception
      ' A failed open also turns off the wrap trace, so LogIsActive becomes False and later
      ' messages are dropped.
      m_WrapTraceNext = -1
      m_LogFileSize = 0D
      CloseLogFile()
      Try
        m_cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4107), m_LogFullPath) & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(Ex), MsgBoxStyle.Critical, "", MsgBoxResult.Cancel)
      Catch Ex2 As Exception

      End Try
    Finally
      m_LogLock.ReleaseMutex()
    End Try
  End Sub

  ''' <summary>
  ''' Close the log file
  ''' </summary>
  ''' <remarks>The status may already have been updated by InsertTrace when it accessed the file</remarks>
  Private Sub CloseLogFile()
    Try
      m_LogLock.WaitOne()
      If m_LogWriter IsNot Nothing Then m_LogWriter.Dispose()
    Catch Ex As Exception
    Finally
      m_LogWriter = Nothing : m_LogFileSize = 0D
      m_LogLock.ReleaseMutex()
    End Try
  End Sub

  ''' <summary>
  ''' Stop logging
  ''' </summary>
  ''' <remarks>Note the status that no logging active yet. For future log file openings, a header entry will be written</remarks>
  Public Sub LogStop()
    Try
      m_LogLock.WaitOne()
      ' Buffered lines are flushed first so they reach the file or wrap trace before it goes away.
      FlushBufferedLinesAllThreads()
      BufferedLinesMax = 0
      m_ThreadOptionList.Clear()
      m_LogFileSize = 0D

      ' Reset all trace setting if any
      If m_WrapTraceNext <> -1 Then ReDim m_WrapTrace(-1) : m_WrapTraceStart = 0 : m_WrapTraceNext = -1
      ' If logging file not active, just do the tidy-up above
      If m_LogWriter Is Nothing Then Exit Try

      If m_GenerateInfoLines Then
        ' Written through InsertMsg so it gets the normal time and indent format before the
        ' closing separator.
        InsertMsg("Log closed.")
        m_LogWriter.WriteLine(Today.ToString("d") & " " & New String("="c, 60))
      End If

      ' Now close writing to the file
      CloseLogFile()

    Catch Ex As Exception
      ' Try to reset to no logging
      CloseLogFile()
      ReDim m_WrapTrace(-1) : m_WrapTraceStart = 0 : m_WrapTraceNext = -1
    Finally
      m_LogFileSize = 0D
      m_LogLock.ReleaseMutex()
    End Try

  End Sub

  ''' <summary>
  ''' Write a string to the log file
  ''' </summary>
  ''' <param name="Message">Text to be written. Typically a line of text, which could end with CRLF, CR, or LF</param>
  ''' <param name="AutoIndent">[Optional] True adds automatic indents for nesting by method calls. False outputs
  ''' without indents</param>
  ''' <param name="AllowWrap">[Optional] TRUE (default) to allow the write to be buffered if there is no actual
  ''' open file (rather than discarded). FALSE will mean Message is discarded if there is no file.</param>
  Public Sub InsertMsg(ByVal Message As String, Optional AutoIndent As Boolean = True, Optional AllowWrap As Boolean = True)
    Dim td As ThreadOptions, PadChars As Integer, TextOffset As Integer

    ' With a file open, threads set to WriteLogForThread = False are skipped. While only the wrap
    ' buffer is active, every thread's lines are kept.
    If LogIsActive() AndAlso ((Not LogIsOpen) OrElse WriteLogForThread) Then
      Try
        ' Initialzie for this thread if not already done
        m_LogLock.WaitOne() : td = Nothing
        If Not m_ThreadOptionList.TryGetValue(Thread.CurrentThread.ManagedThreadId, td) Then
          td = New ThreadOptions
          m_ThreadOptionList.Add(Thread.CurrentThread.ManagedThreadId, td)
        End If

        ' If necessary, start a new file if the log is getting too large
        If m_LogFileSize > m_MaxLogFileSize Then
          Dim SavedBufferedLinesMax As Integer = td.ThreadBufferedLinesMax
          m_LogWriter.WriteLine("=== Splitting log due to large size ===")
          ' LogStop clears m_ThreadOptionList, so td is no longer in the list. Only its
          ' buffered-line limit is put back on it.
          LogStop()
          ' Resetting the date makes the next write put a date, thread and session header at the
          ' top of the new file.
          m_LastDateDisplayed = #1/1/1900#
          LogStart(True, True)
          td.ThreadBufferedLinesMax = SavedBufferedLinesMax
        End If

        ' On the first entry to this sub, one time only, allocate a big string buffer
        ' so growth of this is minimized later as the buffer fills
        Static StrB As New StringBuilder(8192)
        StrB.Clear()

        ' Log memory statistics
        If m_TraceMemory Then
          Static BaseManagedMem As Long, BaseWorkingSet As Long ' Managed and working set memory baseline
          ' Shifting right by 10 converts bytes to K. 40,000 bytes gives 39K.
          Dim ManagedMem = GC.GetTotalMemory(False), ManagedMemInK = (ManagedMem - BaseManagedMem) >> 10
          Dim WorkingSet = Environment.WorkingSet, WorkingSetK = (WorkingSet - BaseWorkingSet) >> 10
          ' A full K line is written only after a change of at least 32K managed or 64K working
          ' set. Smaller managed changes get the short line in bytes, and both lines reset the
          ' baseline.
          If Math.Abs(ManagedMemInK) >= 32 OrElse Math.Abs(WorkingSetK) >= 64 Then
            ' Changes of 256K or more get a blank line first so they stand out.
            If Math.Abs(ManagedMemInK) >= 256 Then StrB.Append(Environment.NewLine)
            StrB.AppendFormat("---- Managed Memory Change={0:+#,##0;(#,##0)}K, Managed Memory={1:n0}K, WorkingSet Change={2:+#,##0;(#,##0)}K, WorkingSet={3:n0}K", ManagedMemInK, ManagedMem >> 10, WorkingSetK, WorkingSet >> 10) : StrB.Append(Environment.NewLine)
            BaseManagedMem = ManagedMem : BaseWorkingSet = WorkingSet
          ElseIf ManagedMem <> BaseManagedMem Then
            StrB.AppendFormat("---- Managed Memory Change={0:+#,##0;(#,##0)}, Managed Memory={1:n0}", ManagedMem - BaseManagedMem, ManagedMem) : StrB.Append(Environment.NewLine)
            BaseManagedMem = ManagedMem : BaseWorkingSet = WorkingSet
          End If
        End If

        ' Log the handle count if display has been requested
        If LogHandleCount Then
          Static LastHandleCount As Integer
          Dim Process = System.Diagnostics.Process.GetCurrentProcess(), Cur = Process
          If Process.HandleCount <> LastHandleCount Then
            LastHandleCount = Process.HandleCount
            StrB.AppendFormat("---- HandleCount={0:n0}, Threads.Count={1:n0}", Cur.HandleCount, Cur.Threads.Count) : StrB.Append(Environment.NewLine)
          End If
          Cur = Nothing
        End If

        PadChars = 2
        ' Indent is 2 spaces plus 4 per stack entry. With 3 entries the message is padded by 14
        ' spaces.
        If AutoIndent Then PadChars = m_cMELRADEX.MELRADEX_StackEntries * 4 + PadChars
        Dim CurrentTimestamp As Double = MELRADEXCommon.HighResTimer()
        If m_IncludeTimeStamp Then
          If m_IncludeDurations Then
            ' 21 = 12 characters of HH:mm:ss.fff plus a space and an 8-wide duration. The first
            ' line's "    0.000" gives 12 + 9 = 21 as well, so message text always starts in the
            ' same column.
            TextOffset = 21
            ' A zero LastTimeStamp means this thread has no earlier line, for example after its
            ' options were cleared by a flush of all threads.
            If td.LastTimeStamp = 0 Then
              StrB.AppendFormat("{0:HH:mm:ss.fff}", Now)
              StrB.Append("    0.000") 'Append directly to avoid encoding for the value
            Else
              Dim Interval As Double = CurrentTimestamp - td.LastTimeStamp

              ' A negative interval is reported on its own line, but it is still formatted below.
              If Interval < 0 Then ' Invalid timer start time
                StrB.AppendFormat("** Unexpected timer change ** LastTime={0}, NewTime={1}", td.LastTimeStamp, CurrentTimestamp) : StrB.Append(Environment.NewLine)
              End If

              StrB.AppendFormat("{0:HH:mm:ss.fff}", Now)

              ' Format a multi-line output so the first line can be easily used for a search template
              If Interval <= 9000 Then
                StrB.AppendFormat(" {0,8:0.000}", Interval)
              Else
                Dim VTemp As TimeSpan = TimeSpan.FromMilliseconds(Interval)
                VTemp -= TimeSpan.FromMilliseconds(VTemp.Milliseconds) ' Remove all rounding to ms to allow rounding to all seconds display

                ' Do not attempt to reformat this output, it is carefully aligned to work with the millisec format
                StrB.AppendFormat(" {0,8}", VTemp.ToString)
              End If
            End If

          Else
            TextOffset = 8
            StrB.AppendFormat("{0:HH:mm:ss} ", TimeOfDay)
          End If
        End If

        ' Updated even when timestamps are off, so a later duration is measured from this line.
        td.LastTimeStamp = CurrentTimestamp

        If m_GenerateInfoLines Then
          StrB.Append(New String(" "c, PadChars))
          ' Continuation lines are indented by PadChars + TextOffset so they line up under the
          ' message text and not under the time column.
          StrB.Append(Replace(Message, Environment.NewLine, Environment.NewLine & New String(" "c, PadChars + TextOffset)))
        Else
          StrB.Append(Message)
        End If
        WriteLineToOutput(StrB.ToString, AllowWrap, td)

        ' The buffer is written out once it reaches the thread's limit. Lines are queued only
        ' while that limit is above zero.
        If td.ThreadBufferedLines IsNot Nothing AndAlso td.ThreadBufferedLines.Count >= td.ThreadBufferedLinesMax Then FlushBufferedLines()
      Catch Ex As ObjectDisposedException
        CloseLogFile()
      Catch Ex As Exception
        LogStop()
      Finally
        m_LogLock.ReleaseMutex()
      End Try
    End If
  End Sub


  ''' <summary>Start gathering memory statistics every time a line is inserted into the log</summary>
  Public Sub MemoryStatsStart()
    m_LogLock.WaitOne() : m_TraceMemory = True : m_LogLock.ReleaseMutex()
  End Sub

  ''' <summary>Stop gathering memory statistics every time a line is inserted into the log</summary>
  Public Sub MemoryStatsStop()
    m_LogLock.WaitOne() : m_TraceMemory = False : m_LogLock.ReleaseMutex()
  End Sub

  ''' <summary>Returns TRUE if a log file is open</summary>
  Public Function LogIsOpen() As Boolean
    Return m_LogWriter IsNot Nothing
  End Function

  ''' <summary>
  ''' If a log is not open, this causes the current wrap trace buffer to be written to a log file.
  ''' </summary>
  ''' <param name="ContinueTrace">TRUE to remove the wrap trace for future entries; False to continue the wrap trace</param>
  ''' <remarks>
  ''' If trace gets turned on the new trace contains the previous wrap trace first<br/>
  ''' If no wrap trace is active, then nothing is done.
  ''' </remarks>
  Public Sub DumpWrapTrace(Optional ByVal ContinueTrace As Boolean = False)
    Dim I As Integer

    If LogIsOpen() Then
      FlushBufferedLinesAllThreads()
    Else
      ' Just ignore if object disposed
      If m_LogLock IsNot Nothing Then
        Try
          m_LogLock.WaitOne()
          ' Writing is switched back on for the current thread so the dumped lines are not
          ' suppressed.
          FlushBufferedLinesAllThreads() : WriteLogForThread = True

          ' No wrap trace active? Done.
          If m_WrapTraceNext = -1 Then Exit Try

          m_NumWrapTraces += 1 ' Include this entry
          ' After 100 dumps on the same day, each dump ends the wrap trace and not just the file.
          ' The count resets when the date changes.
          If m_NumWrapTraces >= 100 Then ContinueTrace = True ' No longer save old trace

          ' Start the file and save the trace
          OpenLogFile()
          If m_GenerateInfoLines AndAlso Not ContinueTrace Then m_LogWriter.WriteLine("--Wrap trace of saved events--")
          ' Walks from the oldest line to next. When start = next the buffer is empty and only the
          ' blank line is written.
          I = m_WrapTraceStart
          While I <> m_WrapTraceNext
            m_LogWriter.WriteLine(m_WrapTrace(I))
            I = CalcNextWrapIndex(I)
          End While
          m_LogWriter.WriteLine("")

          ' Reset the wrap trace for future entries
          m_WrapTraceStart = 0 : m_WrapTraceNext = 0

          ' If we should only insert one block, turn off the wrap trace
          If ContinueTrace Then
            ReDim m_WrapTrace(-1) : m_WrapTraceStart = 0 : m_WrapTraceNext = -1
          Else ' Close the file but keep collecting the wrap trace
            ' Closing here without clearing the buffer setup means later lines go back into the
            ' wrap trace until the next dump.
            CloseLogFile()
          End If

        Catch Ex As Exception
          CloseLogFile()
          m_WrapTraceNext = -1 : m_LogFileSize = 0D : ReDim m_WrapTrace(-1)
          ' A NullReferenceException still resets logging but shows no message box.
          If Not TypeOf Ex Is NullReferenceException Then
            Try
              m_cMELRADEX.MELRADEXMsgBox(MELRADEXMsgManager4.MELRADEX_Msg(4108) & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(Ex), MsgBoxStyle.Critical, "", MsgBoxResult.Cancel)
              m_cMELRADEX.MELRADEXMsgBox("The following error occurred attempting make an entry into the file: " & Environment.NewLine & m_LogFullPath & Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(Ex), MsgBoxStyle.Critical, "", MsgBoxResult.Cancel)
            Catch Ex2 As Exception

            End Try
          End If
        Finally
          ' m_LogLock is Nothing after Dispose, which is why it is checked before both waiting and
          ' releasing.
          If m_LogLock IsNot Nothing Then m_LogLock.ReleaseMutex()
        End Try
      End If
    End If

  End Sub


  ''' <summary>
  ''' Stops all buffering of lines and writes the lines to the log for all threads in the process
  ''' </summary>
  Public Sub FlushBufferedLinesAllThreads()

    Try
      ' Make this thread safe
      m_LogLock.WaitOne()

      'Enumerate the lists from the resource options
      For Each VResourceOption As KeyValuePair(Of Integer, ThreadOptions) In m_ThreadOptionList
        Dim VThreadOptions As ThreadOptions = VResourceOption.Value

        ' Remove buffered links and write them to the trace
        If VThreadOptions.ThreadBufferedLines IsNot Nothing AndAlso VThreadOptions.ThreadBufferedLines.Count <> 0 Then
          While VThreadOptions.ThreadBufferedLines.Count > 0
            Dim s As String = VThreadOptions.ThreadBufferedLines.Dequeue
            ' No ThreadOptions is passed, so the line is written and not queued again. The key is
            ' passed so the header shows the thread that produced the line.
            If LogIsActive() Then WriteLineToOutput(s, True, Nothing, VResourceOption.Key)
          End While
        End If
        VThreadOptions = Nothing
      Next

      'Clear the list of resources since buffering is now turned off
      m_ThreadOptionList.Clear()

      Return
    Catch Ex As Exception
      CloseLogFile()
    Finally
      m_LogLock.ReleaseMutex()
    End Try

  End Sub

  ''' <summary>
  ''' Write out any buffered lines for this thread
  ''' </summary>
  Public Sub FlushBufferedLines()

    Try
      'Make this thread safe
      m_LogLock.WaitOne()

      Dim VThreadOptions As ThreadOptions = Nothing
      ' This thread keeps its entry and limit, so buffering continues after the flush.
      If Not m_ThreadOptionList.TryGetValue(Thread.CurrentThread.ManagedThreadId, VThreadOptions) Then Exit Try
      If VThreadOptions.ThreadBufferedLines Is Nothing OrElse VThreadOptions.ThreadBufferedLines.Count = 0 Then Exit Try

      While VThreadOptions.ThreadBufferedLines.Count > 0
        Dim s As String = VThreadOptions.ThreadBufferedLines.Dequeue
        ' Lines are dequeued even when logging is off, so in that case they are discarded.
        If LogIsActive() Then WriteLineToOutput(s, True, Nothing)
      End While
      Return
    Catch Ex As Exception
      CloseLogFile()
    Finally
      m_LogLock.ReleaseMutex()
    End Try

  End Sub


  ''' <summary>
  ''' Write text to the current trace file.
  ''' </summary>
  ''' <param name="OutputString">Text to write, preceded by timer info if needed</param>
  ''' <param name="AllowWrap">TRUE allows text to be written to the wrap buffer if there is no file open or buffered lines used</param>
  ''' <param name="ThreadOptions">ThreadOptions object if present. Nothing if not used</param>
  ''' <param name="ThreadId">0 to write for the current thread. Other values indicate a different thread being traced and <paramref name="ThreadOptions" /> is Nothing.</param>
  ''' <remarks>Called by other methods in this class after locking the debug code for thread safety.<br/>
  ''' Note that if ThreadOptions is Nothing, then it indicates this text is being flushed for prior traces.
  ''' </remarks>
  Private Sub WriteLineToOutput(ByVal OutputString As String, ByVal AllowWrap As Boolean, ByVal ThreadOptions As ThreadOptions, Optional ThreadId As Integer = 0)
    Static LastThreadId As Integer
    Static LastSession As String = ""
    Static LastLogTaskId As String = ""
    Dim WriteInfo As Boolean

    Try
      ' BufferedLinesMax > 0 indicates the messages are to be buffered for later writing to the log
      ' In this scenario the time information needs to be included so that the correct time info can be written
      ' at a later time.
      If ThreadOptions IsNot Nothing Then
        ' Queued lines already carry their time and duration text, so they show the original times
        ' when they are written later.
        If ThreadOptions.ThreadBufferedLines IsNot Nothing AndAlso ThreadOptions.ThreadBufferedLinesMax > 0 Then
          ThreadOptions.ThreadBufferedLines.Enqueue(OutputString)
          Exit Try
        End If
      End If

      ' The first write of each day, or the first after a file opens, writes a header and resets
      ' the daily dump count.
      If Today <> m_LastDateDisplayed Then
        m_LastDateDisplayed = Today : WriteInfo = True : m_NumWrapTraces = 0
      End If

      ' Use Thread ID and task ID to add information as controls last writing process uses from Thread during the last process's trace
      ' Always display Thread ID and Session together
      ' Each has the matching test performed to see if the trace information needs to be updated
      Dim VThreadSessionId As String = m_cMELRADEX.ThreadSessionId


      ' If ThreadSessionId set to " " then do not write the thread information if the log has already been opened
      Dim SkipInfo As Boolean = VThreadSessionId = " " AndAlso LogIsOpen()

      If ThreadId = 0 Then ThreadId = Thread.CurrentThread.ManagedThreadId
      ' A change of thread triggers a new header only when there is no session id. A change of
      ' session always triggers one.
      If (Len(VThreadSessionId) = 0 AndAlso ThreadId <> LastThreadId) OrElse _
       (VThreadSessionId <> LastSession) Then
        WriteInfo = True : LastThreadId = ThreadId : LastSession = VThreadSessionId
      End If
      Dim Current As String = m_cMELRADEX.LogTaskId
      If Len(Current) > 0 AndAlso _
       Current <> LastLogTaskId Then WriteInfo = True : LastLogTaskId = Current

      If WriteInfo AndAlso m_GenerateInfoLines AndAlso Not SkipInfo Then
        Static VStrBInfo As New StringBuilder(2048)
        VStrBInfo.Clear()
        If m_IncludeDurations Then
          VStrBInfo.AppendFormat(Environment.NewLine & "-- Time --     ms dur  --- {0:d} ", m_LastDateDisplayed)
        ElseIf m_IncludeTimeStamp Then
          VStrBInfo.AppendFormat(Environment.NewLine & "-- Time --     {0:d} ", m_LastDateDisplayed)
        End If
        VStrBInfo.AppendFormat("UTC {0} ", TimeZone.CurrentTimeZone.GetUtcOffset(Now))
        If Len(Current) > 0 Then VStrBInfo.AppendFormat("LogTaskId={0} ", Current)
        If Len(VThreadSessionId) = 0 Then
          Dim CurThread = Thread.CurrentThread
          VStrBInfo.AppendFormat("ThreadId={0}", LastThreadId)
          If Len(CurThread.Name) > 0 Then VStrBInfo.AppendFormat(", {0}", CurThread.Name)
          If CurThread.IsThreadPoolThread Then VStrBInfo.Append(", IsThreadPoolThread")
          CurThread = Nothing
          VStrBInfo.Append(" ")
        Else
          VStrBInfo.AppendFormat("Session={0} ", LastSession)
        End If
        VStrBInfo.Append(New String("-"c, 30) & Environment.NewLine)

        ' Write out the information lines either into the file as the file is open or to the wrap trace if not open
        If LogIsOpen() Then
          m_LogWriter.WriteLine(VStrBInfo.ToString)
          ' Size counts characters plus 2 for CR/LF, not encoded bytes.
          m_LogFileSize += CDec(Len(VStrBInfo.ToString)) + 2D ' Size adds line width plus cr/lf
        ElseIf m_WrapTraceNext > -1 Then
          m_WrapTrace(m_WrapTraceNext) = VStrBInfo.ToString
          m_WrapTraceNext = CalcNextWrapIndex(m_WrapTraceNext)
          ' When next catches up with start, start moves on one slot, so the oldest line is
          ' dropped and start never equals next after a write.
          If m_WrapTraceNext = m_WrapTraceStart Then m_WrapTraceStart = CalcNextWrapIndex(m_WrapTraceStart) ' Note that if wrap at beginning then zero
        End If

        ' Clear the string builder for use with the primary text line below
        VStrBInfo.Length = 0
      End If

      ' Now display the information in the string to be displayed
      ' If active, write to a log file. If not active, save to wrap trace
      If LogIsOpen() Then
        m_LogWriter.WriteLine(OutputString)
        m_LogFileSize += CDec(Len(OutputString)) + 2D ' Size adds line width plus cr/lf
      ElseIf m_WrapTraceNext > -1 Then
        If AllowWrap Then
          m_WrapTrace(m_WrapTraceNext) = OutputString
          m_WrapTraceNext = CalcNextWrapIndex(m_WrapTraceNext)
          ' Same overwrite rule as the header lines above: once the buffer is full, each new line
          ' drops the oldest one.
          If m_WrapTraceNext = m_WrapTraceStart Then m_WrapTraceStart = CalcNextWrapIndex(m_WrapTraceStart) ' Note that if wrap at beginning then zero
        End If
      End If

    Catch Ex As Exception
      ' Any failure while writing closes the file and turns logging off, so LogStop writes no
      ' closing lines to the writer that failed. Both re-enter the mutex this thread already holds.
      CloseLogFile()
      LogStop()
    End Try

  End Sub

  ''' <summary>
  ''' Releases all information about the Thread thatonly the current thread takes action to access.
  ''' If for some reason this item does not occur when the thread ends or Log is off, other logs can be skipped
  ''' since no timing information will be available.
  ''' </summary>
  Friend Sub ThreadRelease()
    Try
      m_LogLock.WaitOne()
      Dim VThreadOptions As ThreadOptions = Nothing
      If m_ThreadOptionList.TryGetValue(Thread.CurrentThread.ManagedThreadId, VThreadOptions) Then
        FlushBufferedLines()
        m_ThreadOptionList.Remove(Thread.CurrentThread.ManagedThreadId)
      End If

    Catch Ex As Exception

    Finally
      m_LogLock.ReleaseMutex()
    End Try
  End Sub

#End Region

#Region "Shared Public Methods---------------------------------------------------------------------"
#End Region

#Region "Private and Shared Methods----------------------------------------------------------------"
  ''' <summary>
  ''' Handles IDispose.Dispose presence required for a finalizer
  ''' </summary>
  ''' <param name="FromFinalize">Only part of the GC system should call this method</param>
  Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
    Try
      If Not FromFinalize AndAlso (m_LogLock IsNot Nothing) Then
        ' LogStop runs while m_LogLock still exists. Later calls see m_LogLock as Nothing.
        LogStop() ' Release it here only if it comes directly from user code
        If m_LogLock IsNot Nothing Then
          m_LogLock.WaitOne()
          m_LogLock.Dispose()
          m_LogLock = Nothing
        End If
        m_ThreadLogging = Nothing : m_ThreadOptionList = Nothing
      End If
    Catch Ex As Exception

    End Try
  End Sub  'Dispose

  ''' <summary>
  ''' Advance to the next wrap trace index, rolling back around to 0 if the end of the buffer is reached
  ''' </summary>
  ''' <param name="CurIndex">Current wrap index</param>
  ''' <returns>Next circular wrap buffer index</returns>
  Private Function CalcNextWrapIndex(ByVal CurIndex As Integer) As Integer
    CalcNextWrapIndex = CurIndex + 1
    ' With UBound 4, index 4 goes back to 0.
    If CalcNextWrapIndex > UBound(m_WrapTrace) Then CalcNextWrapIndex = 0
  End Function

#Region "IDisposable Support"
  'Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
  ''' <summary>
  ''' Public method to call the Dispose procedure. 
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(False)
    GC.SuppressFinalize(Me) ' Never call from Finalize()
  End Sub

#End Region

#End Region

#Region "Constructors and Destructors--------------------------------------------------------------"
  Public Sub New(ByVal cMELRADEX As Global.DorleTra.MELRADEXCommon, Optional ByVal Folder As String = "", Optional ByVal FileNamePrefix As String = "AppLog", Optional ByVal FileNameExtension As String = ".MELRADEX_Log")
    ' Must be set before the LogFolder and file name setters run, because they call into it.
    m_cMELRADEX = cMELRADEX
    If Len(Folder) = 0 Then
      LogFolder = s_DefaultLogFolder ' Set to default or change them for existing value
    Else
      LogFolder = Folder
    End If
    LogFileNamePrefix = FileNamePrefix
    LogFileNameExtension = FileNameExtension
  End Sub

  Public Sub New(ByVal cMELRADEX As Global.DorleTra.MELRADEXCommon, ByVal Folder As String, ByVal FileNamePrefix As String, ByVal FileNameExtension As String, ByVal StartFileNameWithDate As Boolean)
    m_cMELRADEX = cMELRADEX
    LogFolder = Folder
    LogFileNamePrefix = FileNamePrefix
    LogFileNameExtension = FileNameExtension
    Me.StartFileNameWithDate = StartFileNameWithDate
  End Sub
#End Region

#Region "Events------------------------------------------------------------------------------------"
#End Region

#Region "Support classes and Module Level variables------------------------------------------------"
  ' True if the log is written for the current thread; threads set to False are kept in a list
  Public Property WriteLogForThread() As Boolean
    Get
      SyncLock m_ThreadLoggingLock
        WriteLogForThread = True
        ' If the threads are not known, then assume True to allow the log to be written
        If m_ThreadLogging Is Nothing Then Exit Property
        Dim Current As Boolean = True
        If m_ThreadLogging.TryGetValue(Thread.CurrentThread.ManagedThreadId, Current) Then
          WriteLogForThread = Current
        End If
      End SyncLock
    End Get
    Set(ByVal value As Boolean)
      SyncLock m_ThreadLoggingLock
        ' Only threads set to False are stored. The dictionary is created on the first False, and
        ' setting True removes the thread's entry.
        If m_ThreadLogging Is Nothing AndAlso Not value Then m_ThreadLogging = New Dictionary(Of Integer, Boolean)
        If m_ThreadLogging Is Nothing Then Exit Property
        Dim ID As Integer = Thread.CurrentThread.ManagedThreadId
        If m_ThreadLogging.ContainsKey(ID) Then m_ThreadLogging.Remove(ID)
        If Not value Then m_ThreadLogging.Add(ID, value)
      End SyncLock
    End Set
  End Property

  Public Property BufferedLinesMax As Integer
    Get
      Try
        m_LogLock.WaitOne()
        Dim VThreadOptions As ThreadOptions = Nothing
        If m_ThreadOptionList.TryGetValue(Thread.CurrentThread.ManagedThreadId, VThreadOptions) Then Return VThreadOptions.ThreadBufferedLinesMax
        Return 0
      Catch Ex As Exception
        Throw
      Finally
        m_LogLock.ReleaseMutex()
      End Try
    End Get
    Set(ByVal value As Integer)
      'Set the current value of the bufferlines
      Try
        ' Lock the locklist so we can work on the list of thread options
        m_LogLock.WaitOne()
        Dim VThreadOptions As ThreadOptions = Nothing
        Dim VThreadID As Integer = Thread.CurrentThread.ManagedThreadId

        'If thread options already exists. 
        If m_ThreadOptionList.TryGetValue(VThreadID, VThreadOptions) Then
          'update the queue for buffered lines
          If VThreadOptions.ThreadBufferedLines Is Nothing Then
            VThreadOptions.ThreadBufferedLines = New Queue(Of String)(value)
          End If
          VThreadOptions.ThreadBufferedLinesMax = value

          'Check to see if size of queue is greater than or = max
          If value <= VThreadOptions.ThreadBufferedLines.Count Then FlushBufferedLines()
        Else
          'No thread option data exists, so create it    
          If value > 0 Then
            VThreadOptions = New ThreadOptions()
            VThreadOptions.ThreadBufferedLines = New Queue(Of String)(value)
            VThreadOptions.ThreadBufferedLinesMax = value
            m_ThreadOptionList.Add(VThreadID, VThreadOptions)
          End If
        End If

        Return
      Catch Ex As Exception
        Throw
      Finally
        m_LogLock.ReleaseMutex()
      End Try
    End Set
  End Property

  Public ReadOnly Property MemoryStatsActive() As Boolean
    Get
      m_LogLock.WaitOne()
      MemoryStatsActive = m_TraceMemory
      m_LogLock.ReleaseMutex()
    End Get
  End Property

#End Region
End Class
