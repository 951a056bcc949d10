Imports System.IO
Imports System.ServiceModel.Channels
Imports System.Xml
Imports DorleTra
Imports JalviLia
Imports PelneVex.MELRADEXEnums
Imports Xunit
Imports ZendaTec
Imports Keys = ZendaTec.MELRADEXMsgHeader.ReaderWriterKeys

' The traffic goes in as the file-IO reader and writer put it in: WCF messages carrying the MELRADEX headers, through
' the Friend SaveWriteStatistics/SaveReadStatistics/IncrementWriteStreamCounters. They time sleeps and a 1 s timer, so
' they run alone.
<CollectionDefinition("ThrottleTiming", DisableParallelization:=True)>
Public Class ThrottleTiming
End Class

<Collection("ThrottleTiming")>
Public Class JalviLiaTests
  Private Shared ReadOnly Common As MELRADEXCommon = TestCommon.Instance
  Private Const Rm As String = "http://schemas.xmlsoap.org/ws/2005/02/rm"

  ''' <summary>A throttle of its own for each test (the program's one is made by CreateThrottleClass).</summary>
  Private Class Throttle
    Inherits MELRADEXThrottle
  End Class

  Private Shared Function Msg(JobId As Guid, TaskKey As String, TaskId As Guid, MachineKey As String, Machine As String, Optional Rm As String = "") As Message
    Dim H As String = String.Format("<{0} xmlns='MELRADEX'>{1}</{0}><{2} xmlns='MELRADEX'>{3}</{2}><{4} xmlns='MELRADEX'>{5}</{4}>",
                                    Keys.JobId, JobId, TaskKey, TaskId, MachineKey, Machine)
    Dim Xml As String = "<s:Envelope xmlns:s='http://www.w3.org/2003/05/soap-envelope'><s:Header>" & H & Rm & "</s:Header><s:Body><data/></s:Body></s:Envelope>"
    Return Message.CreateMessage(XmlReader.Create(New StringReader(Xml)), 65536, MessageVersion.Soap12)
  End Function

  Private Shared Sub Write(T As MELRADEXThrottle, Bytes As Integer, M As Message)
    T.SaveWriteStatistics(Common, Bytes, M, Bytes \ 2, Nothing, LogDetailLevels.None)
  End Sub

  Private Shared Sub Read(T As MELRADEXThrottle, Bytes As Integer, M As Message)
    T.SaveReadStatistics(Common, Bytes, M, Nothing, LogDetailLevels.None)
  End Sub

  ' A limit set per machine or per job holds back-to-back writes to it (5 x 43,192 B on the wire at 500 B/ms
  ' need at least 4 x 86 ms), the writer's sleep counted as part of each write.
  <Fact>
  Public Sub LimitsHoldBackToBackWrites()
    Dim T As New Throttle, JobId As Guid = Guid.NewGuid
    T.SaveConnectionInfo("LimitedHost", 500, 0, Common)
    T.SaveJobInfo(JobId, "Limited", 500, 0, Common)
    For Each Target In {(Guid.NewGuid, "LimitedHost"), (JobId, "OtherHost")}
      Dim Clock As Stopwatch = Stopwatch.StartNew
      For I As Integer = 1 To 5
        Write(T, 40000, Msg(Target.Item1, Keys.TaskId, Guid.NewGuid, "DestMachine", Target.Item2))
      Next
      Assert.InRange(Clock.ElapsedMilliseconds, 335, 1500)
    Next
  End Sub

  ' Writes, reads and stream writes are counted for the job with the wire overhead (+114 B per 1,460 B).
  <Fact>
  Public Sub TrafficIsCounted()
    Dim T As New Throttle, JobId As Guid = Guid.NewGuid, TaskId As Guid = Guid.NewGuid
    Write(T, 1000, Msg(JobId, Keys.TaskId, TaskId, "DestMachine", "Host2"))
    Read(T, 1000, Msg(JobId, Keys.TaskIdR, TaskId, "SourceMachine", "Host2"))
    T.IncrementWriteStreamCounters(Common, JobId, TaskId, "Host2", 3000, LogDetailLevels.None, Nothing)
    Dim S As TransmissionStatistics = T(JobId, Common)
    Assert.Equal({2L, 1114L + 3342L, 500L + 3342L, 1L, 1114L}, {S.WriteCount, S.WriteEncodedBytes, S.WriteDataBytes, S.ReadCount, S.ReadEncodedBytes})
  End Sub

  ' The same traffic read per task, per machine and for the whole system; an unknown job reads as nothing.
  <Fact>
  Public Sub StatisticsPerTaskMachineAndSystem()
    Dim T As New Throttle, JobId As Guid = Guid.NewGuid, TaskId As Guid = Guid.NewGuid
    T.SaveJobInfo(JobId, "Job3", 0, 0, Common)
    Write(T, 1000, Msg(JobId, Keys.TaskId, TaskId, "DestMachine", "Host3"))
    Read(T, 2000, Msg(JobId, Keys.TaskIdR, TaskId, "SourceMachine", "host3"))
    Dim Task As TransmissionStatistics = T.StatisticsForTask(TaskId, JobId, Common)
    Assert.Equal(("Job3", 1L, 1L, 2228L), (Task.JobDisplayId, Task.WriteCount, Task.ReadCount, Task.ReadEncodedBytes))
    Dim Cur, Max As Double
    Dim Host As TransmissionStatistics = T.StatisticsForEndpoint(Common, "Host3", Cur, Max)
    Assert.Equal(("HOST3", 1114L, 2228L), (Host.URIPath, Host.WriteEncodedBytes, Host.ReadEncodedBytes))
    Assert.Equal(1L, T(Guid.Empty, Common).WriteCount)
    Assert.Equal(0L, T(Guid.NewGuid, Common).WriteCount)
  End Sub

  ' The program's one throttle; its 1 s timer turns a timed block (a large write to a machine with a share-of-net
  ' limit, acknowledged by a read) into the machine's current rate; released jobs and tasks read as nothing.
  <Fact>
  Public Sub LifeCycleTimerAndRelease()
    MELRADEXThrottle.CreateThrottleClass()
    Dim T As MELRADEXThrottle = MELRADEXThrottle.cMELRADEXThrottle
    MELRADEXThrottle.CreateThrottleClass()
    Assert.Same(T, MELRADEXThrottle.cMELRADEXThrottle)
    T.InitializePerformanceCounters(Common)
    T.SaveConnectionInfo("Host4", 0, 0.5, Common)
    Dim JobId As Guid = Guid.NewGuid, TaskId As Guid = Guid.NewGuid
    Write(T, 40000, Msg(JobId, Keys.TaskId, TaskId, "DestMachine", "Host4",
      "<Sequence xmlns='" & Rm & "'><Identifier>urn:s</Identifier><MessageNumber>1</MessageNumber></Sequence>"))
    Read(T, 100, Msg(JobId, Keys.TaskIdR, TaskId, "SourceMachine", "Host4",
      "<r:SequenceAcknowledgement xmlns:r='" & Rm & "'><r:Identifier>urn:s</r:Identifier><r:AcknowledgementRange Lower='1' Upper='1'/></r:SequenceAcknowledgement>"))
    Dim Cur, Max As Double
    T.StatisticsForEndpoint(Common, "Host4", Cur, Max)
    Assert.True(Max > 0)
    Dim Clock As Stopwatch = Stopwatch.StartNew
    Do While Cur = 0 AndAlso Clock.ElapsedMilliseconds < 5000
      Threading.Thread.Sleep(20)
      T.StatisticsForEndpoint(Common, "Host4", Cur, Max)
    Loop
    Assert.Equal(Max, Cur)

    T.ReleaseTask(TaskId, JobId, Common)
    Assert.Equal(0L, T.StatisticsForTask(TaskId, JobId, Common).WriteCount)
    T.ReleaseJob(JobId, Common)
    Assert.Equal(0L, T(JobId, Common).WriteCount)
    Assert.Equal(1L, T.StatisticsForEndpoint(Common, "Host4", Cur, Max).WriteCount)
  End Sub

  ' In client mode debug mode switches the throttle's log detail on.
  <Fact>
  Public Sub ClientDebugModeLogsThrottle()
    Dim Debug As New MELRADEXCommon("ThrottleDebug", MELRADEXCommon.ProductIds.None, "1.0", "1.0.0.0", False, MELRADEXCommon.MELRADEXProgramIds.Miscellaneous)
    Debug.DebugMode = True
    Debug.cMELRADEXLog.DetailLevel = 0
    Call New Throttle().InitForClient(Debug)
    Assert.NotEqual(0, Debug.cMELRADEXLog.DetailLevel And LogDetailLevels.Throttle)
  End Sub
End Class
