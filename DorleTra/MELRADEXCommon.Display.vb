' Formatting and per-thread logging helpers for the shared common object. Display routines turn
' bytes, time spans, estimates, objects, dictionaries and collections into text; DisplayByteArray
' copies bytes to unmanaged memory so DisplayMemory can dump them. Per-thread state lives in
' m_ThreadList, keyed by managed thread id and created lazily by CurrentThreadStatus. Each
' thread's log is resolved in order: its task log (shared through m_TaskLogs by task id), then a
' private thread log, then the application log m_MELRADEXLog. Every access to m_ThreadList and
' m_TaskLogs happens under m_ThreadListLock, and logs are disposed only after the lock is
' released.
Imports System.Collections.Generic
Imports DorleTra.SPICEONSTDebug
Imports DorleTra.MELRADEXMsgManager4
Imports System.Text
Imports System.Threading.Tasks
Imports Microsoft.VisualBasic.Information
Imports Microsoft.VisualBasic.Strings
Imports System.Windows.Forms
Imports System.Security.AccessControl
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports DorleTra.Xml
Imports DorleTra.MELRADEXConstants.Reg

Partial Public Class MELRADEXCommon
   Implements IDisposable

   ''' <summary>
   ''' NumBytes is clamped to the bytes left after StartIndex, and zero or negative means "to the
   ''' end". For example, a 10-byte array with StartIndex 4 and NumBytes -1 or 20 shows 6 bytes. The
   ''' bytes go into a temporary unmanaged buffer because DisplayMemory takes a pointer. The Finally
   ''' frees that buffer even if the copy or dump fails, and the failure is attached as an error
   ''' while the header line is still returned.
   ''' </summary>
   Public Function DisplayByteArray(Bytes() As Byte, Optional StartIndex As Integer = 0, Optional NumBytes As Integer = -1) As String
      If NumBytes <= 0 Then NumBytes = Bytes.Length - StartIndex
      If NumBytes > Bytes.Length - StartIndex Then
         NumBytes = Bytes.Length - StartIndex
      End If
      Dim ReturnString As String = String.Format _
      ("Displaying byte array, StartIndex={0}, NumBytes={1}", StartIndex, NumBytes) _
      & Environment.NewLine

      ' An empty range returns only the header, so nothing is allocated.
      If NumBytes = 0 Then Return ReturnString
      Dim ArrayToBeDisplayed As IntPtr = IntPtr.Zero

      Try
         ArrayToBeDisplayed = MELRADEX_MemoryAllocate(NumBytes)
         Marshal.Copy(Bytes, StartIndex, ArrayToBeDisplayed, NumBytes)
         ReturnString &= DisplayMemory(ArrayToBeDisplayed, NumBytes, True)
      Catch ex As Exception
         MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
      Finally
         If ArrayToBeDisplayed <> IntPtr.Zero Then MELRADEX_MemoryFree(ArrayToBeDisplayed)
      End Try
      Return ReturnString
   End Function


   ''' <summary>
   ''' Reads DataLen bytes starting at Pointer, one per pass, and appends two uppercase hex digits
   ''' per byte to HexString. CharString gets the byte itself when it is in the listed printable
   ''' set, otherwise a period. For example, byte 60 splits into nibbles 3 and 12, giving "3C" in
   ''' the hex text and "&lt;" in the character text. No separators are added, so callers lay out
   ''' the columns.
   ''' </summary>
   Private Shared Sub DisplayHexFromPtr(Pointer As IntPtr, DataLen As Integer, _
                                    ByRef HexString As StringBuilder, _
                                    ByRef CharString As StringBuilder)
      If (True) Then
         Dim ByteValue As Byte
         Dim I As Integer
         For I = 1 To DataLen
            CopyByte(ByteValue, Pointer, 1)
            Dim ByteChar As Char = ChrW(ByteValue)
            If " 01234567890abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ~!@#$%^&*()_+`{}[]:;""'<>,.?/|\" _
            .IndexOf(ByteChar) >= 0 Then CharString.Append(ByteChar) Else CharString.Append(Chr(46))
            Dim HighNibble As Integer = (ByteValue And 240) >> 4
            Dim LowNibble As Integer = ByteValue And 15
            HexString.Append("0123456789ABCDEF".Substring(HighNibble, 1))
            HexString.Append("0123456789ABCDEF".Substring(LowNibble, 1))
            ' The pointer is advanced by one byte through a 64-bit address, so the reads also work
            ' on 64-bit processes.
            Pointer = Pointer.ToInt64 + 1
         Next
      End If
   End Sub


#Region "Time Span Manipulation"

   '*************************************************************************************
   '**********************   S P I  _ T I M E S P A N _ D I S P L A Y  ******************
   '*************************************************************************************

   ''' <summary>
   ''' Display the supplied time span with sufficient precision to indicate a reasonable estimate.
   ''' </summary>
   Public Function MELRADEX_TimeSpanDisplay(Interval As TimeSpan, Optional FractionalSeconds As Boolean = False) As String
      ' Always passes ShowSeconds True, so hours, minutes and seconds are shown whatever the
      ' span's length.
      Return TimeSpanDisplay(Interval, True, FractionalSeconds)
   End Function

   ''' <summary>
   ''' Negative spans are shown as their absolute value, and a zero span returns message 5719.
   ''' Precision drops as the span grows. Days always appear when present. Hours appear only under 2
   ''' total days, and minutes only under 4 total hours, unless ShowSeconds forces both. For
   ''' example, 1 day 3 hours 20 minutes without seconds gives "1 day" then ", 3 hours", and the
   ''' minutes are dropped.
   ''' </summary>
   Public Shared Function TimeSpanDisplay(Interval As TimeSpan, Optional ShowSeconds As Boolean = False, Optional FractionalSeconds As Boolean = False) As String
      If Interval.Ticks < 0 Then Interval = New TimeSpan(0 - Interval.Ticks)
      If Interval.TotalSeconds <= 0 Then
         Return MELRADEX_Msg(5719)
      End If
      Dim TimeSpanString As New StringBuilder(QS_HOTKEY)
      'Add days if present
      If Interval.Days <> 0 Then
         If Not MELRADEX_MsgEnabled Then
            If Interval.Days > 1 Then
               TimeSpanString.AppendFormat("{0:n0} days", Interval.Days)
            Else
               TimeSpanString.Append("1 day")
            End If
         Else
            If Interval.Days > 1 Then
               TimeSpanString.AppendFormat("{0:n0} days", Interval.Days)
            Else
               TimeSpanString.Append("1 day")
            End If
         End If
      End If
      'Add hours if present, and days < 2
      If Interval.TotalDays < 2 OrElse ShowSeconds Then
         If Interval.Hours <> 0 Then
            ' A separator is added only once the builder already holds more than one character, so
            ' the first part has no leading comma.
            If TimeSpanString.Length > 1 Then TimeSpanString.Append(", ")
            If Not MELRADEX_MsgEnabled Then
               If Interval.Hours <> 1 Then
                  TimeSpanString.AppendFormat("{0:n0} hours", Interval.Hours)
               Else
                  TimeSpanString.Append("1 hour")
               End If
            Else
               If Interval.Hours <> 1 Then
                  TimeSpanString.AppendFormat("{0:n0} hours", Interval.Hours)
               Else
                  TimeSpanString.Append("1 hour")
               End If
            End If
         End If
      End If
      'Add minutes if present, and hours < 4, also include minutes if time is zero and ShowSeconds is not True.
      If Interval.TotalHours < 4 OrElse ShowSeconds Then
         ' Without ShowSeconds, zero minutes are still written, so a short span never comes out
         ' blank.
         If Interval.Minutes <> 0 OrElse (Interval.Minutes = 0 AndAlso ShowSeconds = False) Then
            If TimeSpanString.Length > 1 Then TimeSpanString.Append(", ")
            If Not MELRADEX_MsgEnabled Then
               ' Under 5 total minutes without seconds, minutes are shown with one decimal. For
               ' example, 2 minutes 30 seconds gives 2 + 30/60 = "2.5 minutes".
               If Not ShowSeconds AndAlso Interval.TotalMinutes < 5 Then
                  Dim TotalTime As Double = Interval.Minutes + (Interval.Seconds / 60)
                  TimeSpanString.AppendFormat("{0:n1} minutes", TotalTime)
               Else
                  If Interval.Minutes <> 1 Then
                     TimeSpanString.AppendFormat("{0:n0} minutes", Interval.Minutes)
                  Else
                     TimeSpanString.Append("1 minute")
                  End If
               End If
            Else
               If Not ShowSeconds AndAlso Interval.TotalMinutes < 5 Then
                  Dim TotalTime As Double = Interval.Minutes + (Interval.Seconds / 60)
                  TimeSpanString.AppendFormat("{0:n1} minutes", TotalTime)
               Else
                  If Interval.Minutes <> 1 Then
                     TimeSpanString.AppendFormat("{0:n0} minutes", Interval.Minutes)
                  Else
                     TimeSpanString.Append("1 minute")
                  End If
               End If
            End If
         End If
      End If

      'Add Seconds if True was passed for ShowSeconds
      If ShowSeconds Then
         ' Fractional seconds add milliseconds and print three decimals, so 1 s 250 ms gives
         ' "1.250 seconds". With messages enabled, the singular or plural suffix comes from
         ' messages 3880 and 3881.
         If FractionalSeconds Then
            Dim TotalSeconds As Double = Interval.Seconds + (Interval.Milliseconds / 1000)
            If TotalSeconds <> 0 Then
               If TimeSpanString.Length > 1 Then TimeSpanString.Append(", ")
               TimeSpanString.Append(TotalSeconds.ToString("0.000"))
               If Not MELRADEX_MsgEnabled Then
                  If TotalSeconds <> 1 Then
                     TimeSpanString.Append(" seconds")
                  Else
                     TimeSpanString.Append(" second")
                  End If
               Else
                  If TotalSeconds <> 1 Then
                     TimeSpanString.Append(MELRADEX_Msg(3880))
                  Else
                     TimeSpanString.Append(MELRADEX_Msg(3881))
                  End If
               End If
            End If
         Else
            If Interval.Seconds <> 0 Then
               If TimeSpanString.Length > 1 Then TimeSpanString.Append(", ")
               TimeSpanString.Append(Interval.Seconds.ToString)
               If Not MELRADEX_MsgEnabled Then
                  If Interval.Seconds <> 1 Then
                     TimeSpanString.Append(" seconds")
                  Else
                     TimeSpanString.Append(" second")
                  End If
               Else
                  If Interval.Seconds <> 1 Then
                     TimeSpanString.Append(MELRADEX_Msg(3880))
                  Else
                     TimeSpanString.Append(MELRADEX_Msg(3881))
                  End If
               End If
            End If
         End If
      End If
      Return TimeSpanString.ToString
   End Function

#End Region




#Region "   D e s c r i b e   E s t i m a t e"

   '*************************************************************************************
   '**********************   S P I  _ D E S C R I B E _ E S T I M A T E   ***************
   '*************************************************************************************
   'Convert a provided estimate into a string that describes that estimate.
   Public Function MELRADEX_DescribeEstimate(ByRef Estimate As TimeSpan) As String
      ' Estimates at or below MELRADEX_MinimumEstimate (5 seconds unless changed) give an empty
      ' string.
      If Estimate <= MELRADEX_MinimumEstimate Then Return ""
      ' Picks the single largest unit with a count above 1, and each smaller unit folds in the
      ' larger ones. A span of exactly one day and a few hours therefore falls through to hours,
      ' for example 1 d 3 h gives 27 hours. Seconds are rounded by adding 5 and then truncating to
      ' a multiple of EVENTLOG_AUDIT_FAILURE.
      Dim EstTotDays As Integer = Estimate.Days
      ' Both branches use the same messages 2353 to 2356. One formats with String.Format, the
      ' other passes the count to MELRADEX_Msg.
      If Not MELRADEX_MsgEnabled Then
         'A day or more?
         If EstTotDays > 1 Then
            Return String.Format(MELRADEX_Msg(2353), EstTotDays)
            'A day?, more than an hour?
         End If
         Dim EstTotHours As Integer = Estimate.Hours + EstTotDays * 24
         If EstTotHours > 1 Then
            Return String.Format(MELRADEX_Msg(2354), EstTotHours)
         End If
         Dim EstTotMinutes As Integer = Estimate.Minutes + EstTotHours * 60
         If EstTotMinutes > 1 Then
            Return String.Format(MELRADEX_Msg(2355), EstTotMinutes)
         End If
         Dim EstTotSeconds As Integer = Estimate.Seconds + EstTotMinutes * 60
         EstTotSeconds = ((EstTotSeconds + 5) \ EVENTLOG_AUDIT_FAILURE) * EVENTLOG_AUDIT_FAILURE
         Return String.Format(MELRADEX_Msg(2356), EstTotSeconds)
      Else
         'A day or more?
         If EstTotDays > 1 Then
            Return MELRADEX_Msg(2353, EstTotDays)
            'A day?, more than an hour?
         End If
         Dim EstTotHours As Integer = Estimate.Hours + EstTotDays * 24
         If EstTotHours > 1 Then
            Return MELRADEX_Msg(2354, EstTotHours)
         End If
         Dim EstTotMinutes As Integer = Estimate.Minutes + EstTotHours * 60
         If EstTotMinutes > 1 Then
            Return MELRADEX_Msg(2355, EstTotMinutes)
         End If
         Dim EstTotSeconds As Integer = Estimate.Seconds + EstTotMinutes * 60
         EstTotSeconds = ((EstTotSeconds + 5) \ EVENTLOG_AUDIT_FAILURE) * EVENTLOG_AUDIT_FAILURE
         Return MELRADEX_Msg(2356, EstTotSeconds)
      End If
   End Function

#End Region

#Region "   D i s p l a y I t e m "

   ''' <summary>
   ''' Empties the text inside each parenthesis pair but keeps the parentheses, so "a(b)c" becomes
   ''' "a()c". After a "(" the scan jumps to the next ")", so any "(" in between is skipped. An
   ''' unclosed "(" keeps the rest of the string, so "a(b" is returned unchanged. Null or empty
   ''' input gives "".
   ''' </summary>
   Public Shared Function MELRADEX_RemoveStringsInParens(InString As String) As String
      If Len(InString) = 0 Then Return ""
      Dim OutString As New StringBuilder(256)
      Dim CurStart As Integer = 0
      Dim CurIndex As Integer = 0
      While True
         CurIndex = InString.IndexOf("("c, CurIndex)
         If CurIndex < 0 Then Exit While
         CurIndex += 1
         ' CurIndex was moved past the "(", so the copied text includes the "(" itself.
         OutString.Append(InString.Substring(CurStart, CurIndex - CurStart))
         CurStart = CurIndex
         CurIndex = InString.IndexOf(")"c, CurIndex)
         If CurIndex < 0 Then Exit While
         ' CurStart now points at the ")", so the next copy or the final tail starts with the
         ' closing parenthesis.
         CurStart = CurIndex
      End While
      If CurStart < InString.Length Then OutString.Append(InString.Substring(CurStart))
      Return OutString.ToString
   End Function

   Public Function MELRADEX_DisplayObject(Obj As Object) As String
      Return DisplayObject(Obj)
   End Function
   ''' <summary>
   ''' Marks null and database-null values explicitly, so they are not confused with an empty
   ''' string.
   ''' </summary>
   Public Shared Function DisplayObject(Obj As Object) As String
      Dim ReturnString As String
      If Obj Is Nothing Then
         ReturnString = "<Nothing>"
      ElseIf IsDBNull(Obj) Then
         ReturnString = "<DBNull>"
      Else
         ReturnString = Obj.ToString
      End If

      Return ReturnString
   End Function

#End Region


   ''' <summary>
   ''' The session id is stored per thread in that thread's status record. Assigning Nothing stores
   ''' "".
   ''' </summary>
   Public Property ThreadSessionId() As String
      Get
         Return CurrentThreadStatus.SessionId
      End Get
      Set(ByVal Value As String)
         CurrentThreadStatus.SessionId = If(Value, "")
      End Set
   End Property

   ''' <summary>
   ''' Gets or creates the calling thread's status record, keyed by ManagedThreadId, with its task
   ''' id and session id empty and its flow stack preset to 30 entries. The lookup is retried when a
   ''' ThreadAbortException interrupts it, so the caller never receives Nothing.
   ''' </summary>
   Private ReadOnly Property CurrentThreadStatus As ThreadStatus
      Get
         Dim CurStatus As ThreadStatus = Nothing
         While CurStatus Is Nothing
            Try
               CurStatus = Nothing
               SyncLock m_ThreadListLock
                  If Not m_ThreadList.TryGetValue(Thread.CurrentThread.ManagedThreadId, CurStatus) Then
                     CurStatus = New ThreadStatus
                     With CurStatus        '   I N I T I A L I Z A T I O N    
                        .cMELRADEXLog = Nothing
                        .LogTaskId = ""
                        .ProgFlow = New List(Of ProgFlowStackEntry)        'Used to hold ProgFlow ErrTraps while routines are running
                        .ProgFlow.Capacity = 30
                        .SessionId = ""
                        .ThreadException = New MELRADEXException(Me, "", False, 0)
                     End With
                     m_ThreadList.Add(Thread.CurrentThread.ManagedThreadId, CurStatus)
                  End If
               End SyncLock
            Catch ex As ThreadAbortException
               CurStatus = Nothing
            End Try
         End While
         Return CurStatus
      End Get
   End Property


   ''' <summary>
   ''' Call this before a thread ends, so its record leaves m_ThreadList. A private thread log (no
   ''' task id) is disposed. A shared task log or the application log is only told that the thread
   ''' is releasing, because other threads may still use it.
   ''' </summary>
   Public Sub ThreadRelease()
      Dim CurStatus As ThreadStatus = Nothing
      Try
         SyncLock m_ThreadListLock
            If m_ThreadList.TryGetValue(Thread.CurrentThread.ManagedThreadId, CurStatus) Then
               m_ThreadList.Remove(Thread.CurrentThread.ManagedThreadId)
            End If
         End SyncLock
      Catch ex As ThreadAbortException
      End Try
      If CurStatus IsNot Nothing Then
         If CurStatus.cMELRADEXLog IsNot Nothing Then
            If Len(CurStatus.LogTaskId) = 0 Then
               Dim TaskTempLog As MELRADEXLog = CurStatus.cMELRADEXLog
               CurStatus.cMELRADEXLog = Nothing
               TaskTempLog.Dispose()
            Else
               CurStatus.cMELRADEXLog.ThreadRelease()
            End If
         Else
            m_MELRADEXLog?.ThreadRelease()
         End If
      End If
   End Sub

   Public Function MELRADEX_DisplayDictionary(ByVal Dictionary As IDictionary, Optional SingleLine As Boolean = False) As String
      Return DisplayDictionary(Dictionary, SingleLine)
   End Function
   ''' <summary>
   ''' Writes "key=value" pairs in the dictionary's enumeration order, separated by ", " on one line
   ''' or by newlines otherwise. A Nothing value shows as "(Nothing)" only in multi-line mode, so a
   ''' single line shows "key=". A separator is added only once the builder holds text.
   ''' </summary>
   Public Shared Function DisplayDictionary(ByVal Dictionary As IDictionary, Optional SingleLine As Boolean = False) As String
      Dim Ret As New StringBuilder(512)
      With Ret
         Dim Enumerator As IDictionaryEnumerator = Dictionary.GetEnumerator()
         Dim IE As DictionaryEntry
         While Enumerator.MoveNext
            IE = Enumerator.Current
            If Ret.Length > 0 Then If SingleLine Then .Append(", ") Else .Append(Environment.NewLine)
            .Append(IE.Key.ToString)
            .Append("=")
            If IE.Value Is Nothing Then
               If Not SingleLine Then .Append("(Nothing)")
            Else
               .Append(IE.Value.ToString)
            End If
         End While
      End With
      Return Ret.ToString
   End Function

   Public Function MELRADEX_DisplayCollection(ByVal Collection As ICollection, Optional SingleLine As Boolean = False) As String
      Return DisplayCollection(Collection, SingleLine)
   End Function
   ''' <summary>
   ''' Uses the same separator rules as DisplayDictionary. In single-line mode Nothing items add
   ''' nothing, except that a leading Nothing adds a space. That space makes later items get a
   ''' separator.
   ''' </summary>
   Public Shared Function DisplayCollection(ByVal Collection As ICollection, Optional SingleLine As Boolean = False) As String
      Dim Ret As New StringBuilder(512)
      With Ret
         For Each Value In Collection
            If Ret.Length > 0 Then If SingleLine Then .Append(", ") Else .Append(Environment.NewLine)
            If Value Is Nothing Then
               If Not SingleLine Then
                  .Append("(Nothing)")
               Else
                  'Nothings with no other data returns a space for single line constructs.
                  If .Length = 0 Then .Append(" "c)
               End If
            Else
               .Append(Value.ToString)
            End If
         Next
      End With
      Return Ret.ToString
   End Function

   Public Function MELRADEX_GetComputerName() As String
      Return MachineName.LocalMachine.ComputerName
   End Function

   ''' <summary>
   ''' The name is computed on first read when empty. It is a fixed default when the product id is
   ''' None, a fixed name for the two MFT categories, and otherwise a lookup by id. Setting it to
   ''' empty makes the next read compute it again.
   ''' </summary>
   Public Property ProductName As String
      Get
         If Len(m_ProductName) = 0 Then
            If MELRADEX_ProductId = ProductIds.None Then
               m_ProductName = "MELRADEX"
            Else
               If ProductCategory = ProductCategories.MFTHub OrElse ProductCategory = ProductCategories.MFTServer Then
                  m_ProductName = "SureSync MFT"
               Else
                  m_ProductName = MELRADEX_ProductNameFromId(MELRADEX_ProductId)
               End If
            End If
         End If
         Return m_ProductName
      End Get
      Set(ByVal Value As String)
         m_ProductName = Value
      End Set
   End Property

   ''' <summary>
   ''' Set only by the constructor.
   ''' </summary>
   Public ReadOnly Property MELRADEX_ProgramName() As String
      Get
         Return m_ProgramName
      End Get
   End Property

   ''' <summary>
   ''' Passes False so the managed cleanup inside Dispose(Boolean) runs, then suppresses
   ''' finalization.
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(False)
      GC.SuppressFinalize(Me)
   End Sub
   ''' <summary>
   ''' Cleanup runs only when FromFinalize is False, and every exception is swallowed so disposal
   ''' never throws. Each loop takes one log out of a dictionary under the lock, then disposes it
   ''' outside the lock, until none are left.
   ''' </summary>
   Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
      Try
         If Not FromFinalize Then
            Dim TraceStk As Integer = MELRADEX_RoutinePush("MELRADEXCommon.Dispose", -2)
            MELRADEX_RoutinePop(TraceStk)
            Dim MELRADEXLog_ As MELRADEXLog
            While True
               MELRADEXLog_ = Nothing
               'Remove thread logs for all threads.
               SyncLock m_ThreadListLock
                  ' Removes thread records from the end of m_ThreadList. The pass stops at the
                  ' first record that holds a registered task log and unregisters that log, so the
                  ' loop disposes each task log once.
                  For I = m_ThreadList.Count - 1 To 0 Step -1
                     Dim ThreadStatus As ThreadStatus = m_ThreadList.Values(I)
                     m_ThreadList.Remove(m_ThreadList.Keys(I))
                     If ThreadStatus.cMELRADEXLog IsNot Nothing _
                     AndAlso Len(ThreadStatus.LogTaskId) > 0 _
                     AndAlso m_TaskLogs.ContainsKey(ThreadStatus.LogTaskId) _
                     Then
                        MELRADEXLog_ = ThreadStatus.cMELRADEXLog
                        m_TaskLogs.Remove(ThreadStatus.LogTaskId)
                        Exit For
                     End If
                  Next
               End SyncLock
               If MELRADEXLog_ Is Nothing Then Exit While
               MELRADEXLog_.Dispose()

            End While

            While True
               MELRADEXLog_ = Nothing
               'Clean up task tread logs.
               SyncLock m_ThreadListLock
                  ' Drains whatever task logs remain. If one of them is also the application log,
                  ' the field is cleared so it is not disposed twice below.
                  For I = m_TaskLogs.Count - 1 To 0 Step -1
                     MELRADEXLog_ = m_TaskLogs.Values(I).cMELRADEXLog
                     m_TaskLogs.Remove(m_TaskLogs.Keys(I))
                     If MELRADEXLog_ IsNot Nothing Then Exit For
                  Next
               End SyncLock
               If MELRADEXLog_ Is Nothing Then Exit While
               If MELRADEXLog_ Is m_MELRADEXLog Then m_MELRADEXLog = Nothing
               MELRADEXLog_.Dispose()
            End While


            ' Unhooks only the handlers the constructor hooked, as recorded in
            ' m_TrappingUnhandledExceptions.
            If m_TrappingUnhandledExceptions Then
               Try
                  RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
                  RemoveHandler TaskScheduler.UnobservedTaskException, AddressOf HandleUnobserveredTaskExceptions
                  m_TrappingUnhandledExceptions = False
               Catch ex As Exception

               End Try
            End If

            If m_MELRADEXLog IsNot Nothing Then
               ' The memory report is written before the application log is disposed, when debug
               ' mode or memory statistics are on.
               If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then m_MELRADEXLog.InsertMsg(MELRADEX_MemoryReport(), True, True)
               Dim TempLog As MELRADEXLog = m_MELRADEXLog
               m_MELRADEXLog = Nothing
               TempLog.Dispose()
            End If
            If IsMELRADEXCommonInitialized Then
               ' The shared instance is cleared only if it is this object.
               If cMELRADEX Is Me Then cMELRADEX = Nothing
            End If
         End If
      Catch ex As Exception

      End Try

   End Sub

   ''' <summary>
   ''' Returns the calling thread's own log (task log or thread log) when it has one. Otherwise it
   ''' returns the application log, created on first use.
   ''' </summary>
   Public ReadOnly Property cMELRADEXLog As MELRADEXLog
      Get
         Dim CurThreadStatus As ThreadStatus = CurrentThreadStatus
         If CurThreadStatus.cMELRADEXLog IsNot Nothing Then Return CurThreadStatus.cMELRADEXLog
         If m_MELRADEXLog Is Nothing Then
            m_MELRADEXLog = New MELRADEXLog(Me, "", "AppLog", ".MELRADEX_Log")
         End If
         Return m_MELRADEXLog
      End Get
   End Property

   ''' <summary>
   ''' Reading the id refreshes its task log's LogTaskId_LastAccess timestamp.
   ''' </summary>
   Public Property LogTaskId As String
      Get
         SyncLock m_ThreadListLock
            Dim CurStatus As ThreadStatus = CurrentThreadStatus
            If Len(CurStatus.LogTaskId) > 0 AndAlso m_TaskLogs.ContainsKey(CurStatus.LogTaskId) Then
               m_TaskLogs(CurStatus.LogTaskId).LogTaskId_LastAccess = DateTime.UtcNow
            End If
            Return CurStatus.LogTaskId
         End SyncLock
      End Get
      Set(ByVal Value As String)
         ' A non-empty id gets or creates the task log shared by every thread using that id, with
         ' its file name prefixed by the id. The thread's log then points to it. An empty id
         ' detaches only a task log, so a private thread log is kept. Nothing is stored as "".
         Dim CurStatus As ThreadStatus = CurrentThreadStatus
         If Len(Value) > 0 Then
            SyncLock m_ThreadListLock
               Dim CurTaskLog As TaskLogStatus = Nothing
               If Not m_TaskLogs.TryGetValue(Value, CurTaskLog) Then
                  CurTaskLog = New TaskLogStatus
                  CurTaskLog.cMELRADEXLog = New MELRADEXLog(Me, "", "AppLog", ".MELRADEX_Log")
                  CurTaskLog.cMELRADEXLog.LogFileNamePrefix = Value
                  m_TaskLogs.Add(Value, CurTaskLog)
               End If
               CurStatus.cMELRADEXLog = CurTaskLog.cMELRADEXLog
               CurTaskLog.LogTaskId_LastAccess = DateTime.UtcNow
            End SyncLock
         ElseIf Len(CurStatus.LogTaskId) > 0 Then
            CurStatus.cMELRADEXLog = Nothing
         End If
         CurStatus.LogTaskId = If(Value, "")
      End Set
   End Property


   Public Sub LogTaskIdClose()
      Dim CurStatus As ThreadStatus = CurrentThreadStatus
      LogTaskIdClose(CurStatus.LogTaskId)
   End Sub

   ''' <summary>
   ''' Unregisters the task log, clears the id and log of every thread still using it, and then
   ''' disposes the log outside the lock. An empty id does nothing.
   ''' </summary>
   Public Sub LogTaskIdClose(CurLogTaskId As String)
      If Len(CurLogTaskId) > 0 Then
         Dim LogToBeClosed As MELRADEXLog = Nothing
         SyncLock m_ThreadListLock
            'Find the task in the task dictionary.
            Dim CurTaskLog As TaskLogStatus = Nothing
            If m_TaskLogs.TryGetValue(CurLogTaskId, CurTaskLog) Then
               LogToBeClosed = CurTaskLog.cMELRADEXLog
               m_TaskLogs.Remove(CurLogTaskId)
            End If
            For Each ThreadLogStatus In m_ThreadList.Values
               If ThreadLogStatus.LogTaskId = CurLogTaskId Then
                  ThreadLogStatus.LogTaskId = ""
                  ThreadLogStatus.cMELRADEXLog = Nothing
               End If
            Next
         End SyncLock
         If LogToBeClosed IsNot Nothing Then
            LogToBeClosed.Dispose()
            LogToBeClosed = Nothing
         End If
      End If
   End Sub


   ''' <summary>
   ''' True only when the thread holds a private log rather than a task log.
   ''' </summary>
   Public Property ThreadLog() As Boolean
      Get
         Dim CurStatus As ThreadStatus = CurrentThreadStatus
         Return (CurStatus.cMELRADEXLog IsNot Nothing AndAlso Len(CurStatus.LogTaskId) = 0)
      End Get
      Set(ByVal Value As Boolean)
         Dim CurStatus As ThreadStatus = CurrentThreadStatus
         ' Turning this on leaves any task log first. A new private log copies the extension,
         ' prefix and date-first naming of the application log when one exists. Turning it off
         ' disposes the log the thread holds and detaches it.
         If Value Then
            If Len(CurStatus.LogTaskId) > 0 Then
               CurStatus.LogTaskId = ""
               CurStatus.cMELRADEXLog = Nothing
            End If
            If CurStatus.cMELRADEXLog Is Nothing Then
               CurStatus.cMELRADEXLog = New MELRADEXLog(Me, "", "AppLog", ".MELRADEX_Log")
               If m_MELRADEXLog IsNot Nothing Then
                  With CurStatus.cMELRADEXLog
                     .LogFileNameExtension = m_MELRADEXLog.LogFileNameExtension
                     .LogFileNamePrefix = m_MELRADEXLog.LogFileNamePrefix
                     .StartFileNameWithDate = m_MELRADEXLog.StartFileNameWithDate
                  End With
               End If
            End If
         ElseIf CurStatus.cMELRADEXLog IsNot Nothing Then
            Dim TempLog As MELRADEXLog = CurStatus.cMELRADEXLog
            CurStatus.cMELRADEXLog = Nothing
            TempLog.Dispose()
         End If
      End Set
   End Property


   ''' <summary>
   ''' The id, product, version and interface settings are stored first, because everything after
   ''' this may use them.
   ''' </summary>
   Public Sub New(ProductName As String, ProductId As ProductIds, ProductVersion As String, AssemblyVersion As String _
                  , Optional HasUserInterface As Boolean = True, Optional ProgramId As MELRADEXProgramIds = MELRADEXProgramIds.Unknown)
      InstanceId = Guid.NewGuid
      m_ProductName = ProductName
      _ProductId = ProductId
      _MELRADEXProgramId = ProgramId
      m_ProductVersion = ProductVersion
      m_AssemblyVersion = AssemblyVersion
      m_NoUserInterface = Not HasUserInterface

      Try
         ' The program name is the executable's file name without its extension: the entry
         ' assembly's where there is one (under Mono MainModule is the mono binary), else
         ' MainModule's. A name with no dot makes Substring throw, which also falls back to "MELRADEX".
         m_ProgramName = MELRADEX_GetFileFromPath(If(Reflection.Assembly.GetEntryAssembly()?.Location, Process.GetCurrentProcess.MainModule.FileName))
         m_ProgramName = m_ProgramName.Substring(0, m_ProgramName.LastIndexOf("."c))
      Catch ex As Exception
         m_ProgramName = "MELRADEX"
      End Try

      ' The first instance created becomes the shared cMELRADEX.
      If Not IsMELRADEXCommonInitialized Then cMELRADEX = Me

      ' Registers a fixed token with the message system.
      MELRADEX_MsgToken(-4207955002383636410L, True)


      Try
         ' Throwing mode sends Windows Forms thread exceptions to the handlers below. The call
         ' throws if windows already exist, which is why that error is ignored.
         Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
      Catch ex As Exception

      End Try

      Try
         ' The process-wide handlers are hooked only from a foreground thread named "Main Thread".
         ' The flag records that, so Dispose unhooks them.
         If Thread.CurrentThread.Name = "Main Thread" AndAlso Not Thread.CurrentThread.IsBackground Then
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler

            AddHandler TaskScheduler.UnobservedTaskException, AddressOf HandleUnobserveredTaskExceptions
            m_TrappingUnhandledExceptions = True
         End If
      Catch ex As Exception

      End Try
   End Sub

   ''' <summary>
   ''' The attributes let the handler also receive corrupted-state exceptions. It logs the
   ''' exception, notifies with critical style when the process is terminating, and dumps the trace
   ''' stacks of all tasks.
   ''' </summary>
   <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions, System.Security.SecurityCritical()> _
   Private Sub UnhandledExceptionHandler(sender As Object, args As UnhandledExceptionEventArgs)
      MELRADEX_ErrAttach(0, String.Format("Unhandled Exception, IsTerminating={0}", args.IsTerminating), True, False, -1, False, EventSeverity.Event_AppFail _
                    , EventCategory.Exception, args.ExceptionObject, "")
      MELRADEX_DebugNotify("", If(args.IsTerminating, MsgBoxStyle.Critical, MsgBoxStyle.Exclamation), False)
      DumpWrapTracesForAllTasks()
   End Sub

   Private Sub HandleUnobserveredTaskExceptions(sender As Object, args As UnobservedTaskExceptionEventArgs)
      Try
         ' Marking the exception observed stops it from being escalated into a process crash. It
         ' is then logged, and the last exception is written to the event log.
         args.SetObserved()
         MELRADEX_ErrAttach(0, "UnobservedTaskException caught. ", True, False, -1, False, EventSeverity.Event_AppFail _
                       , EventCategory.Exception, args.Exception, "")
         MELRADEX_LogEvent(MELRADEXErr_LastException.ToString, EventLogEntryType.Error, 0)
         DumpWrapTracesForAllTasks()
      Catch ex As Exception

      End Try
   End Sub


   ''' <summary>
   ''' Changing the id also resets _ProductCategory to None.
   ''' </summary>
   Public Property MELRADEX_ProductId() As ProductIds
      Get
         Return _ProductId
      End Get
      Set(ByVal Value As ProductIds)
         _ProductId = Value
         _ProductCategory = ProductCategories.None
      End Set
   End Property

End Class
