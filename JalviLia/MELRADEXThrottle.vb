' Keeps process-wide transfer statistics for jobs, tasks, remote machines and the whole system,
' and paces outgoing writes so that configured byte-rate limits are kept. Callers set limits with
' SaveJobInfo and SaveConnectionInfo. The message layer reports each read and write through
' SaveReadStatistics and SaveWriteStatistics, and SaveWriteStatistics then sleeps the writing
' thread for the longest delay that ThrottleWrite asks for at the job, machine or system level. A
' one-second timer turns interval byte counts and the block rates measured by ProcessTimedBlock
' into current, maximum and dynamic limits, then clears the interval counts. All state sits behind
' one shared lock; the instance comes from CreateThrottleClass, and the timer exists only after
' InitializePerformanceCounters.
#Region " Option Statements "

Option Explicit On
Option Strict On

#End Region

Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MELRADEXEnums
Imports ZendaTec

''' <summary>
''' Rates are held in bytes per millisecond throughout, and every trace multiplies them by 8 and
''' labels them Kbps, so a limit of 125 bytes/ms is logged as 1,000 Kbps.
''' </summary>
Public Class MELRADEXThrottle
#Region "Class &  Member Variables"

    Private Const ModuleName As String = "MELRADEXThrottle"
    ''' <summary>
    ''' Floor for any dynamic limit the timer computes, in bytes per millisecond (logged as 500
    ''' Kbps). When a measured maximum rate is below it, no dynamic limit is set at all.
    ''' </summary>
    Private m_SystemMinLimitBytesMS As Double = 62.5
    ''' <summary>
    ''' HighResTimer value when the timer was last started or last processed a tick. ThrottleWrite
    ''' compares against it to see how much of the current interval has passed, and the timer
    ''' handler divides interval byte counts by the time since it.
    ''' </summary>
    Private m_LastTimerStart As Double
    ''' <summary>
    ''' Log task id the timer handler switches to while it runs, since its ticks belong to no job;
    ''' both init methods set it from the context they are given.
    ''' </summary>
    Friend Shared BaseLogTaskId As String

#Region "   Throttle Timer"
    ''' <summary>
    ''' Created once and non-repeating; the Elapsed handler stops it and starts it again at its end,
    ''' so ticks never overlap and each interval begins after the previous tick is processed.
    ''' </summary>
    Private WithEvents m_Timer As Timers.Timer
#End Region

    ''' <summary>
    ''' Log and error context used only by the timer handler; the public methods use the
    ''' MELRADEXCommon argument they are given instead.
    ''' </summary>
    Private m_clsMELRADEX As MELRADEXCommon
    ''' <summary>
    ''' Per-job totals, task sub-totals and per-machine throttle state for that job, keyed by job
    ''' id. Entries are made on first use by SaveJobInfo or any read or write counter and removed by
    ''' ReleaseJob.
    ''' </summary>
    Private m_TransStatsByJob As New Dictionary(Of Guid, TransmissionStats)
    ''' <summary>
    ''' Per-machine entries matched case-insensitively, so machine names taken from message headers
    ''' and the uppercased names from SaveConnectionInfo land on the same entry. Machine entries are
    ''' never removed.
    ''' </summary>
    Private m_TransStatsByEndpoint As New Dictionary(Of String, TransmissionStats)(256, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Totals and limits for all traffic; SaveJobInfo with Guid.Empty as the job id sets its
    ''' limits.
    ''' </summary>
    Private m_TransStatsForSystem As New TransmissionStats
    ''' <summary>
    ''' The single instance; Nothing until CreateThrottleClass runs.
    ''' </summary>
    Private Shared _cMELRADEXThrottle As MELRADEXThrottle = Nothing
    ''' <summary>
    ''' Passed to MELRADEX_RoutinePush by the timer handler. It becomes 1 when debug mode or
    ''' throttle logging is on and is never lowered again.
    ''' </summary>
    Private Shared _RoutineTraceLevel As Int32 = 0
    ''' <summary>
    ''' One shared lock guards every dictionary and counter of the instance, and the timer handler
    ''' takes it too, so statistic updates and interval resets never interleave.
    ''' </summary>
    Private Shared m_LockObj As New Object

    Public Shared ReadOnly Property cMELRADEXThrottle() As MELRADEXThrottle
        Get
            Return _cMELRADEXThrottle
        End Get
    End Property
    Public Shared ReadOnly Property RoutineTraceLevel() As Int32
        Get
            Return _RoutineTraceLevel
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Needed in MELRADEXFileIO when Compress or Encrypt is enabled because 
    ''' the Writer does not have the encoded length when it calls
    ''' </summary>
    ''' <param name="DataLength">The Unencoded data length to calculate the TCP data load for</param>
    ''' <returns>TCP data load for the given data length</returns>
    ''' <remarks></remarks>
    Private Function TCPTransmissionLoad(ByVal DataLength As Int32) As Int32
        ' Each started block of 1460 bytes adds 114 bytes to the count. For 3000 bytes, (2999 \
        ' 1460) + 1 = 3 blocks and 3 * 114 = 342, giving 3342; exactly 1460 bytes is one block and
        ' gives 1574. Integer division truncates toward zero, so a length of 0 still counts one
        ' block and returns 114.
        Return (((DataLength - 1) \ 1460) + 1) * 114 + DataLength
    End Function

#Region "Properties to set debugging and performance counter state"
    ''' <summary>
    ''' Binds the log context only on the first call; later calls keep the first MELRADEXCommon.
    ''' Unlike InitializePerformanceCounters it neither creates nor starts the timer, so interval
    ''' counts and dynamic limits are not refreshed until that method also runs.
    ''' </summary>
    Friend Sub InitForClient(clsMELRADEX As MELRADEXCommon)
        If Me.m_clsMELRADEX Is Nothing Then
            m_clsMELRADEX = clsMELRADEX
            BaseLogTaskId = m_clsMELRADEX.LogTaskId

            ' Route trace messages when log level is set to every throttle event
            If m_clsMELRADEX.DebugMode OrElse (m_clsMELRADEX.cMELRADEXLog.DetailLevel And PelneVex.MELRADEXEnums.LogDetailLevels.Throttle) <> 0 Then
                ' Debug mode forces the Throttle bit into the log detail level, so the throttle
                ' traces elsewhere that test this bit are written, and the timer handler pushes
                ' its routine with level 1.
                m_clsMELRADEX.cMELRADEXLog.DetailLevel = m_clsMELRADEX.cMELRADEXLog.DetailLevel Or PelneVex.MELRADEXEnums.LogDetailLevels.Throttle
                _RoutineTraceLevel = 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Initializes the Throttle Timer
    ''' </summary>
    ''' <param name="clsMELRADEX"></param>
    ''' <remarks></remarks>
    Public Sub InitializePerformanceCounters(ByVal clsMELRADEX As MELRADEXCommon)
        Dim RoutineLevel As Int32
        Try
            ' Always replaces the stored context, unlike InitForClient. A failure in this setup is
            ' reported through a notify message instead of being thrown, and the Finally still
            ' starts the timer.
            RoutineLevel = clsMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".InitializePerformanceCounters", TraceLevel.Info)

            m_clsMELRADEX = clsMELRADEX
            BaseLogTaskId = m_clsMELRADEX.LogTaskId

            ' Route trace messages when log level is set to every throttle event
            If m_clsMELRADEX.DebugMode OrElse (m_clsMELRADEX.cMELRADEXLog.DetailLevel And PelneVex.MELRADEXEnums.LogDetailLevels.Throttle) <> 0 Then
                m_clsMELRADEX.cMELRADEXLog.DetailLevel = m_clsMELRADEX.cMELRADEXLog.DetailLevel Or PelneVex.MELRADEXEnums.LogDetailLevels.Throttle
                _RoutineTraceLevel = 1
            ElseIf m_clsMELRADEX.DebugMode Then
                m_clsMELRADEX.cMELRADEXLog.DetailLevel = m_clsMELRADEX.cMELRADEXLog.DetailLevel Or PelneVex.MELRADEXEnums.LogDetailLevels.Throttle
            End If

            ' Records the effective debug mode and detail level once, when logging is active.
            If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                m_clsMELRADEX.cMELRADEXLog.InsertMsg( _
                    String.Format("DebugMode={0}, DetailLevel={1}", m_clsMELRADEX.DebugMode, CType(m_clsMELRADEX.cMELRADEXLog.DetailLevel, LogDetailLevels).ToString), _
                    True, True)
            End If

        Catch ex As Exception
            clsMELRADEX.MELRADEX_DebugNotify("Performance Counters are probably corrupted. ", MsgBoxStyle.Critical, True)

        Finally
            ' The timer is created only once, under the shared lock, so concurrent calls cannot
            ' create two. A repeated call resets m_LastTimerStart and calls Start again, so the
            ' current interval is timed from this moment.
            SyncLock m_LockObj
                If m_Timer Is Nothing Then
                    m_Timer = New Timers.Timer(1000)
                    m_Timer.AutoReset = False '   The Elapsed event is raised once (instead of repeatedly).
                End If
                m_LastTimerStart = HighResTimer()
                m_Timer.Start()
            End SyncLock

            ' Pops the routine entry pushed above on every path, including when setup failed.
            clsMELRADEX.MELRADEX_RoutinePop(RoutineLevel)

        End Try
    End Sub
#End Region

#Region "Public Methods to Save Transmission Stats"

    ''' <summary>
    ''' Saves Job & Task Info including Stream Names
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveJobInfo(ByVal JobId As Guid, ByVal JobDisplayId As String, ByVal LimitBytesPerMS As Double, ByVal LimitPercentOfNet As Double, clsMELRADEX As MELRADEXCommon)
        ' Stores limits for one job, or for the whole system when JobId is Guid.Empty, and creates
        ' the job entry if no read or write has made it yet. A LimitBytesPerMS of 0 means no fixed
        ' cap in ThrottleWrite. A LimitPercentOfNet of 0 is stored as 1, which the timer treats as
        ' no dynamic limit; a value of 0.5 scales the timer's dynamic limit by one half.
        Try
            Dim TransStats As TransmissionStats = Nothing
            SyncLock m_LockObj
                If JobId = Guid.Empty Then
                    TransStats = m_TransStatsForSystem
                Else
                    If Not m_TransStatsByJob.TryGetValue(JobId, TransStats) Then
                        TransStats = New TransmissionStats
                        TransStats.TransStats.JobId = JobId
                        ' Only job entries get a job-to-machine dictionary; machine and system
                        ' entries leave it Nothing.
                        TransStats.JobEndpointDict = New Dictionary(Of String, EndpointStatsForJob)(256, System.StringComparer.OrdinalIgnoreCase)
                        m_TransStatsByJob.Add(JobId, TransStats)
                    End If
                End If

                With TransStats
                    ' A null display id is kept as an empty string, so traces and the display-id
                    ' length checks see text.
                    .TransStats.JobDisplayId = If(JobDisplayId, "")
                    .LimitBytesPerMS = LimitBytesPerMS
                    .LimitPercentOfNet = LimitPercentOfNet
                    If .LimitPercentOfNet = 0 Then .LimitPercentOfNet = 1
                End With
            End SyncLock

            ' Logging runs after the lock is released, so log output does not hold up other
            ' threads waiting on the lock.
            If clsMELRADEX.cMELRADEXLog.LogIsActive Then
                clsMELRADEX.cMELRADEXLog.InsertMsg("SaveJobInfo: " & TransStats.ToString & vbCrLf & _
                    String.Format("LogDetailLevels={0}", CType(clsMELRADEX.cMELRADEXLog.DetailLevel, LogDetailLevels)), True, True)
            End If

        Catch ex As Exception
            ' Errors are attached to the caller's context and rethrown, so the caller still sees
            ' the failure; the other public methods follow the same pattern.
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Default parameterized property that returns a new, detached copy of a job's totals, or of
    ''' the system totals for Guid.Empty. An unknown job yields a zero-filled result that still
    ''' carries the requested JobId and an empty display id. The copy is filled under the lock, so
    ''' its counters come from one consistent moment.
    ''' </summary>
    Default Public ReadOnly Property StatisticsForJob(ByVal JobId As Guid, ByVal clsMELRADEX As MELRADEXCommon) As TransmissionStatistics
        Get
            Dim RetStats As New TransmissionStatistics
            RetStats.JobId = JobId
            RetStats.JobDisplayId = ""
            Try
                SyncLock m_LockObj
                    Dim TransStats As TransmissionStats = Nothing
                    If JobId = Guid.Empty Then
                        TransStats = m_TransStatsForSystem
                    ElseIf Not m_TransStatsByJob.TryGetValue(JobId, TransStats) Then
                        ' Returning from inside the SyncLock and the Try still releases the lock
                        ' and runs the Finally, so the empty result is logged too.
                        Return RetStats
                    End If
                    RetStats.JobDisplayId = TransStats.TransStats.JobDisplayId

                    RetStats.ReadCount = TransStats.TransStats.ReadCount
                    RetStats.ReadDataBytes = TransStats.TransStats.ReadDataBytes
                    RetStats.ReadEncodedBytes = TransStats.TransStats.ReadEncodedBytes
                    ' URIPath stays empty in job results; only machine results carry a name.
                    RetStats.URIPath = ""
                    RetStats.WriteCount = TransStats.TransStats.WriteCount
                    RetStats.WriteDataBytes = TransStats.TransStats.WriteDataBytes
                    RetStats.WriteEncodedBytes = TransStats.TransStats.WriteEncodedBytes
                End SyncLock

            Catch ex As Exception
                clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
                Throw

            Finally
                If clsMELRADEX.cMELRADEXLog.LogIsActive Then
                    ' The label separates system totals from job totals in the log.
                    If JobId = Guid.Empty Then
                        clsMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForSystem: " & RetStats.ToString, True, True)
                    Else
                        clsMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForJob: " & RetStats.ToString, True, True)
                    End If
                End If
            End Try
            Return RetStats
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy of one machine's counters. Through the ByRef arguments it also returns the
    ''' rate averaged from timed blocks in the last timer interval and the highest rate ever
    ''' measured, both in bytes per millisecond. An unknown machine gives zero counters and zero
    ''' rates, with URIPath set to the uppercased name.
    ''' </summary>
    Public Function StatisticsForEndpoint(clsMELRADEX As MELRADEXCommon, ByVal MachineName As String, ByRef CurrentBytesPerMS As Double, ByRef MaxBytesPerMS As Double) As TransmissionStatistics
        Dim RoutineLevel As Int32
        Try
            RoutineLevel = clsMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".StatisticsForEndpoint", -2)
            ' Uppercasing does not change the case-insensitive lookup, but it makes URIPath match
            ' the names SaveConnectionInfo stores. A null name fails here; the error is attached
            ' and rethrown, and the Finally still pops the routine.
            MachineName = MachineName.ToUpperInvariant
            StatisticsForEndpoint = New TransmissionStatistics
            CurrentBytesPerMS = 0
            MaxBytesPerMS = 0

            With StatisticsForEndpoint
                .URIPath = MachineName
                .JobDisplayId = ""

                SyncLock m_LockObj
                    Dim TransStats As TransmissionStats = Nothing
                    If m_TransStatsByEndpoint.TryGetValue(MachineName, TransStats) Then
                        CurrentBytesPerMS = TransStats.CurrentBytesPerMS
                        MaxBytesPerMS = TransStats.MaxBytesPerMS
                        .ReadCount = TransStats.TransStats.ReadCount
                        .ReadDataBytes = TransStats.TransStats.ReadDataBytes
                        .ReadEncodedBytes = TransStats.TransStats.ReadEncodedBytes
                        .WriteCount = TransStats.TransStats.WriteCount
                        .WriteDataBytes = TransStats.TransStats.WriteDataBytes
                        .WriteEncodedBytes = TransStats.TransStats.WriteEncodedBytes
                    End If
                End SyncLock
                ' Traced only when the Throttle detail bit is set, unlike the job query, which
                ' logs whenever logging is active.
                If clsMELRADEX.cMELRADEXLog.LogIsActive AndAlso (clsMELRADEX.cMELRADEXLog.DetailLevel And PelneVex.MELRADEXEnums.LogDetailLevels.Throttle) <> 0 Then
                    clsMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForEndpoint: " & .ToString, True, True)
                End If
            End With

        Catch ex As Exception
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            clsMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
        End Try
    End Function


    ''' <summary>
    ''' Copies one task's counters from within its job. An unknown job returns an empty result with
    ''' no JobId. A known job with an unknown task returns only the job's display id. A found task
    ''' supplies its own JobId and the display id it captured when its entry was made.
    ''' </summary>
    ReadOnly Property StatisticsForTask(ByVal TaskId As Guid, ByVal JobId As Guid, clsMELRADEX As MELRADEXCommon) As TransmissionStatistics
        Get
            Dim RetStats As New TransmissionStatistics
            RetStats.JobDisplayId = ""
            Try
                SyncLock m_LockObj
                    Dim TransStats As TransmissionStats = Nothing
                    If Not m_TransStatsByJob.TryGetValue(JobId, TransStats) Then
                        Return RetStats
                    End If
                    RetStats.JobDisplayId = TransStats.TransStats.JobDisplayId
                    Dim TaskStats As TransmissionStatistics = Nothing
                    If TransStats.TransStatsByTask.TryGetValue(TaskId, TaskStats) Then
                        ' The task's display id was copied when its entry was created and is not
                        ' updated by a later SaveJobInfo, so it can differ from the job's current
                        ' one.
                        RetStats.JobDisplayId = TaskStats.JobDisplayId
                        RetStats.JobId = TaskStats.JobId
                        RetStats.ReadCount = TaskStats.ReadCount
                        RetStats.ReadDataBytes = TaskStats.ReadDataBytes
                        RetStats.ReadEncodedBytes = TaskStats.ReadEncodedBytes
                        RetStats.URIPath = ""
                        RetStats.WriteCount = TaskStats.WriteCount
                        RetStats.WriteDataBytes = TaskStats.WriteDataBytes
                        RetStats.WriteEncodedBytes = TaskStats.WriteEncodedBytes
                    End If
                End SyncLock

            Catch ex As Exception
                clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
                Throw

            Finally
                If clsMELRADEX.cMELRADEXLog.LogIsActive AndAlso (clsMELRADEX.cMELRADEXLog.DetailLevel And PelneVex.MELRADEXEnums.LogDetailLevels.Throttle) <> 0 Then
                    clsMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForTask: " & RetStats.ToString, True, True)
                End If
            End Try
            Return RetStats
        End Get
    End Property

    ''' <summary>
    ''' Saves Connection statistics
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveConnectionInfo(ByVal MachineName As String, ByVal LimitBytesPerMS As Double, ByVal LimitPercentOfNet As Double, clsMELRADEX As MELRADEXCommon)
        ' Stores fixed and percentage limits for one remote machine, creating its entry under the
        ' uppercased name if no traffic has made it yet. As in SaveJobInfo, a percentage of 0 is
        ' kept as 1, which leaves the timer's dynamic limit at 0 for this machine. Rates measured
        ' for this entry also drive per-job machine limits through
        ' EndpointStatsForJob.EndpointData.
        Try
            MachineName = MachineName.ToUpperInvariant
            Dim TransStats As TransmissionStats = Nothing

            SyncLock m_LockObj
                If Not m_TransStatsByEndpoint.TryGetValue(MachineName, TransStats) Then
                    TransStats = New TransmissionStats
                    TransStats.TransStats.URIPath = MachineName
                    TransStats.TransStats.JobDisplayId = ""
                    m_TransStatsByEndpoint.Add(MachineName, TransStats)
                End If

                With TransStats
                    .LimitBytesPerMS = LimitBytesPerMS
                    .LimitPercentOfNet = LimitPercentOfNet
                    If .LimitPercentOfNet = 0 Then .LimitPercentOfNet = 1
                End With
            End SyncLock

            If clsMELRADEX.cMELRADEXLog.LogIsActive Then
                clsMELRADEX.cMELRADEXLog.InsertMsg("SaveConnectionInfo: " & TransStats.ToString, True, True)
            End If

        Catch ex As Exception
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        End Try
    End Sub


#Region "Friend Methods to Save Transmission Stats - Cannot be called outside this Class or Assembly"

    ''' <summary>
    ''' Counts one received message toward its job, task, sending machine and the system. When that
    ''' machine has a timed write block running, it hands the message to ProcessTimedBlock to
    ''' measure the link rate. TraceMsg and LogDetailLevel are ByRef: PrepJobTracing may replace the
    ''' caller's builder with a fresh one when logging is active, and trace lines are then appended
    ''' to it.
    ''' </summary>
    Friend Sub SaveReadStatistics(clsMELRADEX As MELRADEXCommon, ByVal EncodedBytesRead As Int32, _
                                  ByVal Message As Message, _
                                  ByRef TraceMsg As System.Text.StringBuilder, _
                                  ByRef LogDetailLevel As LogDetailLevels)
        Try
            ' From here on EncodedBytesRead is the estimated wire size; 100 bytes becomes 214, for
            ' example. Read data bytes are counted with this same value, since no unencoded length
            ' is passed to this method.
            EncodedBytesRead = Me.TCPTransmissionLoad(EncodedBytesRead)
            ' Found 6/25/2013 - Some Customer have 4 Net Cards on the Client Some connected others not
            ' The throttle code sometimes makes a message with only one header of "To" 
            ' This sets the IsFault property which indicates it is not a transmission and can safely be ignored
            ' Return if the message is a fault, this is not a transmission
            ' Return if The message is empty, this is not a transmission
            Dim JobId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, MELRADEXMsgHeader.ReaderWriterKeys.JobId)
            ' Reads take the task id from the TaskIdR key and the machine from SourceMachine,
            ' where writes use TaskId and DestMachine.
            Dim TaskId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, MELRADEXMsgHeader.ReaderWriterKeys.TaskIdR)
            Dim Machine As String = MELRADEXMsgHeader(Of String).ValueFromHeaders(Message.Headers, "SourceMachine")
            ' Fault and empty messages still count toward job and system totals below; only the
            ' machine and timing steps treat them differently.
            Dim WellFormed As Boolean = Not Message.IsEmpty AndAlso Not Message.IsFault

            Dim TransStats As TransmissionStats = Nothing
            Dim TaskStats As TransmissionStatistics = Nothing
            Dim EndpointStats As TransmissionStats = Nothing
            Dim SetTransJobEndpointStats As Boolean = False
            ' Starts from the current log task id. For PowerShell or managed clients it is
            ' replaced by the job's display id once that is known, so the log lines are tagged
            ' with the job.
            Dim CurrentTaskId As String = clsMELRADEX.LogTaskId

            ' A message without a JobId header is not counted anywhere, not even in the system
            ' totals; it can only be traced.
            If JobId <> Guid.Empty Then
                SyncLock m_LockObj
                    If Not m_TransStatsByJob.TryGetValue(JobId, TransStats) Then
                        TransStats = New TransmissionStats
                        TransStats.TransStats.JobId = JobId
                        TransStats.TransStats.JobDisplayId = ""
                        ' A job first seen through traffic has no fixed limit and no percentage
                        ' limit until SaveJobInfo sets them.
                        TransStats.LimitPercentOfNet = 1.0
                        TransStats.JobEndpointDict = New Dictionary(Of String, EndpointStatsForJob)(256, System.StringComparer.OrdinalIgnoreCase)
                        m_TransStatsByJob.Add(JobId, TransStats)
                    End If
                    With TransStats
                        With .TransStats
                            .ReadCount += 1										                                    'Increment the stream segment read count
                            .ReadEncodedBytes += EncodedBytesRead				                                        'Increment the Stream bytes read Count
                            If Len(.JobDisplayId) > 0 AndAlso (clsMELRADEX.MELRADEXProgramId = MELRADEXProgramIds.PowershellClient OrElse clsMELRADEX.MELRADEXProgramId = MELRADEXProgramIds.ManagedClient) Then
                                CurrentTaskId = .JobDisplayId
                            End If
                            .ReadDataBytes += EncodedBytesRead
                        End With

                        ' BytesInInterval feeds ThrottleWrite's interval check and the timer's
                        ' observed-rate calculation; the timer clears it on each tick.
                        .BytesInInterval += EncodedBytesRead
                        If TaskId <> Guid.Empty Then
                            If Not .TransStatsByTask.TryGetValue(TaskId, TaskStats) Then
                                TaskStats = New TransmissionStatistics
                                TaskStats.JobId = JobId
                                TaskStats.JobDisplayId = .TransStats.JobDisplayId
                                .TransStatsByTask.Add(TaskId, TaskStats)
                            End If

                            With TaskStats
                                .ReadCount += 1										                            'Increment the stream segment read count
                                .ReadEncodedBytes += EncodedBytesRead				                            'Increment the Stream bytes read Count
                                .ReadDataBytes += EncodedBytesRead				                            'Increment the Stream bytes read Count
                            End With
                        End If
                    End With

                    With m_TransStatsForSystem
                        With .TransStats
                            .ReadCount += 1										                                    'Increment the stream segment read count
                            .ReadEncodedBytes += EncodedBytesRead				                                        'Increment the Stream bytes read Count
                            .ReadDataBytes += EncodedBytesRead
                        End With

                        .BytesInInterval += EncodedBytesRead
                        ' System LastWriteReadBytes grows with every read, so the system's block
                        ' wait in ThrottleWrite covers both directions. While a system limit is
                        ' set, each write resets it to that write's size.
                        .LastWriteReadBytes += EncodedBytesRead
                    End With

                    ' For a fault or empty message, the bytes go only to machines whose timed
                    ' block is running, lengthening their block wait. Exit Sub then leaves the
                    ' lock and the method at once, with no tracing.
                    If Not WellFormed Then
                        For Each EndpointStats In m_TransStatsByEndpoint.Values
                            If EndpointStats.TimedMsgNumber > 0 Then
                                With EndpointStats
                                    .LastWriteReadBytes += EncodedBytesRead
                                    SetTransJobEndpointStats = True
                                End With
                            End If
                        Next
                        Exit Sub
                    End If

                    ' Header machine names are used as given. The case-insensitive dictionary
                    ' matches them to the uppercased names from SaveConnectionInfo, but a new
                    ' entry created here keeps the header's spelling in URIPath.
                    If Len(Machine) > 0 Then
                        If Not m_TransStatsByEndpoint.TryGetValue(Machine, EndpointStats) Then
                            EndpointStats = New TransmissionStats
                            EndpointStats.TransStats.URIPath = Machine
                            EndpointStats.TransStats.JobDisplayId = ""
                            EndpointStats.LimitPercentOfNet = 1.0
                            m_TransStatsByEndpoint.Add(Machine, EndpointStats)
                        End If

                        With EndpointStats
                            With .TransStats
                                .ReadCount += 1										                                    'Increment the stream segment read count
                                .ReadEncodedBytes += EncodedBytesRead				                                        'Increment the Stream bytes read Count
                                .ReadDataBytes += EncodedBytesRead
                            End With
                            .BytesInInterval += EncodedBytesRead
                            ' Bytes read from this machine lengthen the block wait computed for
                            ' its next write in ThrottleWrite.
                            .LastWriteReadBytes += EncodedBytesRead
                        End With

                        If Not EndpointStats Is Nothing Then
                            Dim EndpointJobStats As EndpointStatsForJob = Nothing
                            ' Links this job to the machine's shared entry, so the timer can
                            ' derive a per-job limit from that machine's measured rates. The link
                            ' is made on the first read or write between the two.
                            If Not TransStats.JobEndpointDict.TryGetValue(Machine, EndpointJobStats) Then
                                EndpointJobStats = New EndpointStatsForJob
                                EndpointJobStats.EndpointData = EndpointStats
                                TransStats.JobEndpointDict.Add(Machine, EndpointJobStats)
                            End If

                            With EndpointJobStats
                                .BytesInInterval += EncodedBytesRead
                                .LastWriteReadBytes += EncodedBytesRead
                            End With
                        End If

                        ' A positive TimedMsgNumber means a large write to this machine is being
                        ' timed, and this read may carry its acknowledgement.
                        If EndpointStats.TimedMsgNumber > 0 Then
                            SetTransJobEndpointStats = True
                        End If
                    End If
                End SyncLock
            End If

            ' Runs after the lock is released. The log task id and the trace buffer are prepared
            ' before any tracing, and the buffer exists only when logging is active.
            If Len(CurrentTaskId) > 0 Then
                clsMELRADEX.LogTaskId = CurrentTaskId
                Me.PrepJobTracing(clsMELRADEX, TraceMsg, LogDetailLevel)
            End If

            If Not TraceMsg Is Nothing Then
                ' The r: prefix is put in front of the element names GetMessageNumber and
                ' GetSeqAck look for, so only elements written with that prefix are matched.
                Me.TraceMessageHeaders(clsMELRADEX, Message, TraceMsg, LogDetailLevel, "r:")
                If Not TransStats Is Nothing Then
                    If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                    TraceMsg.AppendFormat("MELRADEXThrottle.SaveReadStatistics JobId={0}, EncodedBytesRead={1:n0}, Total Job Reads={2:n0}, Total Job Read Bytes={3}", JobId.ToString, EncodedBytesRead, TransStats.TransStats.ReadCount, _
                        clsMELRADEX.MELRADEX_FormatByteCount(TransStats.TransStats.ReadEncodedBytes, False))
                End If
                If Not TaskStats Is Nothing Then
                    If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                    TraceMsg.AppendFormat("MELRADEXThrottle.SaveReadStatistics TaskId={0}, EncodedBytesRead={1:n0}, Total Task Reads={2:n0}, Total Task Read Bytes={3}", TaskId.ToString, EncodedBytesRead, TaskStats.ReadCount, _
                        clsMELRADEX.MELRADEX_FormatByteCount(TaskStats.ReadEncodedBytes, False))
                End If
                If Not EndpointStats Is Nothing Then
                    If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                    TraceMsg.AppendFormat("MELRADEXThrottle.SaveReadStatistics Machine={0}, EncodedBytesRead={1:n0}, Total Endpoint Reads={2:n0}, Total Endpoint Read Bytes={3}", Machine, EncodedBytesRead, EndpointStats.TransStats.ReadCount, _
                        clsMELRADEX.MELRADEX_FormatByteCount(EndpointStats.TransStats.ReadEncodedBytes, False))
                End If
                If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                TraceMsg.AppendFormat("MELRADEXThrottle.SaveReadStatistics EncodedBytesRead={0:n0}, Total System Reads={1:n0}, Total System Read Bytes={2}, TransStatsByJob.Count={3:n0}", EncodedBytesRead, m_TransStatsForSystem.TransStats.ReadCount, _
                    clsMELRADEX.MELRADEX_FormatByteCount(m_TransStatsForSystem.TransStats.ReadEncodedBytes, False), m_TransStatsByJob.Count)
            End If

            ' Runs outside the lock; EndpointStats here is the sending machine's entry.
            If SetTransJobEndpointStats Then
                Me.ProcessTimedBlock(EndpointStats, Message, TraceMsg, LogDetailLevel, EncodedBytesRead, clsMELRADEX)
            End If
        Catch ex As Exception
            ' Any failure turns on debug mode and starts the log, so later traffic is traced in
            ' detail, before the error is attached and rethrown.
            clsMELRADEX.DebugMode = True
            clsMELRADEX.cMELRADEXLog.LogStart(True, True)
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' If a timed transfer is in progress then complete the measuring the transfer speed
    ''' </summary>
    ''' <param name="EndpointStats">The stats for the Endpoint for TimedMsg information</param>
    ''' <param name="Message">The message to obtain the sequence number from</param>
    ''' <param name="TraceMsg">The log entry</param>
    ''' <param name="LogDetailLevel">The LogLevel</param>
    ''' <param name="EncodedBytesRead">Encoded bytes read</param>
    ''' <remarks></remarks>
    Private Sub ProcessTimedBlock(ByVal EndpointStats As TransmissionStats, ByVal Message As Message, _
        ByVal TraceMsg As System.Text.StringBuilder, ByVal LogDetailLevel As LogDetailLevels, ByVal EncodedBytesRead As Int32, ByVal clsMELRADEX As MELRADEXCommon)
        ' The Finally clears TimedMsgNumber on every path, including the early returns, so each
        ' timed block ends with the first read handed here, whether or not that read produced a
        ' rate.
        Dim MsgNumLow As Int64
        Try
            With EndpointStats
                ' Bytes read since the block started are added to the byte total in the rate
                ' below.
                .TimedMsgReadBytes += EncodedBytesRead

                Dim SessionId As String = Nothing
                ' Parses the acknowledgement range: AckMsgNumHi is its upper bound, MsgNumLow its
                ' lower bound, and SessionId the acknowledged sequence.
                Dim AckMsgNumHi As Int64 = Me.GetSeqAck(Message, MsgNumLow, SessionId, "r:")
                ' A reply that has not yet acknowledged the timed message, or that belongs to
                ' another sequence, gives no rate; the Finally still ends the timing.
                If AckMsgNumHi < .TimedMsgNumber OrElse SessionId <> .TimedMsgSessionId Then Exit Sub
                Dim ContractDuration As Double = HighResTimer() - .TimedMsgStart

                ' Do not process if the fast message arrived here after the next segment was sent.
                ' Also set the transmission block rate to zero if the timer expired
                If MsgNumLow > .TimedMsgNumber OrElse ContractDuration > 1000 Then
                    .TimedMsgNumber = 0
                    Exit Sub
                End If

                ' Counts every message from the timed one up to AckMsgNumHi as being as large as
                ' the timed one. With TimedMsgBytes 50,000, TimedMsgNumber 10, AckMsgNumHi 12 and
                ' 2,000 read bytes over 40 ms, the rate is (50,000 * 3 + 2,000) / 40 = 3,800
                ' bytes/ms, traced as 30,400 Kbps.
                Dim NewTransferRate As Double = (.TimedMsgBytes * (AckMsgNumHi - .TimedMsgNumber + 1) + .TimedMsgReadBytes) / ContractDuration
                ' Each rate is summed with a count, and the timer averages them into
                ' CurrentBytesPerMS and clears both on every tick.
                .TimedMsgBytesMSAccum += NewTransferRate
                .TimedMsgBytesCount += 1
                ' MaxBytesPerMS only rises, here and in the timer, and it is the ceiling the
                ' dynamic limits are derived from.
                If NewTransferRate > .MaxBytesPerMS Then
                    .MaxBytesPerMS = NewTransferRate
                    If TraceMsg IsNot Nothing AndAlso (LogDetailLevel And LogDetailLevels.Throttle) <> 0 Then
                        TraceMsg.Append(vbCrLf)
                        TraceMsg.AppendFormat("TimedBlock New MaxKbps={0:n0}, TimedMsgNumber={1:n0}, AckHigh={2:n0}, Endpoint={3}, TimedMsgBytesCount={4:n0}, MessageDuration={5:n3}, TimedMsgBytes={6:n0}, TimedMsgReadBytes={7:n0}, TimedMsgWriteBytes={8:n0}", .MaxBytesPerMS * 8, .TimedMsgNumber, AckMsgNumHi, .TransStats.URIPath, .TimedMsgBytesCount, ContractDuration, .TimedMsgBytes, .TimedMsgReadBytes, .TimedMsgWriteBytes)
                    End If
                ElseIf TraceMsg IsNot Nothing AndAlso (LogDetailLevel And LogDetailLevels.Throttle) <> 0 Then
                    TraceMsg.Append(vbCrLf)
                    TraceMsg.AppendFormat("TimedBlock Kbps={0:n0}, TimedMsgNumber={1:n0}, AckHigh={2:n0}, Endpoint={3}, TimedMsgBytesCount={4:n0}, MessageDuration={5:n3}, TimedMsgBytes={6:n0}, TimedMsgReadBytes={7:n0}, TimedMsgWriteBytes={8:n0}", NewTransferRate * 8, .TimedMsgNumber, AckMsgNumHi, .TransStats.URIPath, .TimedMsgBytesCount, ContractDuration, .TimedMsgBytes, .TimedMsgReadBytes, .TimedMsgWriteBytes)
                End If

                ' Record the read speed in the system object
                With Me.m_TransStatsForSystem
                    ' The same rate goes to the system entry, so the system's current and maximum
                    ' rates are built from the blocks measured on every machine.
                    .TimedMsgBytesMSAccum += NewTransferRate
                    .TimedMsgBytesCount += 1
                    If NewTransferRate > .MaxBytesPerMS Then
                        .MaxBytesPerMS = NewTransferRate
                        If TraceMsg IsNot Nothing AndAlso (LogDetailLevel And LogDetailLevels.Throttle) <> 0 Then
                            TraceMsg.Append(vbCrLf)
                            TraceMsg.AppendFormat("TimedBlock New System MaxKbps={0:n0}", .MaxBytesPerMS * 8)
                        End If
                    End If
                End With
            End With

        Catch ex As Exception
            ' Errors are attached but not rethrown, so a malformed acknowledgement header does not
            ' fail the read that carried it.
            clsMELRADEX.MELRADEX_ErrAttach(0, "Unexpected error in " & "MELRADEXThrottle.ProcessTimedBlock", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
        Finally
            EndpointStats.TimedMsgNumber = 0
        End Try
    End Sub

    ''' <summary>
    ''' Counts one outgoing message toward its job, task, destination machine and the system. It may
    ''' start timing a large write so its acknowledgement can measure the link, then sleeps the
    ''' calling thread for the longest delay any applicable limit requires. The sleep happens after
    ''' the locks are released. The Finally always traces the headers, even on the early return for
    ''' malformed messages.
    ''' </summary>
    Friend Sub SaveWriteStatistics(clsMELRADEX As MELRADEXCommon, ByVal EncodedBytesWritten As Int32, _
                                   ByVal Message As Message, ByVal UnencodedLength As Int32, _
                                   ByRef TraceMsg As System.Text.StringBuilder, _
                                   ByRef LogDetailLevel As LogDetailLevels)
        Dim SleepInterval As Double
        Try
            ' Found 6/25/2013 - Some Customer have 4 Net Cards on the Client Some connected others not
            ' The throttle code makes a message with only one header of "To" in order to throttle the data writes
            ' This sets the IsFault property which indicates it is not a transmission and can safely be ignored
            ' Found 6/26/2013 - If the message is empty, this is not a transmission and can safely be ignored
            ' add overhead to approximate the NIC application bytes
            EncodedBytesWritten = Me.TCPTransmissionLoad(EncodedBytesWritten)

            Dim JobId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, MELRADEXMsgHeader.ReaderWriterKeys.JobId)
            Dim TaskId As Guid = MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, MELRADEXMsgHeader.ReaderWriterKeys.TaskId)
            Dim Machine As String = MELRADEXMsgHeader(Of String).ValueFromHeaders(Message.Headers, "DestMachine")
            Dim SessionId As String = Nothing
            ' The outgoing reliable-messaging sequence number and identifier, read without a
            ' prefix. When the Sequence header is absent the number is 0, and no timed block can
            ' start.
            Dim MessageNumber As Int64 = GetMessageNumber(Message, SessionId, "")
            Dim WellFormed As Boolean = Not Message.IsEmpty AndAlso Not Message.IsFault

            Dim TransStats As TransmissionStats = Nothing
            Dim TaskStats As TransmissionStatistics = Nothing
            Dim NewTransTaskStats As Boolean = False
            Dim EndpointStats As TransmissionStats = Nothing
            ' One timestamp serves the whole call, so the block start and every ThrottleWrite
            ' measure against the same instant.
            Dim CurrentTime As Double = HighResTimer()
            Dim CurrentTaskId As String = clsMELRADEX.LogTaskId

            ' As with reads, a message without a JobId is counted nowhere and gets no job or
            ' machine throttling; only the system ThrottleWrite below still applies to it.
            If JobId <> Guid.Empty Then
                SyncLock Me.m_LockObj
                    If Not m_TransStatsByJob.TryGetValue(JobId, TransStats) Then
                        TransStats = New TransmissionStats
                        TransStats.TransStats.JobId = JobId
                        TransStats.TransStats.JobDisplayId = ""
                        TransStats.LimitPercentOfNet = 1.0
                        TransStats.JobEndpointDict = New Dictionary(Of String, EndpointStatsForJob)(256, System.StringComparer.OrdinalIgnoreCase)
                        m_TransStatsByJob.Add(JobId, TransStats)
                    End If

                    With TransStats
                        With .TransStats
                            .WriteCount += 1										    ' Increment the stream segment write count
                            .WriteEncodedBytes += EncodedBytesWritten					' Increment the Stream bytes written Count
                            .WriteDataBytes += UnencodedLength					' Increment the Stream bytes written Count
                            If Len(.JobDisplayId) > 0 AndAlso (clsMELRADEX.MELRADEXProgramId = MELRADEXProgramIds.PowershellClient OrElse clsMELRADEX.MELRADEXProgramId = MELRADEXProgramIds.ManagedClient) Then
                                CurrentTaskId = .JobDisplayId
                            End If
                        End With

                        .BytesInInterval += EncodedBytesWritten

                        If TaskId <> Guid.Empty Then 'Task Statistics are not implemented as of 8/19/2011 for MELRADEXFileIO because it does not have a TaskId.
                            If Not .TransStatsByTask.TryGetValue(TaskId, TaskStats) Then
                                TaskStats = New TransmissionStatistics
                                TaskStats.JobId = JobId
                                TaskStats.JobDisplayId = TransStats.TransStats.JobDisplayId
                                .TransStatsByTask.Add(TaskId, TaskStats)
                                NewTransTaskStats = True
                            End If

                            With TaskStats
                                .WriteCount += 1										    ' Increment the stream segment write count
                                .WriteEncodedBytes += EncodedBytesWritten					' Increment the Stream bytes written Count
                                .WriteDataBytes += UnencodedLength					' Increment the Stream bytes written Count
                            End With
                        End If
                    End With

                    With m_TransStatsForSystem
                        With .TransStats
                            .WriteCount += 1										    ' Increment the stream segment write count
                            .WriteEncodedBytes += EncodedBytesWritten					' Increment the Stream bytes written Count
                            .WriteDataBytes += UnencodedLength					        ' Increment the Stream bytes written Count
                        End With

                        .BytesInInterval += EncodedBytesWritten
                    End With

                    ' Malformed messages stop here, inside the lock and before any throttling or
                    ' sleep; the Finally still traces their headers.
                    If Not WellFormed Then Exit Sub

                    If Len(Machine) > 0 Then
                        If Not m_TransStatsByEndpoint.TryGetValue(Machine, EndpointStats) Then
                            EndpointStats = New TransmissionStats
                            EndpointStats.TransStats.URIPath = Machine
                            EndpointStats.TransStats.JobDisplayId = ""
                            EndpointStats.LimitPercentOfNet = 1.0
                            m_TransStatsByEndpoint.Add(Machine, EndpointStats)
                        End If

                        With EndpointStats
                            With .TransStats
                                .WriteCount += 1										    ' Increment the stream segment write count
                                .WriteEncodedBytes += EncodedBytesWritten					' Increment the Stream bytes written Count
                                .WriteDataBytes += UnencodedLength
                            End With

                            .BytesInInterval += EncodedBytesWritten

                            If Not TransStats Is Nothing Then
                                Dim JobEndpointDetail As EndpointStatsForJob = Nothing
                                If Not TransStats.JobEndpointDict.TryGetValue(Machine, JobEndpointDetail) Then
                                    JobEndpointDetail = New EndpointStatsForJob
                                    JobEndpointDetail.EndpointData = EndpointStats
                                    TransStats.JobEndpointDict.Add(Machine, JobEndpointDetail)
                                End If
                                ' For writes only BytesInInterval is kept per job and machine; the
                                ' link's LastWriteReadBytes is filled by reads and by
                                ' ThrottleWrite.
                                JobEndpointDetail.BytesInInterval += EncodedBytesWritten
                            End If

                            ' While a block is being timed, further writes are summed into
                            ' TimedMsgWriteBytes for the trace. No new block starts until
                            ' ProcessTimedBlock clears TimedMsgNumber.
                            If .TimedMsgNumber > 0 Then
                                .TimedMsgWriteBytes += EncodedBytesWritten
                            ' A block is timed only when some percentage limit applies to the
                            ' machine, the job or the system, since only those limits are computed
                            ' from measured rates.
                            ElseIf .LimitPercentOfNet < 1.0 OrElse _
                                    (Not TransStats Is Nothing AndAlso _
                                     TransStats.LimitPercentOfNet < 1.0) OrElse _
                                    m_TransStatsForSystem.LimitPercentOfNet < 1.0 Then
                                ' Only writes of at least 40,000 estimated wire bytes are timed,
                                ' and only when the message carries a sequence number. With
                                ' MessageNumber 0, TimedMsgNumber stays 0 and the start fields are
                                ' left untouched.
                                If EncodedBytesWritten >= 40000 Then
                                    .TimedMsgNumber = MessageNumber
                                    .TimedMsgSessionId = SessionId
                                    If .TimedMsgNumber > 0 Then
                                        .TimedMsgStart = CurrentTime
                                        .TimedMsgBytes = EncodedBytesWritten
                                        .TimedMsgWriteBytes = EncodedBytesWritten
                                        .TimedMsgReadBytes = 0
                                    End If
                                End If
                            End If
                        End With
                    End If
                End SyncLock
            End If

            If Len(CurrentTaskId) > 0 Then
                clsMELRADEX.LogTaskId = CurrentTaskId
                Me.PrepJobTracing(clsMELRADEX, TraceMsg, LogDetailLevel)
            End If

            ' The write timing and byte counts are shared with reads and the timer, so they are
            ' throttled under the same lock.
            SyncLock Me.m_LockObj
                ' Job-level pacing uses the job's state for this machine when reads or writes have
                ' linked them, and otherwise the job's own state. In the linked case the job's own
                ' timing fields are zeroed, so a later write without a link starts over as a first
                ' write with no delay.
                If Not TransStats Is Nothing Then
                    With TransStats
                        Dim JobEndpointStats As EndpointStatsForJob = Nothing
                        If EndpointStats IsNot Nothing Then
                            .JobEndpointDict.TryGetValue(Machine, JobEndpointStats)
                        End If
                        If JobEndpointStats IsNot Nothing Then
                            Me.ThrottleWrite(EncodedBytesWritten, .LimitBytesPerMS, JobEndpointStats.LimitDynBytesPerMS, _
                                             JobEndpointStats.LastWriteStartTime, _
                                             JobEndpointStats.LastWriteReadBytes, _
                                             JobEndpointStats.BytesInInterval, .TransStats.JobId, Machine, _
                                             clsMELRADEX, TraceMsg, LogDetailLevel, CurrentTime, SleepInterval)
                            .LastWriteStartTime = 0
                            .LastWriteReadBytes = 0
                        Else
                            Me.ThrottleWrite(EncodedBytesWritten, .LimitBytesPerMS, .LimitDynBytesPerMS, _
                                             .LastWriteStartTime, _
                                             .LastWriteReadBytes, _
                                             .BytesInInterval, .TransStats.JobId, .TransStats.URIPath, _
                                             clsMELRADEX, TraceMsg, LogDetailLevel, CurrentTime, SleepInterval)
                        End If
                    End With
                End If

                ' Each ThrottleWrite raises SleepInterval only when its delay is larger, so the
                ' thread sleeps once, for the strictest of the job, machine and system limits.
                ' Because SleepInterval is ByRef and grows as the calls run, a later call stamps
                ' its next-write time with the larger sleep, while an earlier call used the sleep
                ' known at its turn.
                If Not EndpointStats Is Nothing Then
                    With EndpointStats
                        Me.ThrottleWrite(EncodedBytesWritten, .LimitBytesPerMS, .LimitDynBytesPerMS, _
                                         .LastWriteStartTime, .LastWriteReadBytes, _
                                         .BytesInInterval, .TransStats.JobId, .TransStats.URIPath, _
                                         clsMELRADEX, TraceMsg, LogDetailLevel, CurrentTime, SleepInterval)
                    End With
                End If

                ' The system check runs even when the message had no JobId.
                With Me.m_TransStatsForSystem
                    Me.ThrottleWrite(EncodedBytesWritten, .LimitBytesPerMS, .LimitDynBytesPerMS, _
                                     .LastWriteStartTime, .LastWriteReadBytes, _
                                     .BytesInInterval, .TransStats.JobId, .TransStats.URIPath, _
                                     clsMELRADEX, TraceMsg, LogDetailLevel, CurrentTime, SleepInterval)
                End With
            End SyncLock

            If Not TraceMsg Is Nothing Then
                If Not TransStats Is Nothing Then
                    If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                    TraceMsg.AppendFormat("MELRADEXThrottle.SaveWriteStatistics JobId={0}, EncodedBytesWritten={1:n0}, UnencodedLength={2:n0}, Total Job Writes={3:n0}, Total Job Write Bytes={4}, TransStatsByTask.Count={5:n0}", JobId.ToString, EncodedBytesWritten, UnencodedLength, TransStats.TransStats.WriteCount, _
                        clsMELRADEX.MELRADEX_FormatByteCount(TransStats.TransStats.WriteEncodedBytes, False), TransStats.TransStatsByTask.Count)
                End If

                If Not TaskStats Is Nothing Then
                    If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                    If NewTransTaskStats Then
                        TraceMsg.Append("New Task Statistics added for job.")
                        TraceMsg.Append(vbCrLf)
                    End If
                    TraceMsg.AppendFormat("MELRADEXThrottle.SaveWriteStatistics TaskId={0}, EncodedBytesWritten={1:n0}, UnencodedLength={2:n0}, Total Task Writes={3:n0}, Total Task Write Bytes={4}", TaskId.ToString, EncodedBytesWritten, UnencodedLength, TaskStats.WriteCount, _
                        clsMELRADEX.MELRADEX_FormatByteCount(TaskStats.WriteEncodedBytes, False))
                End If
                If Not EndpointStats Is Nothing Then
                    If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                    TraceMsg.AppendFormat("MELRADEXThrottle.SaveWriteStatistics Machine={0}, EncodedBytesWritten={1:n0}, Total Endpoint Writes={2:n0}, Total Endpoint Write Bytes={3}, MessageNumber={4:n0}", Machine, EncodedBytesWritten, EndpointStats.TransStats.WriteCount, _
                        clsMELRADEX.MELRADEX_FormatByteCount(EndpointStats.TransStats.WriteEncodedBytes, False), MessageNumber)
                End If
                If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                TraceMsg.AppendFormat("MELRADEXThrottle.SaveWriteStatistics AgentTotals EncodedBytesWritten={0:n0}, UnencodedLength={1:n0}, Total System Writes={2:n0}, Total System Write Bytes={3}, TransStatsByJob.Count={4:n0}", EncodedBytesWritten, UnencodedLength, m_TransStatsForSystem.TransStats.WriteCount, _
                    clsMELRADEX.MELRADEX_FormatByteCount(m_TransStatsForSystem.TransStats.WriteEncodedBytes, False), m_TransStatsByJob.Count)
            End If

            ' The sleep comes last, outside the locks. SleepInterval is 0 unless some
            ' ThrottleWrite asked for a delay, and ThrottleWrite caps each delay at 1500.
            SleepHighRes(SleepInterval)

        Catch ex As Exception
            clsMELRADEX.DebugMode = True
            clsMELRADEX.cMELRADEXLog.LogStart(True, True)
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        Finally
            ' Traced with an empty prefix, so unprefixed Sequence elements are matched, unlike the
            ' r: prefix used for reads.
            Me.TraceMessageHeaders(clsMELRADEX, Message, TraceMsg, LogDetailLevel, "")
        End Try
    End Sub

    ''' <summary>
    ''' Just Increments the Write from the Fileio format writer to the stream before the read is complete
    ''' It is called immeditatly after the real Write is called in the reader thread to write to the stream.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub IncrementWriteStreamCounters(clsMELRADEX As MELRADEXCommon, ByVal JobId As Guid, ByVal TaskId As Guid, _
                                            ByVal DestMachine As String, _
                                            ByVal EncodedBytesWritten As Int32, _
                                             ByVal LogDetailLevel As LogDetailLevels, _
                                             ByVal TraceMsg As System.Text.StringBuilder)
        Try
            ' Only cumulative counters move here. BytesInInterval, LastWriteReadBytes and timed
            ' blocks are untouched, so these writes never delay later writes or change measured
            ' rates.
            EncodedBytesWritten = Me.TCPTransmissionLoad(EncodedBytesWritten)
            ' The write counters of the system, the job, its task and the destination go up; the
            ' data length is not known here, so data bytes take the encoded count, as reads do.
            Dim Counters As New List(Of TransmissionStatistics) From {m_TransStatsForSystem.TransStats}
            ' A job is created on first use, without limits. A destination machine is counted only
            ' if it already has an entry; its name is matched case-insensitively as given.
            SyncLock m_LockObj
                Dim TransStats As TransmissionStats = Nothing
                If JobId <> Guid.Empty Then
                    If Not m_TransStatsByJob.TryGetValue(JobId, TransStats) Then
                        TransStats = New TransmissionStats
                        TransStats.TransStats.JobId = JobId
                        TransStats.TransStats.JobDisplayId = ""
                        TransStats.JobEndpointDict = New Dictionary(Of String, EndpointStatsForJob)(256, System.StringComparer.OrdinalIgnoreCase)
                        m_TransStatsByJob.Add(JobId, TransStats)
                    End If
                    Counters.Add(TransStats.TransStats)
                    Dim TaskStats As TransmissionStatistics = Nothing
                    If TaskId <> Guid.Empty Then
                        If Not TransStats.TransStatsByTask.TryGetValue(TaskId, TaskStats) Then
                            TaskStats = New TransmissionStatistics With {.JobId = JobId, .JobDisplayId = TransStats.TransStats.JobDisplayId}
                            TransStats.TransStatsByTask.Add(TaskId, TaskStats)
                        End If
                        Counters.Add(TaskStats)
                    End If
                End If
                Dim EndpointStats As TransmissionStats = Nothing
                If Len(DestMachine) > 0 AndAlso m_TransStatsByEndpoint.TryGetValue(DestMachine, EndpointStats) Then Counters.Add(EndpointStats.TransStats)
                For Each Stats As TransmissionStatistics In Counters
                    Stats.WriteCount += 1
                    Stats.WriteEncodedBytes += EncodedBytesWritten
                    Stats.WriteDataBytes += EncodedBytesWritten
                Next
            End SyncLock
            ' This trace line is appended without a leading line break.
            If TraceMsg IsNot Nothing AndAlso (LogDetailLevel And LogDetailLevels.Throttle) <> 0 Then
                TraceMsg.AppendFormat("MELRADEXThrottle.IncrementWriteStreamCounters JobId={0}, TaskId={1}, DestMachine={2}, EncodedBytesWritten={3:n0}", JobId, TaskId, DestMachine, EncodedBytesWritten)
            End If
        Catch ex As Exception
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        End Try
    End Sub
#End Region

#Region "Class Creation and Release of Job Statistics"

    ''' <summary>
    ''' Creates the single instance once; later calls leave it as it is. Taking the shared lock
    ''' keeps two threads from each creating one. The system entry's URIPath is set to System so it
    ''' is named in traces, as machines are.
    ''' </summary>
    Public Shared Sub CreateThrottleClass()
        SyncLock m_LockObj
            If _cMELRADEXThrottle Is Nothing Then
                _cMELRADEXThrottle = New MELRADEXThrottle
                _cMELRADEXThrottle.m_TransStatsForSystem.TransStats.URIPath = "System"
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Protected, so outside derived classes instances come only from CreateThrottleClass.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Drops a job's totals, tasks and machine links; an unknown id is ignored but is still logged
    ''' as complete. Machine and system totals keep the bytes the job added. A later read or write
    ''' with the same JobId creates a fresh entry with no limits.
    ''' </summary>
    Public Sub ReleaseJob(ByVal JobId As Guid, ByVal clsMELRADEX As MELRADEXCommon)
        Try
            SyncLock m_LockObj
                Dim TransStats As TransmissionStats = Nothing
                If m_TransStatsByJob.TryGetValue(JobId, TransStats) Then
                    TransStats.TransStatsByTask.Clear()
                    TransStats.JobEndpointDict.Clear()
                    m_TransStatsByJob.Remove(JobId)
                End If
            End SyncLock

            If clsMELRADEX.cMELRADEXLog.LogIsActive Then
                clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MELRADEXThrottle.ReleaseJob complete for JobId={0}", JobId), True, True)
            End If

        Catch ex As Exception
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes one task's counters; the job totals keep its bytes, and a missing job or task is
    ''' ignored.
    ''' </summary>
    Public Sub ReleaseTask(ByVal TaskId As Guid, ByVal JobId As Guid, ByVal clsMELRADEX As MELRADEXCommon)
        Try
            SyncLock m_LockObj
                Dim TransStats As TransmissionStats = Nothing
                If m_TransStatsByJob.TryGetValue(JobId, TransStats) AndAlso TransStats.TransStatsByTask.ContainsKey(TaskId) Then
                    TransStats.TransStatsByTask.Remove(TaskId)
                End If
            End SyncLock

            If clsMELRADEX.cMELRADEXLog.LogIsActive Then
                clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MELRADEXThrottle.ReleaseTask complete for JobId={0}, TaskId={1}", JobId, TaskId), True, True)
            End If

        Catch ex As Exception
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            Throw
        End Try
    End Sub

#End Region

#Region "Private Classes - Throttle Timer and Performance Counters"

    Private Class PerfCounters
        Public Property AdapterName As String
        Public Property BytesPerSecond As System.Diagnostics.PerformanceCounter
    End Class

    ''' <summary>
    ''' Throttle and rate state used by three kinds of entry: jobs, machines and the system.
    ''' JobEndpointDict is set only on job entries. TimedMsgNumber and the block fields are set only
    ''' on machine entries, while the system entry receives just the accumulated block rates.
    ''' </summary>
    Private Class TransmissionStats
        Public Property LimitBytesPerMS As Double
        ''' <summary>
        ''' 1.0 means no percentage limit; any value below 1 makes the timer compute a dynamic limit
        ''' for this entry.
        ''' </summary>
        Public Property LimitPercentOfNet As Double = 1.0
        ''' <summary>
        ''' Set by the timer on each tick, and 0 means no dynamic limit. ThrottleWrite uses the
        ''' smaller of this and LimitBytesPerMS when both are positive.
        ''' </summary>
        Public Property LimitDynBytesPerMS As Double
        Public Property LimitSource As String
        ''' <summary>
        ''' Bytes counted since the last timer tick. The timer divides it by the tick length to get
        ''' the observed rate, then clears it.
        ''' </summary>
        Public Property BytesInInterval As Double
        Public Property CurrentBytesPerMS As Double
        Public Property MaxBytesPerMS As Double
        Public Property TransStats As New TransmissionStatistics
        Public Property JobEndpointDict As Dictionary(Of String, EndpointStatsForJob)
        Public Property TransStatsByTask As New Dictionary(Of Guid, TransmissionStatistics)
        ''' <summary>
        ''' When the last limited write is allowed to go out: its timestamp plus the sleep imposed
        ''' on it. It stays 0 until the first write made under a limit.
        ''' </summary>
        Public Property LastWriteStartTime As Double
        ''' <summary>
        ''' Bytes of the last limited write plus every read since. ThrottleWrite divides this by the
        ''' limit to get how long that exchange should take.
        ''' </summary>
        Public Property LastWriteReadBytes As Int64
        ''' <summary>
        ''' Sequence number of the write being timed, or 0 when none. SaveWriteStatistics sets it
        ''' and ProcessTimedBlock clears it.
        ''' </summary>
        Public Property TimedMsgNumber As Int64
        Public Property TimedMsgSessionId As String
        Public Property TimedMsgStart As Double
        Public Property TimedMsgBytes As Int64
        Public Property TimedMsgReadBytes As Int64
        Public Property TimedMsgWriteBytes As Int64
        ''' <summary>
        ''' Sum of the block rates measured since the last tick; together with TimedMsgBytesCount,
        ''' the timer averages it into CurrentBytesPerMS.
        ''' </summary>
        Public Property TimedMsgBytesMSAccum As Double
        Public Property TimedMsgBytesCount As Int32

        'this overrides the ToString method
        Public Overrides Function ToString() As String
            ' Rates are shown times 8 as Kbps and LimitPercentOfNet times 100 as a percent, so 0.5
            ' prints as 50%.
            Return String.Format("TransmissionStats LimitKbps={0:n0}, LimitPercentOfNet={1:n0}%, LimitDynKbps={2:n0}", _
                LimitBytesPerMS * 8, LimitPercentOfNet * 100, LimitDynBytesPerMS * 8) & vbCrLf & _
                String.Format("BytesInInterval={0:n0}, CurrentKbps={1:n0}, MaxKbps={2:n0}", _
                BytesInInterval, CurrentBytesPerMS * 8, MaxBytesPerMS * 8) & vbCrLf & _
                TransStats.ToString
        End Function
    End Class
    ''' <summary>
    ''' This class Detects fragment messages that cross the target transfer rate and cause a second later spike
    ''' </summary>
    ''' <remarks></remarks>
    Private Class EndpointStatsForJob
        ''' <summary>
        ''' Dynamic limit for this job's traffic to one machine, set by the timer from the machine's
        ''' shared rates and the job's percentage.
        ''' </summary>
        Public Property LimitDynBytesPerMS As Double
        Public Property LastWriteStartTime As Double
        Public Property LastWriteReadBytes As Int64
        ''' <summary>
        ''' Only this job's bytes to or from the machine in the current interval.
        ''' </summary>
        Public Property BytesInInterval As Double
        ''' <summary>
        ''' The machine's shared entry, whose CurrentBytesPerMS and MaxBytesPerMS drive this job's
        ''' dynamic limit.
        ''' </summary>
        Public Property EndpointData As TransmissionStats
    End Class

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Works out how long the caller must wait before this write so that one entry's traffic stays
    ''' under its limit, and raises the shared SleepInterval to that wait if it is larger. It takes
    ''' no lock itself; SaveWriteStatistics calls it under the shared lock. Entries with neither a
    ''' fixed nor a dynamic limit are skipped without recording timing, and the first limited write
    ''' only records its start.
    ''' </summary>
    Private Sub ThrottleWrite(ByVal EncodedBytesWritten As Int32, ByVal EndpointLimitBytesPerMS As Double, ByVal EndpointLimitDynBytesPerMS As Double, _
                              ByRef EndpointLastWriteStartTime As Double, ByRef EndpointLastWriteReadBytes As Int64, _
                              ByVal EndpointBytesInInterval As Double, ByVal JobId As Guid, ByVal EndpointName As String, _
                              ByVal clsMELRADEX As MELRADEXCommon, ByVal TraceMsg As System.Text.StringBuilder, ByVal LogDetailLevel As LogDetailLevels, _
                              ByVal CurrentTimer As Double, ByRef SleepInterval As Double)
        Dim LimitBytesPerMS As Double
        Dim NewSleepInterval As Double
        If EndpointLimitBytesPerMS > 0 OrElse EndpointLimitDynBytesPerMS > 0 Then
            If EndpointLastWriteStartTime > 0 Then
                ' The effective limit is the fixed one, unless a dynamic limit is set and is
                ' smaller or no fixed limit exists. Fixed 125 with dynamic 100 gives 100; fixed 0
                ' with dynamic 100 gives 100; fixed 125 with dynamic 0 gives 125.
                LimitBytesPerMS = EndpointLimitBytesPerMS
                If EndpointLimitDynBytesPerMS > 0 Then
                    If EndpointLimitDynBytesPerMS < LimitBytesPerMS OrElse LimitBytesPerMS = 0 Then
                        LimitBytesPerMS = EndpointLimitDynBytesPerMS
                    End If
                End If

                ' Block check: the last write plus the reads since should take BlockInterval at
                ' the limit. A last write of 50,000 bytes at 100 bytes/ms takes 500 ms; if 200 ms
                ' have passed since it went out, the wait is 300 ms.
                Dim ClockedInterval As Double = CurrentTimer - EndpointLastWriteStartTime
                Dim BlockInterval As Double = EndpointLastWriteReadBytes / LimitBytesPerMS
                If ClockedInterval < BlockInterval Then
                    NewSleepInterval = BlockInterval - ClockedInterval
                End If

                ' Interval check, made only 250 ms or more into the timer interval. Bytes already
                ' counted this interval, minus the current write that the caller has already
                ' added, should have taken IntervalBlockTime. With 60,000 counted, a 10,000-byte
                ' write and 100 bytes/ms, that is 500 ms; at 300 ms into the interval the wait is
                ' 200 ms, used only if it exceeds the block wait.
                Dim IntervalTimerDuration As Double = CurrentTimer - m_LastTimerStart
                If IntervalTimerDuration >= 250 Then
                    Dim IntervalBlockTime As Double = (EndpointBytesInInterval - EncodedBytesWritten) / LimitBytesPerMS
                    If IntervalTimerDuration < IntervalBlockTime Then
                        Dim IntervalDelay As Double = IntervalBlockTime - IntervalTimerDuration
                        If IntervalDelay > NewSleepInterval Then
                            If TraceMsg IsNot Nothing Then
                                TraceMsg.Append(vbCrLf)
                                TraceMsg.AppendFormat("ThrottleWrite Using Interval delay={0:n3}ms instead of block delay of {1:n3}ms, BytesInInterval={2:n0}, IntervalTimerDuration={3:n1}ms", _
                                                      IntervalDelay, NewSleepInterval, EndpointBytesInInterval - EncodedBytesWritten, IntervalTimerDuration)
                            End If
                            NewSleepInterval = IntervalDelay
                        End If
                    End If
                End If

                ' The wait is kept between 0 and 1500 before it is traced or applied.
                If NewSleepInterval < 0 Then
                    If TraceMsg IsNot Nothing Then
                        TraceMsg.AppendFormat("ThrottleWrite encountered invalid NewSleepInterval={0:n3}", NewSleepInterval)
                    End If
                    NewSleepInterval = 0
                ElseIf NewSleepInterval > 1500 Then
                    If TraceMsg IsNot Nothing Then
                        TraceMsg.AppendFormat("ThrottleWrite NewSleepInterval={0:n3} reset to maximum of 1500. ", NewSleepInterval)
                    End If
                    NewSleepInterval = 1500
                End If

                If NewSleepInterval > 0 Then
                    If TraceMsg IsNot Nothing AndAlso (LogDetailLevel And LogDetailLevels.Throttle) <> 0 Then
                        If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                        If JobId = Guid.Empty Then
                            TraceMsg.AppendFormat("ThrottleWrite Delay={0:n3}ms, MachineName={1}", NewSleepInterval, EndpointName)
                        Else
                            TraceMsg.AppendFormat("ThrottleWrite Delay={0:n3}ms, JobId={1}, LimitSource={2}", NewSleepInterval, JobId.ToString, EndpointName)
                        End If
                        TraceMsg.AppendFormat(", LimitKbps={0:n0}, LimitDynKbps={1:n0}, ClockedInterval={2:n3}, LastWriteReadBytes={3:n0}", _
                                              EndpointLimitBytesPerMS * 8, EndpointLimitDynBytesPerMS * 8, ClockedInterval, EndpointLastWriteReadBytes)
                    End If
                    ' This only raises the shared wait; a smaller delay from this entry is covered
                    ' by the larger delay another entry asked for.
                    If NewSleepInterval > SleepInterval Then
                        SleepInterval = NewSleepInterval
                    End If
                ElseIf TraceMsg IsNot Nothing AndAlso (LogDetailLevel And LogDetailLevels.Throttle) <> 0 Then
                    If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                    If JobId = Guid.Empty Then
                        TraceMsg.AppendFormat("ThrottleWrite MachineName={0}", EndpointName)
                    Else
                        TraceMsg.AppendFormat("ThrottleWrite JobId={0}", JobId.ToString)
                    End If
                    TraceMsg.AppendFormat(", LimitKbps={0:n0}, LimitDynKbps={1:n0}, ClockedInterval={2:n3}ms, LastWriteBytes={3:n0}", _
                                          EndpointLimitBytesPerMS * 8, EndpointLimitDynBytesPerMS * 8, ClockedInterval, EndpointLastWriteReadBytes)
                End If
            End If
            ' Timing is recorded on every write while a limit is set, even when no delay was
            ' needed, as the time the write goes out after the caller's sleep. Reads then add to
            ' LastWriteReadBytes until the next write.
            EndpointLastWriteStartTime = CurrentTimer + SleepInterval
            EndpointLastWriteReadBytes = EncodedBytesWritten
        End If
    End Sub

    ''' <summary>
    ''' Runs once per tick on a thread-pool thread. Under the shared lock it turns each machine's
    ''' and the system's block rates into current and maximum rates, derives dynamic limits where a
    ''' percentage limit is set, computes per-job limits for each linked machine, and clears every
    ''' interval byte count. It then logs the collected trace and restarts the timer. m_clsMELRADEX
    ''' must already be set by InitializePerformanceCounters.
    ''' </summary>
    Private Sub m_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
        Dim OriginalLogTaskId As String = Me.m_clsMELRADEX.LogTaskId
        ' The log task id is switched to the base one for the duration of the tick and restored in
        ' the Finally.
        Me.m_clsMELRADEX.LogTaskId = BaseLogTaskId
        Dim RoutineLevel As Int32

        Try
            RoutineLevel = Me.m_clsMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".m_Timer_Elapsed", RoutineTraceLevel)
            ' Stopping first keeps the non-repeating timer off while this tick is processed; the
            ' next interval begins when the timer is started again at the end.
            Me.m_Timer.Stop()
            Dim CurrentTime As Double = HighResTimer()
            ' The real elapsed time, not the nominal 1000 ms, converts interval byte counts into
            ' rates, so a late tick does not inflate them.
            Dim ActualInterval As Double = CurrentTime - m_LastTimerStart
            Dim TraceMsg As System.Text.StringBuilder = Nothing
            If Me.m_clsMELRADEX IsNot Nothing AndAlso Me.m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                TraceMsg = New System.Text.StringBuilder(4096)
            End If

            SyncLock m_LockObj
                For Each EndpointStats As TransmissionStats In Me.m_TransStatsByEndpoint.Values
                    With EndpointStats
                        If .TimedMsgBytesCount > 0 Then
                            ' The current rate is the mean of the block rates measured this tick,
                            ' or 0 when no block completed; rates of 300 and 500 give 400
                            ' bytes/ms.
                            .CurrentBytesPerMS = .TimedMsgBytesMSAccum / .TimedMsgBytesCount
                            If .CurrentBytesPerMS > .MaxBytesPerMS Then
                                .MaxBytesPerMS = .CurrentBytesPerMS
                            End If
                        Else
                            .CurrentBytesPerMS = 0
                        End If
                        .TimedMsgBytesMSAccum = 0
                        .TimedMsgBytesCount = 0
                        ' Observed rate: all bytes counted for this machine this tick divided by
                        ' the tick's length; 300,000 bytes over 1,000 ms is 300 bytes/ms.
                        Dim SureSyncRate As Double = .BytesInInterval / ActualInterval
                        If .LimitPercentOfNet < 1.0 Then
                            If .MaxBytesPerMS < Me.m_SystemMinLimitBytesMS Then
                                .LimitDynBytesPerMS = 0
                            Else
                                ' Dynamic limit: the maximum, less the current block rate minus
                                ' the observed rate, scaled by the percentage. With Max 1,000,
                                ' Current 800, observed 300 and 50%, that is (1,000 - (800 - 300))
                                ' * 0.5 = 250 bytes/ms. Results under the floor are raised to
                                ' 62.5, and a Max under 62.5 disables the limit.
                                .LimitDynBytesPerMS = (.MaxBytesPerMS - (.CurrentBytesPerMS - SureSyncRate)) * .LimitPercentOfNet
                                If .LimitDynBytesPerMS < Me.m_SystemMinLimitBytesMS Then .LimitDynBytesPerMS = Me.m_SystemMinLimitBytesMS
                            End If
                        Else
                            .LimitDynBytesPerMS = 0
                        End If

                        If TraceMsg IsNot Nothing AndAlso (Me.m_clsMELRADEX.cMELRADEXLog.DetailLevel And LogDetailLevels.Throttle) <> 0 Then
                            If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                            TraceMsg.AppendFormat("m_Timer MachineName={0}, CurrentKbps={1:n0}, MaxKbps={2:n0}, LimitKbps={3:n0}, LimitDynKbps={4:n0}, SureSyncKbps={5:n0}", _
                                                  .TransStats.URIPath, .CurrentBytesPerMS * 8, .MaxBytesPerMS * 8, .LimitBytesPerMS * 8, .LimitDynBytesPerMS * 8, SureSyncRate * 8)
                        End If

                        ' Cleared after use, so the next tick and ThrottleWrite's interval check
                        ' start from zero.
                        .BytesInInterval = 0
                    End With
                Next  'for Each EndpointStats as TransmissionStats

                ' The system entry goes through the same steps, using the block rates
                ' ProcessTimedBlock recorded for every machine.
                With Me.m_TransStatsForSystem
                    If .TimedMsgBytesCount > 0 Then
                        .CurrentBytesPerMS = .TimedMsgBytesMSAccum / .TimedMsgBytesCount
                        If .CurrentBytesPerMS > .MaxBytesPerMS Then
                            .MaxBytesPerMS = .CurrentBytesPerMS
                        End If
                    Else
                        .CurrentBytesPerMS = 0
                    End If
                    .TimedMsgBytesCount = 0
                    .TimedMsgBytesMSAccum = 0
                    Dim SureSyncRate As Double = .BytesInInterval / ActualInterval
                    If .LimitPercentOfNet < 1.0 Then
                        If .MaxBytesPerMS < Me.m_SystemMinLimitBytesMS Then
                            .LimitDynBytesPerMS = 0
                        Else
                            .LimitDynBytesPerMS = (.MaxBytesPerMS - (.CurrentBytesPerMS - SureSyncRate)) * .LimitPercentOfNet
                            If .LimitDynBytesPerMS < Me.m_SystemMinLimitBytesMS Then .LimitDynBytesPerMS = Me.m_SystemMinLimitBytesMS
                        End If
                    Else
                        .LimitDynBytesPerMS = 0
                    End If
                    If TraceMsg IsNot Nothing AndAlso (Me.m_clsMELRADEX.cMELRADEXLog.DetailLevel And LogDetailLevels.Throttle) <> 0 Then
                        If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                        TraceMsg.AppendFormat("m_Timer System CurrentKbps={0:n0}, MaxKbps={1:n0}, LimitKbps={2:n0}, LimitDynKbps={3:n0}, SureSyncKbps={4:n0}", _
                                              .CurrentBytesPerMS * 8, .MaxBytesPerMS * 8, .LimitBytesPerMS * 8, .LimitDynBytesPerMS * 8, SureSyncRate * 8)
                    End If
                    .BytesInInterval = 0
                End With

                For Each JobStats As TransmissionStats In Me.m_TransStatsByJob.Values
                    With JobStats
                        ' Jobs never get a job-level dynamic limit; their percentage is applied
                        ' per machine through JobEndpointDict instead.
                        .LimitDynBytesPerMS = 0
                        ' Calculate the dynamic limit for endpoints when system limit is set to something significantly less than total bandwidth
                        If .LimitPercentOfNet < 1.0 Then
                            For Each EndpointStats As EndpointStatsForJob In .JobEndpointDict.Values
                                Dim JobEndpointSureSyncRate As Double = EndpointStats.BytesInInterval / ActualInterval
                                ' Uses the machine's shared Current and Max rates, but only this
                                ' job's bytes to that machine as the observed rate. When the
                                ' machine's Max is 62.5 or less, the previous per-job value is
                                ' left as it was.
                                If EndpointStats.EndpointData.MaxBytesPerMS > Me.m_SystemMinLimitBytesMS Then
                                    EndpointStats.LimitDynBytesPerMS = (EndpointStats.EndpointData.MaxBytesPerMS - (EndpointStats.EndpointData.CurrentBytesPerMS - JobEndpointSureSyncRate)) * JobStats.LimitPercentOfNet
                                    If EndpointStats.LimitDynBytesPerMS < Me.m_SystemMinLimitBytesMS Then
                                        EndpointStats.LimitDynBytesPerMS = Me.m_SystemMinLimitBytesMS
                                    End If
                                End If
                                ' Write Detail Throttle Detail Log Entry
                                If TraceMsg IsNot Nothing AndAlso (Me.m_clsMELRADEX.cMELRADEXLog.DetailLevel And LogDetailLevels.Throttle) <> 0 Then
                                    ' The trace percentages are guarded against division by zero
                                    ' and stay 0 when there is no current or maximum rate.
                                    Dim SureSyncPercent As Double = 0
                                    If EndpointStats.EndpointData.CurrentBytesPerMS > 0 Then
                                        SureSyncPercent = JobEndpointSureSyncRate * 100.0 / EndpointStats.EndpointData.CurrentBytesPerMS
                                    End If
                                    Dim MaxSyncPercent As Double = 0
                                    If EndpointStats.EndpointData.MaxBytesPerMS > 0 Then
                                        MaxSyncPercent = EndpointStats.EndpointData.CurrentBytesPerMS * 100.0 / EndpointStats.EndpointData.MaxBytesPerMS
                                    End If
                                    If TraceMsg.Length > 0 Then TraceMsg.Append(vbCrLf)
                                    TraceMsg.AppendFormat("m_Timer JobId={0}, LimitKbps={1:n0}, LimitDynKbps={2:n0}, LimitSource={3}, LimitSureSyncKbps={4:n0}" & vbCrLf & _
                                                          "LimitCurKbps={5:n0}, SureSync/Cur={6:n1}%, MaxKbps={7:n0}, Cur/Max={8:n1}%", _
                                                          JobStats.TransStats.JobId.ToString, JobStats.LimitBytesPerMS * 8, EndpointStats.LimitDynBytesPerMS * 8, _
                                                          EndpointStats.EndpointData.TransStats.URIPath, JobEndpointSureSyncRate * 8, _
                                                          EndpointStats.EndpointData.CurrentBytesPerMS * 8, SureSyncPercent, _
                                                          EndpointStats.EndpointData.MaxBytesPerMS * 8, MaxSyncPercent)
                                End If
                                EndpointStats.BytesInInterval = 0
                            Next
                        Else
                            ' Without a percentage limit the per-machine interval counts are still
                            ' cleared, so they never carry into the next tick.
                            For Each EndpointStats As EndpointStatsForJob In .JobEndpointDict.Values
                                EndpointStats.BytesInInterval = 0
                            Next
                        End If
                        .BytesInInterval = 0
                    End With
                Next
            End SyncLock

            ' The whole tick's trace is written as one log entry after the lock is released.
            If TraceMsg IsNot Nothing AndAlso TraceMsg.Length > 0 Then
                Me.m_clsMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg.ToString, True, True)
            End If
            ' The next interval is timed from when this tick began processing, the same point
            ' ActualInterval was measured to.
            m_LastTimerStart = CurrentTime
            Me.m_Timer.Start()

        Catch ex As Exception
            ' Errors are attached and not rethrown, since a timer event has no caller to receive
            ' them.
            Me.m_clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
        Finally
            Me.m_clsMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
            Me.m_clsMELRADEX.LogTaskId = OriginalLogTaskId
        End Try
    End Sub

    ''' <summary>
    ''' Reads the message number and sequence identifier from the WS-ReliableMessaging Sequence
    ''' header, returning 0 and an empty SessionId when the header is absent. The reader walks nodes
    ''' from the header start until its end element or the end of input. Prefix is put in front of
    ''' each element name, so with r: only elements such as r:MessageNumber match. A non-numeric
    ''' number makes CLng throw to the caller.
    ''' </summary>
    Private Function GetMessageNumber(ByVal Message As Message, ByRef SessionId As String, Prefix As String) As Int64
        GetMessageNumber = 0
        SessionId = ""

        Dim Headers = Message.Headers
        Dim SeqHeaderIndex As Int32 = Headers.FindHeader("Sequence", "http://schemas.xmlsoap.org/ws/2005/02/rm")

        If SeqHeaderIndex >= 0 Then
            Dim Reader As Xml.XmlDictionaryReader = Headers.GetReaderAtHeader(SeqHeaderIndex)

            Do
                If Reader.EOF Then
                    Exit Do
                End If

                If Reader.NodeType = Xml.XmlNodeType.Element Then
                    If Reader.Name = Prefix & "MessageNumber" Then
                        ' Read moves onto the element's text node, whose Value holds the number.
                        Reader.Read()
                        GetMessageNumber = CLng(Reader.Value)
                    ElseIf Reader.Name = Prefix & "Identifier" Then
                        Reader.Read()
                        SessionId = Reader.Value
                    End If
                ElseIf Reader.NodeType = Xml.XmlNodeType.EndElement Then
                    ' Stops at the header's own end element, so later headers are not walked.
                    If Reader.Name = Prefix & "Sequence" Then Exit Do
                End If

                If Not Reader.Read Then
                    Exit Do
                End If
            Loop
        End If
    End Function

    ''' <summary>
    ''' Reads the SequenceAcknowledgement header: the Lower and Upper attributes of an
    ''' AcknowledgementRange and the acknowledged sequence Identifier. It returns Upper, with Lower
    ''' passed out through LowMsgNum, and all stay 0 or empty without the header. When several
    ''' ranges are present each one overwrites the previous values, so the last range in the header
    ''' wins.
    ''' </summary>
    Private Function GetSeqAck(ByVal Message As Message, ByRef LowMsgNum As Int64, ByRef AckSession As String, Prefix As String) As Int64
        LowMsgNum = 0
        GetSeqAck = 0
        AckSession = ""

        Dim Headers = Message.Headers
        Dim SeqHeaderIndex As Int32 = Headers.FindHeader("SequenceAcknowledgement", "http://schemas.xmlsoap.org/ws/2005/02/rm")

        If SeqHeaderIndex >= 0 Then
            Dim Reader As Xml.XmlDictionaryReader = Headers.GetReaderAtHeader(SeqHeaderIndex)

            Do
                If Reader.EOF Then
                    Exit Do
                End If
                If Reader.NodeType = Xml.XmlNodeType.Element Then
                    If Reader.Name = Prefix & "AcknowledgementRange" Then
                        While Reader.MoveToNextAttribute()
                            If Reader.Name = "Lower" Then
                                LowMsgNum = CLng(Reader.Value)
                            ElseIf Reader.Name = "Upper" Then
                                GetSeqAck = CLng(Reader.Value)
                            End If
                        End While
                    ElseIf Reader.Name = Prefix & "Identifier" Then
                        Reader.Read()
                        AckSession = Reader.Value
                    End If
                ElseIf Reader.NodeType = Xml.XmlNodeType.EndElement Then
                    If Reader.Name = Prefix & "SequenceAcknowledgement" Then
                        Exit Do
                    End If
                End If

                If Not Reader.Read Then
                    Exit Do
                End If
            Loop

            Reader = Nothing
        End If
    End Function

    ''' <summary>
    ''' Appends a dump of the message's headers when the MessageDetail bit is set and a trace buffer
    ''' exists. The dump holds the message id, relation, action and header count, the
    ''' reliable-messaging numbers, the addressing URIs, then every header node, indented four
    ''' spaces per nesting level. Any failure is attached to the log and swallowed, so tracing does
    ''' not fail the read or write it describes.
    ''' </summary>
    Private Sub TraceMessageHeaders(ByVal clsMELRADEX As MELRADEXCommon, ByVal Message As Message, ByVal TraceMsg As System.Text.StringBuilder, _
                                    ByVal LogDetailLevel As LogDetailLevels, _
                                    Prefix As String)
        If Not TraceMsg Is Nothing AndAlso (LogDetailLevel And LogDetailLevels.MessageDetail) <> 0 Then
            Try
                With Message
                    If .Headers Is Nothing Then
                        TraceMsg.Append(vbCrLf)
                        TraceMsg.Append("No Headers present.")

                        Exit Sub
                    End If

                    Dim SessionId As String = Nothing
                    Dim MessageNumber As Int64 = Me.GetMessageNumber(Message, SessionId, Prefix)
                    Dim AckMsgNumLow As Int64
                    Dim AckSession As String = Nothing
                    Dim AckMsgNumHi As Int64 = Me.GetSeqAck(Message, AckMsgNumLow, AckSession, Prefix)
                    TraceMsg.Append(vbCrLf)
                    TraceMsg.AppendFormat("Message.Headers MessageId={0}, RelatesTo={1}, Action={2}, Count={3:n0}", Me.UniqueMsgIdString(.Headers.MessageId), Me.UniqueMsgIdString(.Headers.RelatesTo), .Headers.Action, .Headers.Count)
                    TraceMsg.Append(vbCrLf)
                    TraceMsg.AppendFormat("MessageNumber={0:n0}, SessionId={1}, AckLow={2:n0}, AckHigh={3:n0}, AckSession={4}", MessageNumber, SessionId, _
                                          AckMsgNumLow, AckMsgNumHi, AckSession)
                    TraceMsg.Append(vbCrLf)

                    If Not .Headers.To Is Nothing Then
                        TraceMsg.AppendFormat("To={0}", .Headers.To.AbsoluteUri)
                    End If
                    If Not .Headers.From Is Nothing Then
                        TraceMsg.AppendFormat(", Headers.From={0}", .Headers.From.Uri.AbsoluteUri)
                    End If
                    If Not .Headers.ReplyTo Is Nothing Then
                        TraceMsg.AppendFormat(", ReplyTo={0}", .Headers.ReplyTo.Uri.AbsoluteUri)
                    End If

                    ' The XmlDictionaryReader that we are going to use can not only handle dictionary
                    ' strings but also supports features such as quota, well formed check, valid character
                    ' check and buffer recycling.
                    Dim reader As Xml.XmlDictionaryReader = .Headers.GetReaderAtHeader(0)
                    ' Indentation grows by 4 at each start element and shrinks by 4 at each end
                    ' element, never going below 0.
                    Dim NestLevel As Int32 = 0
                    Do
                        If reader.EOF Then
                            Exit Do
                        End If
                        TraceMsg.Append(vbCrLf)
                        Select Case reader.NodeType
                            Case Xml.XmlNodeType.Element
                                If NestLevel > 0 Then
                                    TraceMsg.Append("".PadRight(NestLevel))
                                End If
                                TraceMsg.AppendFormat("Header Name={0}, Value={1}, NodeType={2}, AttributeCount={3:n0}", reader.Name, reader.Value, reader.NodeType.ToString, reader.AttributeCount)
                                'The RelatesTo Header has an attribute but no value which is normal practice
                                If reader.Name <> "proto" Then
                                    While reader.MoveToNextAttribute()
                                        TraceMsg.Append(vbCrLf)
                                        If NestLevel > 0 Then
                                            TraceMsg.Append("".PadRight(NestLevel))
                                        End If
                                        TraceMsg.AppendFormat("  Attribute Name={0}, Value={1}, NodeType={2}", reader.Name, reader.Value, reader.NodeType.ToString)
                                    End While
                                End If
                                NestLevel += 4
                            Case Xml.XmlNodeType.Text
                                If NestLevel > 0 Then
                                    TraceMsg.Append("".PadRight(NestLevel))
                                End If
                                TraceMsg.AppendFormat("Value={0}, AttributeCount={1:n0}", reader.Value, reader.AttributeCount)
                            Case Xml.XmlNodeType.EndElement
                                If NestLevel > 0 Then NestLevel -= 4
                                If NestLevel > 0 Then
                                    TraceMsg.Append("".PadRight(NestLevel))
                                End If
                                TraceMsg.AppendFormat("EndElement Name={0}", reader.Name)
                                TraceMsg.Append(vbCrLf)
                            Case Else
                                TraceMsg.AppendFormat("NodeType={0}, Name={1}, Value={2},  AttributeCount={3:n0}", reader.NodeType.ToString, reader.Name, reader.Value, reader.AttributeCount)
                                While reader.MoveToNextAttribute()
                                    TraceMsg.Append(vbCrLf)
                                    If NestLevel > 0 Then
                                        TraceMsg.Append("".PadRight(NestLevel))
                                    End If
                                    TraceMsg.AppendFormat("  Attribute Name={0}, Value={1}, NodeType={2}", reader.Name, reader.Value, reader.NodeType.ToString)
                                End While
                        End Select
                    Loop While reader.Read()
                    reader = Nothing
                End With

            Catch ex As Exception
                clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_None, EventCategory.None, ex, "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Maps a missing MessageId or RelatesTo to an empty string for the trace.
    ''' </summary>
    Private Function UniqueMsgIdString(ByVal MessageId As Xml.UniqueId) As String
        If MessageId Is Nothing Then
            Return ""
        Else
            Return MessageId.ToString
        End If
    End Function

    ''' <summary>
    ''' When logging is active, replaces the caller's TraceMsg with a new empty builder and loads
    ''' the current detail level. Otherwise both ByRef arguments keep their values, so TraceMsg may
    ''' stay Nothing and the callers' tracing is skipped.
    ''' </summary>
    Private Sub PrepJobTracing(ByVal clsMELRADEX As MELRADEXCommon, ByRef TraceMsg As System.Text.StringBuilder, ByRef LogDetailLevel As LogDetailLevels)

        If clsMELRADEX.cMELRADEXLog.LogIsActive Then
            TraceMsg = New System.Text.StringBuilder(1024)
            LogDetailLevel = CType(clsMELRADEX.cMELRADEXLog.DetailLevel, LogDetailLevels)
        End If
    End Sub

#End Region

End Class
