Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO.Path
Imports System.Convert
Imports System.Threading
Imports System.Math
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Net.WebUtility
Imports System.Windows.Forms



Partial Public Class MELRADEXCommon : Implements IDisposable


#Region "Class Members"


    '--------------------------
    '   String Display functions
    '--------------------------
    Public Function MELRADEX_ByteCountToString(ByVal NumBytes As Long) As String


        ' Thresholds are 1024-based. KB and B have no decimals, so 1,536 bytes shows as 2KB while
        ' 1,572,864 shows as 1.5MB.
        If NumBytes >= 1073741824 Then
            Return String.Format("{0:n1}GB", NumBytes / 1073741824)
        ElseIf NumBytes >= 1048576 Then
            Return String.Format("{0:n1}MB", NumBytes / 1048576)
        ElseIf NumBytes >= 1024 Then
            Return String.Format("{0:n0}KB", NumBytes / 1024)
        Else
            Return String.Format("{0:n0}B", NumBytes)
        End If

    End Function


    '------------------------------
    '   Sleep/Delay/Timers
    '------------------------------

    ''' <summary>
    ''' Equvalent to the VB6 Timer function, but handles the day rollovers.
    ''' </summary>
    ''' <returns>Returns the current timer value in milliseconds (with fractions of a millisecond in the decimal part).</returns>
    ''' <remarks>
    ''' This function will 'handle' (we think) the day rollover.
    ''' </remarks>
    Public Function MELRADEX_TimerValue() As Double
        Return HighResTimer()
    End Function

    Public Shared Function HighResTimer() As Double

        Static bChecked As Boolean, bHasTimer As Boolean, dFrequency As Long
        Static dDayOffset As Double
        Static nlastTicks As Integer
        Dim nCount As Long, nTicks As Integer


        ' The counter frequency is read once and kept in statics shared by every caller; if it is
        ' unavailable the tick count is used from then on.
        If Not bChecked Then
            bChecked = True
            If QueryPerformanceFrequency(dFrequency) Then bHasTimer = True
        End If

        If bHasTimer Then
            QueryPerformanceCounter(nCount)
            ' Counter ticks converted to milliseconds: with a frequency of 10,000,000 a count of
            ' 25,000,000 gives 2500.0.
            Return nCount * 1000.0 / dFrequency
        Else
            nTicks = GetTickCount
            ' GetTickCount wraps round; each time a reading is lower than the previous one, 2^32
            ' ms is added so the result keeps rising. A wrap is only seen if this is called at
            ' least once per wrap period.
            If nTicks < nlastTicks Then dDayOffset += 2 ^ 32

            nlastTicks = nTicks
            Return dDayOffset + nTicks
        End If

    End Function


    ''' <summary>
    ''' 'Set an exclusive lock on a file to enforce single running instance. 
    ''' </summary>
    ''' <param name="Path">Name of the file to set the lock on.</param>
    Public Function MELRADEX_FileLockSet(ByVal Path As String) As IO.FileStream
        Dim ThreadIndex As Integer
        Dim fsLock As IO.FileStream = Nothing

        Try
            ThreadIndex = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_FileLockSet")
            ' FileShare.Read lets other processes read the file but refuses a second read/write
            ' open, which makes the lock exclusive. DeleteOnClose removes the file when the stream
            ' is closed, so the returned stream must stay open for as long as the lock is needed.
            fsLock = New IO.FileStream(Path, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.Read, QS_TIMER, IO.FileOptions.DeleteOnClose)
            cMELRADEXLog.InsertMsg("MELRADEX_FileLockSet Locked Path=" & Path, True, True)
        Catch ex As IO.DirectoryNotFoundException
            ' DirectoryNotFoundException derives from IOException, so this handler must stay
            ' before the IOException one; otherwise a missing folder would be reported as a held
            ' lock.
            Dim CEX As New MELRADEXException("", ex)
            If Not MELRADEXMsgManager4.MELRADEX_MsgEnabled Then
                CEX.SetMessage("Unable to access lock folder. Path=" & Path)
            Else
                CEX.SetMessage(MELRADEXMsgManager4.MELRADEX_Msg(MsgNum.Folder_NotFound) & MELRADEXMsgManager4.MELRADEX_Msg(MsgNum.File_Path) & Path)
            End If
            CEX.EventCategory = EventCategory.NotFound
            CEX.EventSeverity = EventSeverity.Event_JobFail
            Throw CEX
        Catch ex As IO.IOException
            ' The error is only attached, not raised, so the function returns Nothing when another
            ' process holds the file; callers must check for Nothing.
            MELRADEX_ErrAttach(0, MELRADEXMsgManager4.MELRADEX_Msg(MsgNum.UnableToObtainExclusiveLockOnFile) & Path, True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex)
        Catch ex As Exception
            MELRADEX_ErrAttach(Exception:=ex)
            Throw
        Finally
            ' Runs on every exit path, including the rethrows, so the routine stack stays
            ' balanced.
            MELRADEX_RoutinePop(ThreadIndex)
        End Try

        Return fsLock

    End Function

    Public Sub MELRADEX_Sleep(ByVal Duration As Integer, Optional ByVal ReturnOnAnyEvent As Boolean = False)

        Const MaxTargetLatency As Integer = 20
        Const MaxtargetDuration As Integer = 1073741823

        Dim targetHiResTime As Double
        Dim RemainingMilliseconds As Integer

        If Duration <= 0 Then Return

        If Duration = 0 Then
            MELRADEX_DoEvents()
            Return
        End If

        ' Waits of 20 ms or less spin on the high resolution timer while pumping messages, instead
        ' of blocking in a wait call.
        If Duration <= MaxTargetLatency Then
            targetHiResTime = HighResTimer() + Duration
            Do Until HighResTimer() >= targetHiResTime
                MELRADEX_DoEvents()
            Loop
            Return
        End If

        ' Clamped to 2^30 - 1 ms so the remaining time still fits the Integer passed to
        ' MsgWaitForMultipleObjectsEx.
        If Duration > MaxtargetDuration Then Duration = MaxtargetDuration
        targetHiResTime = HighResTimer() + Duration

        Do 'This should always be very close to the target time.
            MELRADEX_DoEvents() 'Return control if there are messages to process.
            ' The remaining time is recomputed on every pass, so early wake-ups from incoming
            ' messages only shorten each wait, not the total.
            RemainingMilliseconds = CInt(targetHiResTime - HighResTimer())
            If RemainingMilliseconds <= 0 Then Return
            ' The wait ends when input arrives or the remaining time runs out. With
            ' ReturnOnAnyEvent set, the loop exits after this first wake-up, which can be before
            ' Duration has passed.
            MsgWaitForMultipleObjectsEx(0, IntPtr.Zero, RemainingMilliseconds, QS_ALLINPUT, 2) 'Wait for a message to come in, with or w/o a timeout.
        Loop Until ReturnOnAnyEvent

    End Sub
    Public Shared Sub SleepHighRes(ByVal Duration As Double, Optional ByVal ReturnOnAnyEvent As Boolean = False)
        Const MaxtargetDuration As Long = 1073741823

        Static TimeCaps As TIMECAPS

        Dim targetHiResTime As Double

        '-------
        'If the timer capabilities cannot be read, assume a minimum sleep duration of 15 milliseconds.
        If TimeCaps.PeriodMin = 0 Then
            ' PeriodMin is read once and kept in a static shared by all callers.
            If timeGetDevCaps(TimeCaps, Marshal.SizeOf(TimeCaps)) <> 0 Then TimeCaps.PeriodMin = 15
        End If

        If Duration <= 0 Then Return

        If Duration = 0 Then
            SleepEx(0, False)
            Return
        End If


        If Duration > MaxtargetDuration Then Duration = MaxtargetDuration
        targetHiResTime = HighResTimer() + Duration

        Do 'This should always be very close to the target time.
            Dim RemainingMilliseconds As Double
            RemainingMilliseconds = targetHiResTime - HighResTimer()
            ' Inside the last timer period, control is only yielded with SleepEx(0) until the
            ' target is reached, since a real sleep works in whole timer periods.
            If RemainingMilliseconds <= TimeCaps.PeriodMin Then
                Do Until HighResTimer() >= targetHiResTime
                    SleepEx(0, True)
                Loop
                Exit Sub
            Else
                ' The sleep is alertable, so queued APCs can end it early; the loop then
                ' recomputes what is left. With ReturnOnAnyEvent set, the first wake-up ends the
                ' call.
                SleepEx(CInt(RemainingMilliseconds), True)
            End If


        Loop Until ReturnOnAnyEvent

    End Sub


    ''' <summary>
    ''' Sleeps for a random time between the specified limits. Returns control to the system if there are waiting messages. 
    ''' </summary>
    ''' <param name="MinDuration">Minimum sleep duration in milliseconds.</param>
    ''' <param name="MaxDuration">Maximum sleep duration in milliseconds.</param>
    ''' <remarks>For a fixed sleep duration use MELRADEX_Sleep(MilliSeconds). DO not set MaxDuration more than 1073741823 (2 ^ 30 -1)!
    ''' </remarks>
    Public Sub MELRADEX_SleepRandom(ByVal MinDuration As Integer, ByVal MaxDuration As Integer, Optional ByVal ReturnOnAnyEvent As Boolean = False)
        Randomize()
        ' Rnd is in [0, 1), so the result covers MinDuration to MaxDuration inclusive: for 100 and
        ' 200 it is Int(101 * Rnd + 100), giving 100 to 200. Randomize reseeds on every call.
        MELRADEX_Sleep(Int((MaxDuration - MinDuration + 1) * Rnd() + MinDuration), ReturnOnAnyEvent)
    End Sub

    Public Shared Function EnabledEventWait(ByVal EventItem As EventWaitHandle, Optional ByVal millisecondsTimeout As Integer = -1, Optional ByVal SleepMilliseconds As Integer = 500) As Boolean

        ' Short timeouts are polled in quarter slices, e.g. 200 ms waits in 50 ms steps; slices
        ' never go below 15 ms.
        If millisecondsTimeout <> Timeout.Infinite AndAlso millisecondsTimeout < 500 Then
            SleepMilliseconds = millisecondsTimeout \ 4
        End If

        If SleepMilliseconds < 15 Then SleepMilliseconds = 15

        Dim EndHires As Double = HighResTimer() + millisecondsTimeout
        ' The event is always checked at least once, even when the timeout is zero or negative,
        ' and messages are pumped between slices.
        Do
            If EventItem.WaitOne(SleepMilliseconds) Then Return True
            MELRADEX_DoEvents()
        Loop Until millisecondsTimeout <> Timeout.Infinite AndAlso HighResTimer() >= EndHires
        Return False

    End Function

    Public Shared Sub MELRADEX_DoEvents()

        ' Messages are only pumped on foreground threads that are not from the thread pool; on
        ' other threads this does nothing. Exceptions raised while pumping are discarded so the
        ' waiting caller is not interrupted.
        If Not Thread.CurrentThread.IsThreadPoolThread AndAlso Not Thread.CurrentThread.IsBackground Then
            Try
                Application.DoEvents()
            Catch ex As Exception
            End Try
        End If

    End Sub


    '---------------------------
    '   Events & Logging
    '--------------------------

    ''' <summary>
    ''' 'Writes an Event message to the Windows Application log.
    ''' </summary>
    ''' <param name="LogMessage">Common Event Message.</param>
    ''' <param name="EventType">Event Type Constant:</br>
    ''' All but EventLogEntryType.FailureAudit and EventLogEntryType.SuccessAudit are used by our EventSeverity enumeration (starting with EventSeverity.Event_Info).</param>
    ''' <param name="EventID">EventId Constant.</param>
    ''' <remarks>The maximum entry text length is 32765 bytes (16255 unicode characters).</remarks>
    Public Sub MELRADEX_LogEvent(ByVal LogMessage As String, ByVal EventType As EventLogEntryType, Optional ByVal EventID As Integer = 0)

        ' Every exception in this block is discarded, so a failed write never reaches the caller.
        Try
            ' The event source defaults to the program name on first use and is kept from then on.
            If MELRADEX_LogEventAppName.Length = 0 Then
                MELRADEX_LogEventAppName = MELRADEX_ProgramName
            End If
            Using EvtLog As New EventLog("Application")
                EvtLog.Source = MELRADEX_LogEventAppName
                EvtLog.MachineName = MELRADEX_GetComputerName()
                ' Messages are prefixed with the program name unless they already start with it.
                If Not LogMessage.StartsWith(MELRADEX_ProgramName) Then LogMessage = MELRADEX_ProgramName & ": " & LogMessage
                If EventID <> 0 Then
                    EvtLog.WriteEntry(LogMessage, EventType, EventID)
                    cMELRADEXLog.InsertMsg("MELRADEX_LogEvent: EventType=" & EventType.ToString & ", EventId=" & EventID & ", Message=" & LogMessage, True, True)
                Else
                    EvtLog.WriteEntry(LogMessage, EventType)
                    cMELRADEXLog.InsertMsg("MELRADEX_LogEvent: EventType=" & EventType.ToString & ", Message=" & LogMessage, True, True)
                End If
            End Using

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' 'Push entrance into a routine. If possible, the RoutineName should begin with the name of the module.
    ''' </summary>
    ''' <param name="RoutineName">If possible, the RoutineName should begin with the name of the module.</param>
    ''' <param name="Trace">Specifies entrance tracing to the log file. Set true to force logging even if 'verbose' is not enabled. Set false to prevent 'verbose logging since this is in a high usage routine. The default is to trace if verbose logging is active and this and a previous routine is traced.</param>
    ''' <returns>Index of the pushed routine. Use with RoutinePop().</returns>
    Public Function MELRADEX_RoutinePush(ByVal RoutineName As String, Optional ByVal Trace As Integer = -2) As Integer

        Dim td As ThreadStatus = CurrentThreadStatus()
        Dim rs As ProgFlowStackEntry = Nothing
        rs.RoutineName = RoutineName
        rs.RoutineStartTime = HighResTimer()
        Select Case Trace
            ' The default copies the caller's trace setting, but only when at least two entries
            ' are on the stack; with zero or one entry tracing is on. 0 turns tracing off and any
            ' other value forces it on.
            Case -2
                If td.ProgFlow.Count > 1 Then
                    rs.TraceStack = td.ProgFlow(td.ProgFlow.Count - 1).TraceStack
                Else
                    rs.TraceStack = True
                End If
            Case 0
                rs.TraceStack = False
            Case Else
                rs.TraceStack = True
        End Select

        If cMELRADEXLog.LogIsActive AndAlso rs.TraceStack Then cMELRADEXLog.InsertMsg("Enter " & RoutineName, True, True)

        td.ProgFlow.Add(rs)
        ' The returned level is 1-based (the depth after adding); pass it unchanged to
        ' MELRADEX_RoutinePop.
        Return td.ProgFlow.Count

    End Function

    ''' <summary>
    ''' Pop 'exit of a routine. 
    ''' </summary>
    ''' <param name="RoutinePushLevel">Index of last pushed routine to pop.</param>
    ''' <remarks>Use the returned value from RoutinePush.</remarks>
    Public Sub MELRADEX_RoutinePop(ByVal RoutinePushLevel As Integer)

        Dim rs As ProgFlowStackEntry
        Dim td As ThreadStatus = CurrentThreadStatus()
        Dim intRoutineDur As Double

        If td.ProgFlow.Count < 1 Then Exit Sub

        If RoutinePushLevel > 0 Then
            ' A level beyond the current depth was already removed by an outer pop; doing nothing
            ' keeps a second pop harmless.
            If RoutinePushLevel > td.ProgFlow.Count Then Exit Sub
        Else
            ' Zero or a negative level pops only the top entry.
            RoutinePushLevel = td.ProgFlow.Count
        End If

        rs = td.ProgFlow(RoutinePushLevel - 1)
        ' Removes this entry and every entry pushed above it, so a caller's pop also clears
        ' callees that left through an exception without popping.
        td.ProgFlow.RemoveRange(RoutinePushLevel - 1, td.ProgFlow.Count - RoutinePushLevel + 1)

        If cMELRADEXLog.LogIsActive AndAlso rs.TraceStack Then
            intRoutineDur = HighResTimer() - rs.RoutineStartTime
            ' Runs longer than 2 s are shown as a TimeSpan (3,661,000 ms gives 01:01:01); shorter
            ' ones in milliseconds with three decimals, e.g. 12.345ms.
            If intRoutineDur > 2000 Then
                cMELRADEXLog.InsertMsg("Exit  " & rs.RoutineName & " Dur=" & System.TimeSpan.FromMilliseconds(intRoutineDur).ToString, True, True)
            Else
                cMELRADEXLog.InsertMsg("Exit  " & rs.RoutineName & " Dur=" & intRoutineDur.ToString("n3") & "ms", True, True)
            End If
        End If


    End Sub

    Public ReadOnly Property MELRADEX_StackEntries() As Integer
        Get
            Dim td As ThreadStatus = CurrentThreadStatus()
            Return td.ProgFlow.Count
        End Get
    End Property

    Public ReadOnly Property MELRADEX_RoutineStartTime() As Double
        Get
            Dim td As ThreadStatus = CurrentThreadStatus()
            ' With an empty stack the current time is returned, so an elapsed time computed from
            ' it is about zero.
            If td.ProgFlow.Count < 1 Then Return HighResTimer()
            Return td.ProgFlow(td.ProgFlow.Count - 1).RoutineStartTime
        End Get
    End Property

    Public Function MELRADEX_VerifyEmptyRoutineTrace() As Boolean
        With CurrentThreadStatus()
            Return (.ProgFlow.Count < 1)
        End With

    End Function


    Public Function MELRADEX_DumpRoutineTrace() As String

        Dim StackEntry As String = ""
        Dim i As Integer
        Dim td As ThreadStatus = CurrentThreadStatus()

        If td.ProgFlow.Count > 0 Then
            ' Walking down and prepending leaves the outermost routine first, e.g. "Main, Load,
            ' Parse".
            For i = td.ProgFlow.Count - 1 To 0 Step -1
                StackEntry = ", " & td.ProgFlow(i).RoutineName & StackEntry
            Next
            If Left(StackEntry, 2) = ", " Then StackEntry = Right(StackEntry, Len(StackEntry) - 2)
        End If

        Return StackEntry
    End Function

    ''' <summary>
    ''' 'Only to be used to report application coding errors.
    ''' </summary>
    ''' <param name="ex">Exception object.</param>
    ''' <param name="OptMsg">Optional additional message.</param>
    ''' <param name="OptIcon">Optional msgbox style icon.</param>
    Public Sub MELRADEX_DebugNotify(ByVal ex As Exception, Optional ByVal OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)


        MELRADEX_ErrAttach(Desc:=OptMsg, Exception:=ex)

        If TypeOf ex Is MELRADEXException Then
            ' Warning and Exception severities show an exclamation icon even if their value is
            ' below 30; other severities below 30 show information; the rest keep OptIcon.
            Select Case CType(ex, MELRADEXException).EventSeverity
                Case EventSeverity.Event_Warning, EventSeverity.Event_Exception
                    OptIcon = MsgBoxStyle.Exclamation
                Case Is < 30
                    OptIcon = MsgBoxStyle.Information
            End Select
        End If

        ' The error was attached above, so the overload is told not to attach it again, which
        ' would replace the saved error.
        MELRADEX_DebugNotify("", OptIcon, False)

    End Sub

    ''' <summary>
    ''' 'Only to be used to report application coding errors.
    ''' </summary>
    ''' <param name="OptMsg">Optional additional message.</param>
    ''' <param name="OptIcon">Optional msgbox style icon.</param>
    Public Sub MELRADEX_DebugNotify(Optional ByVal OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical, Optional ByVal CallErrAttach As Boolean = True)

        Dim OptTitle As String
        Dim LogData As String

        If CallErrAttach Then
            MELRADEX_ErrAttach(Desc:=OptMsg)
            LogData = ""
        Else
            LogData = OptMsg
        End If
        OptTitle = ""

        ' Critical and any unrecognised icon count towards the critical limit, Exclamation towards
        ' the warning limit; reaching a limit sets MELRADEX_TerminateProgram. Information is not
        ' counted and clears the saved error, so that dialog shows no saved error details.
        Select Case OptIcon
            Case MsgBoxStyle.Critical
                MELRADEX_ErrorCountCritical += 1
                If MELRADEX_ErrorCountCritical >= MELRADEX_ErrorCountMaxCritical Then
                    MELRADEX_TerminateProgram = True
                End If
            Case MsgBoxStyle.Exclamation
                MELRADEX_ErrorCountWarnings += 1
                If MELRADEX_ErrorCountWarnings >= MELRADEX_ErrorCountMaxWarnings Then
                    MELRADEX_TerminateProgram = True
                End If
            Case MsgBoxStyle.Information
                MELRADEX_ErrClear()
            Case Else
                OptIcon = MsgBoxStyle.Critical
                MELRADEX_ErrorCountCritical += 1
                If MELRADEX_ErrorCountCritical >= MELRADEX_ErrorCountMaxCritical Then
                    MELRADEX_TerminateProgram = True
                End If
        End Select

        If OptIcon = MsgBoxStyle.Critical Then
            If Not MELRADEXMsgManager4.MELRADEX_MsgEnabled Then
                LogData &= "An internal application error has occurred. " & Environment.NewLine & Environment.NewLine
                OptTitle = m_ProductName & " " & m_ProductVersion & " Application Error: " & m_ProgramName
            Else
                LogData &= MELRADEXMsgManager4.MELRADEX_Msg(MsgNum.MELRADEXConsultant_Error) & Environment.NewLine & Environment.NewLine
                OptTitle = m_ProductName & " " & m_ProductVersion & " " & MELRADEXMsgManager4.MELRADEX_Msg(MsgNum.DebugErrorIn) & m_ProgramName
            End If

        End If


        If MELRADEXErr_Number <> 0 Then
            If MELRADEXErr_Number > 0 Then
                LogData &= "Error Number: " & CStr(MELRADEXErr_Number) & Environment.NewLine
            ElseIf MELRADEXErr_Number < 0 Then
                ' Negative numbers hold Win32 codes stored negated; they are shown as positive
                ' decimal and hex with the system text, e.g. -5 gives "Error Number: 5 0x5 ...".
                LogData &= String.Format("Error Number: {0} 0x{0:x} {1}", 0 - MELRADEXErr_Number, DecodeAPIError(0 - MELRADEXErr_Number)) & Environment.NewLine
            End If
        End If
        If Len(MELRADEXErr_Description) <> 0 Then
            LogData &= MELRADEXErr_Description & Environment.NewLine & Environment.NewLine
        End If

        If Len(MELRADEXErr_Source) <> 0 Then
            LogData &= "Error StackTrace: " & MELRADEXErr_Source & Environment.NewLine
        End If

        ' The saved thread error is copied before the message box and put back after it, so
        ' whatever runs while the dialog is up cannot replace the error that was just reported.
        Dim tex As MELRADEXException = MELRADEX_ThreadException.Clone
        MELRADEXMsgBox(LogData, OptIcon, OptTitle, MsgBoxResult.Cancel)
        MELRADEX_ThreadException = tex

        If Not cMELRADEXLog.LogIsOpen() Then
            cMELRADEXLog.DumpWrapTrace(False)
        End If


    End Sub


    ''' <summary>
    ''' Convert API error code to an error string.
    ''' </summary>
    ''' <param name="APIErrorCode">API error number.</param>
    ''' <remarks>This will handle: wininet.dll errors; Win32 GetLastError() errors; Net API errors; Service Control Manager (SCM) errors.</remarks>
    Public Shared Function DecodeAPIError(ByVal APIErrorCode As Integer) As String

        Dim hModule As IntPtr
        Dim c As Integer
        Dim sbMsg As New StringBuilder(1024)
        Dim strSource As String
        Dim strRet As String

        strRet = ""
        ' Only the low 16 bits are used, so an HRESULT such as &H80070005 is looked up as 5. Zero
        ' returns an empty string.
        APIErrorCode = Abs(APIErrorCode And &HFFFF)
        If APIErrorCode = 0 Then Return strRet

        Select Case APIErrorCode
            ' Select Case stops at the first match, so a code listed here is handled before the
            ' range check below.
            Case APIErrors.ERROR_INTERNET_EXTENDED_ERROR
                c = sbMsg.Capacity
                sbMsg.Append(Environment.NewLine)
                Err.Clear()
                ' Fetches the server's response text; when the buffer is too small it is enlarged
                ' to the reported size and read once more.
                If InternetGetLastResponseInfo(0, sbMsg, c) = 0 Then
                    If Marshal.GetLastWin32Error = APIErrors.ERROR_INSUFFICIENT_BUFFER Then
                        sbMsg.Capacity = c + 2
                        c = sbMsg.Capacity
                        Dim k As Boolean
                        k = (InternetGetLastResponseInfo(0, sbMsg, c) <> 0)
                    End If
                End If

            Case 12000 To 12999
                strSource = "wininet.dll"
                hModule = GetModuleHandle(strSource)
                ' GetModuleHandle does not load the library, so WinINet text is only found if
                ' wininet.dll is already loaded; otherwise the result is empty.
                If hModule <> IntPtr.Zero Then
                    c = FormatMessageFromHandle(6144, hModule, APIErrorCode, 0, sbMsg, sbMsg.Capacity, 0)
                End If

            Case 1208
                sbMsg.Append(MELRADEX_GetNetError())

            Case Else
                c = FormatMessageFromHandle(FORMAT_MESSAGE_FROM_SYSTEM, IntPtr.Zero, APIErrorCode, 0, sbMsg, sbMsg.Capacity, 0)

        End Select

        ' Line breaks become spaces so the text fits on one line.
        strRet = Trim(Replace(sbMsg.ToString, Environment.NewLine, " "))
        DecodeAPIError = strRet

    End Function

    Private Shared Function MELRADEX_GetNetError() As String
        'This is for extracting network error on using net functions and not Win32 GetLastError().
        Dim strRet As String = ""
        Dim ProviderError As Integer
        Dim lpBuf As StringBuilder
        Dim SZlpNameBuf As StringBuilder
        lpBuf = New StringBuilder(2048)
        SZlpNameBuf = New StringBuilder(256)
        ' An empty string is returned when WNetGetLastError fails.
        If WNetGetLastError(ProviderError, lpBuf, lpBuf.Capacity, SZlpNameBuf, SZlpNameBuf.Capacity) = 0 Then
            strRet = String.Format(" Provider={0}, ProviderError={1} 0x{1:x}, {2}", SZlpNameBuf.ToString, ProviderError, lpBuf.ToString)
        End If
        Return strRet
    End Function

#Region "Error Handling"

    ''' <summary>
    ''' Clears all error information. 
    ''' </summary>
    Public Sub MELRADEX_ErrClear()

        CurrentThreadStatus().ThreadException = New MELRADEXException(Me, "", False, 0)
        Err.Clear()

    End Sub

    ''' <summary>
    ''' 'MELRADEX_ErrAttach Buts new error info into the ErrException property. 
    ''' </summary>
    ''' <param name="Number">Number to assign to the error. Set to Zero to use VB Err object number.</param>
    ''' <param name="Desc">Error Desc$. Pass empty string to use VB Err object info. </param>
    ''' <param name="ClearIt">Set true to reset the VB Err object so that On Error will reset its test for the next line.</param>
    ''' <param name="RaiseIt">Set false (the default) to just attach the info without raising the error. </param>
    ''' <param name="DLLErrorCode">The DLL Error code.</param>
    ''' <param name="AddToSaved">Previous error information will be added if there are any. </param>
    ''' <param name="EventSeverity">Severity level of the new error level.</param>
    ''' <param name="EventCategory">ErrType flag to specify type of error info.</param>
    ''' <param name="Exception">VB generated exception somewhere below </param>
    ''' <param name="Suffix">Optional descriptive string.</param>
    ''' <remarks>RaiseIt defaults to False so that we can attach error info to any saved error info. </remarks>
    Public Sub MELRADEX_ErrAttach(Optional ByVal Number As Integer = 0, Optional ByVal Desc As String = "", Optional ByVal ClearIt As Boolean = True, _
    Optional ByVal RaiseIt As Boolean = False, Optional ByVal DLLErrorCode As Integer = -1, Optional ByVal AddToSaved As Boolean = False, _
    Optional ByVal EventSeverity As EventSeverity = EventSeverity.Event_None, Optional ByVal EventCategory As EventCategory = EventCategory.None, Optional ByVal Exception As Exception = Nothing, _
    Optional ByVal Suffix As String = "")

        Dim ex As MELRADEXException

        If DLLErrorCode <> -1 AndAlso Number = 0 Then
            ' A DLL error code is stored negated when no Number is given, e.g. 5 becomes -5;
            ' negative numbers mark Win32 codes for later decoding.
            Number = -Abs(DLLErrorCode)
        End If

        If Not AddToSaved Then
            'This is it. New message and will reset the saved error info. Nothing else is saved.
            If Not Exception Is Nothing AndAlso EventSeverity = 0 Then
                EventSeverity = EventSeverity.Event_Warning
                EventCategory = EventCategory.Exception
            End If

            ' A MELRADEXException passed in is saved as it is; Number, Desc and the other
            ' arguments are then ignored.
            If Not Exception Is Nothing AndAlso TypeOf Exception Is MELRADEXException Then
                MELRADEX_ThreadException = CType(Exception, MELRADEXException)
                If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(MELRADEX_ThreadException.ToString, True, True)
                If RaiseIt Then Throw MELRADEX_ThreadException
                Exit Sub
            End If

            ex = New MELRADEXException(Me, True, Exception, Number, Desc, EventSeverity, EventCategory, Suffix)

            MELRADEX_ThreadException = ex
            If RaiseIt Then
                Throw ex
            End If

        Else
            'Add this new error info to the exiting saved info.
            ex = MELRADEX_ThreadException
            ' Adds to this thread's saved error instead of replacing it.
            ex.AddNew(Exception, Number, Desc, EventSeverity, EventCategory, Suffix)
            If RaiseIt Then
                Throw ex
            End If

        End If

    End Sub


    ''' <summary>
    ''' 'Sets the ThreadStatus.ThreadException object with the current error data saved in this object. 
    ''' </summary>
    ''' <remarks>If the saved error number is 0 when MELRADEX_ErrRaise() is called, it will be set to the unhandled error number.</remarks>
    Public Sub MELRADEX_ErrRaise()
        Dim td As ThreadStatus = CurrentThreadStatus()
        Dim ex As MELRADEXException
        ex = td.ThreadException
        ' A zero number becomes 1010, so a raised error never has number zero.
        If ex.ErrNumber = 0 Then
            ex.ErrNumber = 1010
        End If

        If cMELRADEXLog.LogIsActive Then
            cMELRADEXLog.InsertMsg(String.Format("Raising error #{0}: {1}; StackTrace={2}", ex.ErrNumber, MELRADEXException.MELRADEX_ExceptionMessage(td.ThreadException), ex.StackTrace), True, True)
        End If

        ex = Nothing

        Throw td.ThreadException

    End Sub

    ''' <summary>
    ''' 'Assigns the Number and $Desc property values and the raises the saved error.
    ''' </summary>
    ''' <param name="Number">Error Number to assign to error.</param>
    ''' <param name="DescPrefix">Optional Description prefix.</param>
    ''' <param name="DescSuffix">Optional addition to put at the end of the API error description.</param>
    ''' <param name="ForceError">If description is empty or Number is set to 0, set to non-zero or use a generic string value. </param>
    Public Sub MELRADEX_ApiRaise(ByVal Number As Integer, Optional ByVal DescPrefix As String = "", Optional ByVal DescSuffix As String = "", Optional ByVal ForceError As Boolean = True)
        Dim ErrDescription As String
        Dim ErrNum As Integer

        If Number <> 0 Then
            ' Only the low 16 bits are kept, and the result is stored negated, matching the Win32
            ' convention of MELRADEX_ErrAttach.
            ErrNum = Abs(Number) And &HFFFF
        Else
            ErrNum = 0
        End If

        ErrDescription = DecodeAPIError(ErrNum)
        If ErrNum = 0 Then
            ' No error.
            If Not ForceError Then Exit Sub
            ErrNum = 1005 'Force an arbitrary error.
        Else
            ErrNum = -ErrNum
        End If

        If Len(DescPrefix) Then ErrDescription = Trim(DescPrefix & " " & ErrDescription)
        If Len(DescSuffix) Then ErrDescription = Trim(ErrDescription & " " & DescSuffix)

        If Len(ErrDescription) = 0 Then
            ErrDescription = "Unknown error."
        End If

        If cMELRADEXLog.LogIsActive Then
            cMELRADEXLog.InsertMsg(String.Format("Raising error #{0}: {1}", CType(ErrNum, String), ErrDescription), True, True)
        End If

        Throw New MELRADEXException(Me, ErrDescription, ErrNum)

    End Sub

#End Region

#Region "Strings"

    Public Function MELRADEX_StringFromObj(ByVal ObjVal As Object) As String

        ' Nothing and DBNull both give an empty string; any other value goes through CType, which
        ' throws for values that cannot convert.
        If ObjVal Is Nothing Then
            MELRADEX_StringFromObj = ""
        ElseIf IsDBNull(ObjVal) Then
            MELRADEX_StringFromObj = ""
        Else
            MELRADEX_StringFromObj = CType(ObjVal, String)
        End If

    End Function

    ''' <summary>
    ''' Get the App path of where this dll is running.
    ''' </summary>
    ''' <param name="UNC">Set false to get a non-UNC path. The default is to return a path with UNC characters.</param>
    ''' <returns>With trailing backslash.</returns>
    Public Function MELRADEX_GetAppPath(Optional ByVal UNC As Boolean = True) As String

        Static AppPath As String

        Try
            ' The path is cached after the first call, so the UNC argument only has effect on that
            ' first call.
            If Len(AppPath) > 0 Then Return AppPath
            ' The entry assembly's folder comes first: under Mono MainModule is the mono binary.
            If Len(AppPath) = 0 Then AppPath = MELRADEX_BackslashAtEnd(System.IO.Path.GetDirectoryName(If(Reflection.Assembly.GetEntryAssembly()?.Location, Diagnostics.Process.GetCurrentProcess.MainModule.FileName)), "\")
            If UNC Then
                AppPath = MELRADEX_UNCPath(AppPath)
            End If
        Catch ex As Exception
            MELRADEX_ErrAttach(Exception:=ex)
            Throw
        End Try

        Return AppPath

    End Function

    ''' <summary>
    ''' Returns the duration in seconds (with milliseconds in the decimal fraction for all but NULL date/times) for the specified date/time.
    ''' </summary>
    ''' <param name="DateVal">Date/time value.</param>
    ''' <returns>The duration in seconds (with milliseconds in the decimal fraction for all but NULL date/times) for the specified date/time.</returns>
    ''' <remarks>This handles NULL date/timevalues and Excel date/time values (which start at 1/1/1904).
    ''' System.Convert can't handle Excel style date/time values.
    ''' </remarks>
    Public Function MELRADEX_DBDuration(ByVal DateVal As Date) As Double

        ' Dates before 12/30/1899 count seconds from Date.MinValue; 12/30/1899 values are
        ' time-only and give seconds of the day, e.g. 06:00 gives 21600.
        If DateVal < #12/30/1899# Then
            Return (DateVal - Date.MinValue).TotalSeconds
        ElseIf DateVal < #1/1/1900# Then
            Return (DateVal - #12/30/1899#).TotalSeconds
        ElseIf DateVal > #1/1/2000# Then
            ' Dates after 1/1/2000 are taken as time of day only; dates from 1900 up to 1/1/2000
            ' midnight count seconds since 1/1/1900, e.g. 1/2/1900 00:00:30 gives 86430.
            Return DateVal.TimeOfDay.TotalSeconds
        Else
            Return (DateVal - #1/1/1900#).TotalSeconds
        End If

    End Function

    Public Function MELRADEX_MarshalString(ByVal ptrString As IntPtr, Optional ByVal NumCharacters As Integer = -1) As String

        ' A negative count reads up to the first null character; a given count may include the
        ' terminator, and one trailing null is dropped.
        If NumCharacters < 0 Then
            Return Marshal.PtrToStringUni(ptrString)
        ElseIf NumCharacters = 0 Then
            Return ""
        Else
            Dim rString As String
            rString = Marshal.PtrToStringUni(ptrString, NumCharacters)
            If rString.EndsWith(vbNullChar) Then
                Return Mid(rString, 1, Len(rString) - 1)
            Else
                Return rString
            End If
        End If

    End Function

    ''' <summary>
    ''' 'Returns an array of strings from one MULTI_SZ string.
    ''' </summary>
    ''' <param name="ptrBuffer">MULTI_SZ string.</param>
    ''' <param name="BufferSize">Number of characters (including embedded NULL characters) as returned by the GetClipboardData().</param>
    ''' <remarks>MULTI_SZ is an array of SZ strings: StrArray{01}StrArray{02}...StrArray{n-1}StrArray{nu1}vbNullChar.
    ''' Embedded NULL chars are not included in the returned array.
    ''' The SZ strings are all zero terminated.
    ''' </remarks>
    Public Function MELRADEX_MarshalMultiString(ByVal ptrBuffer As IntPtr, ByVal BufferSize As Integer) As String()

        Dim Pos As Integer
        Dim NPos As Integer
        Dim StrBuffer As String
        Dim ArrayRet() As String

        StrBuffer = Marshal.PtrToStringUni(ptrBuffer, BufferSize)
        ArrayRet = New String() {}
        Pos = 1

        Do While Pos <= BufferSize
            NPos = InStr(Pos, StrBuffer, vbNullChar)
            ' Stops at an empty string (two nulls in a row) or when no further null is found; an
            ' empty buffer gives an empty array, not Nothing.
            If NPos = Pos OrElse NPos <= 0 Then Exit Do
            ReDim Preserve ArrayRet(UBound(ArrayRet) + 1)
            ArrayRet(UBound(ArrayRet)) = Mid(StrBuffer, Pos, NPos - Pos)
            Pos = NPos + 1
        Loop

        ReDim Preserve ArrayRet(ArrayRet.Length - 1)

        Return ArrayRet

    End Function

    ''' <summary>
    ''' Returns a return character delimited string with the contents of the StringArray.
    ''' </summary>
    ''' <param name="SingleLine">Is False, each array element is placed a line. 
    ''' Set True to display on single line, delimited by a comma and space.</param>
    Public Function MELRADEX_DisplayArray(ByVal StringArray() As String, Optional ByVal SingleLine As Boolean = False) As String
        Return DisplayArray(StringArray, SingleLine)
    End Function


    Public Shared Function DisplayArray(ByVal StringArray() As String, Optional ByVal SingleLine As Boolean = False) As String

        Dim sb As New System.Text.StringBuilder(512)
        Dim i As Integer

        ' Nothing gives an empty string.
        If StringArray IsNot Nothing Then
            For i = 0 To UBound(StringArray)
                If i > 0 Then
                    If SingleLine Then
                        sb.Append(", ")
                    Else
                        sb.Append(Environment.NewLine)
                    End If

                End If
                sb.Append(StringArray(i))
            Next
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Given a string, this function will insert left brackets ([]) around every special character that should not be handled as a wildcard.
    ''' </summary>
    ''' <param name="InputStr">String with possible embedded wildcard characters.</param>
    ''' <returns>A modified string with the wildcard characters preceeded with left brackets (example: "#" -> "[#]").</returns>
    Public Function MELRADEX_RemoveLikeCharacters(ByVal InputStr As String) As String

        Dim OutStr As New System.Text.StringBuilder(256)
        Dim i As Integer

        For i = 1 To Len(InputStr)
            ' Only [ and # are bracketed; * and ? pass through unchanged. For "a#[b" the result is
            ' "a[#][[]b".
            If Mid(InputStr, i, 1) = "[" OrElse Mid(InputStr, i, 1) = "#" Then
                OutStr.Append("[" & Mid(InputStr, i, 1) & "]")
            Else
                OutStr.Append(Mid(InputStr, i, 1))
            End If
        Next

        MELRADEX_RemoveLikeCharacters = OutStr.ToString

    End Function

#End Region

#Region "Display Memory"

    Public Function MELRADEX_DumpMemory(ByVal ptrMemory As IntPtr, ByVal NumBytes As Integer) As String
        Return DisplayMemory(ptrMemory, NumBytes, False)
    End Function

    Public Shared Function DisplayMemory(ByVal ptrMemory As IntPtr, ByVal NumBytes As Integer) As String
        Return DisplayMemory(ptrMemory, NumBytes, False)
    End Function

    Public Shared Function DisplayMemory(ByVal ptrMemory As IntPtr, ByVal NumBytes As Integer, ByVal RelativeAddr As Boolean) As String

        Dim sb As New StringBuilder(1024)
        Dim sbASCII As New StringBuilder(18)
        Dim i As Integer
        Dim NumBytesLeft As Integer
        Dim iAddr(3) As Integer
        Dim lastAddr(3) As Integer
        Dim bSame As Boolean
        Dim NBytes As Integer

        NumBytesLeft = NumBytes

        ' Output is 16 bytes per row: address, four 4-byte hex groups, and the bytes as text
        ' between asterisks.
        While NumBytesLeft > 0
            Dim bLine As Boolean = False
            If NumBytesLeft <= 16 Then
                bLine = True
            Else
                iAddr(0) = Marshal.ReadInt32(ptrMemory, 0)
                iAddr(1) = Marshal.ReadInt32(ptrMemory, 4)
                iAddr(2) = Marshal.ReadInt32(ptrMemory, 8)
                iAddr(3) = Marshal.ReadInt32(ptrMemory, 12)

                ' A full row equal to the previous printed row is skipped and later marked by one
                ' "--Same--" line; the sb.Length check keeps the first row, compared against
                ' zeros, from being skipped. The final row of 16 bytes or fewer is always printed.
                If iAddr(0) = lastAddr(0) AndAlso iAddr(1) = lastAddr(1) AndAlso iAddr(2) = lastAddr(2) AndAlso iAddr(3) = lastAddr(3) AndAlso sb.Length > 0 Then
                    bSame = True
                    ptrMemory = New IntPtr(ptrMemory.ToInt64 + 16)
                    NBytes += 16
                    NumBytesLeft -= 16
                    Continue While
                Else
                    bLine = True
                End If
            End If

            If bLine Then
                If bSame Then
                    bSame = False
                    sb.Append(Environment.NewLine)
                    sb.Append("          --Same--")
                End If
            End If

            lastAddr(0) = iAddr(0)
            lastAddr(1) = iAddr(1)
            lastAddr(2) = iAddr(2)
            lastAddr(3) = iAddr(3)

            sb.Append(Environment.NewLine)
            If RelativeAddr Then
                ' Relative addresses show the offset in decimal and hex, e.g. "+0032 0x0020".
                sb.AppendFormat("+{0:d4} 0x{0:x4}", NBytes)
            Else
                sb.Append(ptrMemory.ToInt64.ToString("x8"))
            End If
            sb.Append("  ")

            If sbASCII.Length > 0 Then sbASCII.Remove(0, sbASCII.Length)
            sbASCII.Append("*")

            For i = 1 To 4
                If NumBytesLeft >= 4 Then
                    DisplayHexFromPtr(ptrMemory, 4, sb, sbASCII)
                    sb.Append(" "c)
                Else
                    DisplayHexFromPtr(ptrMemory, NumBytesLeft, sb, sbASCII)
                    ' Pads a short last group so the text column lines up: with 2 bytes left in
                    ' the first group this is (4 - 2) * 2 + 1 + 9 * 3 = 32 spaces.
                    sb.Append(New String(" "c, (4 - NumBytesLeft) * 2 + 1 + 9 * (4 - i)))
                    ' The text column is padded to 17 characters, the opening asterisk plus 16.
                    sbASCII.Append(New String(" "c, 17 - sbASCII.Length))

                End If
                ptrMemory = New IntPtr(ptrMemory.ToInt64 + 4)
                NBytes += 4
                NumBytesLeft -= 4
                If NumBytesLeft <= 0 Then
                    If sbASCII.Length < 17 Then
                        sb.Append(New String(" "c, 9 * (4 - i)))
                        sbASCII.Append(New String(" "c, 17 - sbASCII.Length))
                    End If

                    Exit For
                End If
            Next
            sb.Append(sbASCII)
            sb.Append("*"c)

        End While

        Return sb.ToString

    End Function


#End Region


#End Region


End Class
