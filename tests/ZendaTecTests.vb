Imports System.Security.AccessControl
Imports System.ServiceModel.Channels
Imports PelneVex
Imports Xunit
Imports ZendaTec

' FindDataTakesEntryAndFixesZone sets the process time zone for a moment, so no other test runs alongside.
<CollectionDefinition("ProcessTimeZone", DisableParallelization:=True)>
Public Class ProcessTimeZone
End Class

<Collection("ProcessTimeZone")>
Public Class ZendaTecTests
  ' A package larger than the budget drains in chunks; the last one says EndOfReply and nothing is lost.
  <Fact>
  Public Sub StatusPackageDrainsInChunks()
    Dim Pkg As New MFTFileStatusPkg With {.CompletedActions = New List(Of MFTCompletedAction)}
    For I As Integer = 1 To 10 : Pkg.CompletedActions.Add(New MFTCompletedAction) : Next
    Dim Budget As Integer = New MFTFileStatusPkg().ClassSize + 3 * New MFTCompletedAction().ClassSize + 1
    Dim Moved As Integer = 0, Chunks As Integer = 0
    Do
      Dim Chunk As MFTFileStatusPkg = Pkg.MoveStatus(Budget)
      Moved += Chunk.CompletedActions.Count : Chunks += 1
      If (Chunk.Flags And MFTFileStatusPkg.MFTFileStatusPkg_Flags.EndOfReply) <> 0 Then Exit Do
    Loop While Chunks < 20
    Assert.Equal(10, Moved)
  End Sub

  ' The lock that does not fit is not charged, so a later part still fits in the same chunk.
  <Fact>
  Public Sub LockChunksLeaveRoomForLaterParts()
    Dim L As Integer = New LockStatus().ClassSize
    Dim Sp As New StatusPackage With {.LockStatuses = {New LockStatus, New LockStatus, New LockStatus}, .QueuedForRetry = {"a"}}
    Dim Chunk As StatusPackage = Sp.MoveStatus(New StatusPackage().ClassSize + 2 * L + 5)
    Assert.Equal(2, Chunk.LockStatuses.Length)
    Assert.NotNull(Chunk.QueuedForRetry)

    Dim Lock As New LockStatus With {.LockId = Guid.NewGuid}
    Dim Pub As New PublisherInfo With {.LockStatusList = New Dictionary(Of Guid, LockStatus) From {{Lock.LockId, Lock}},
      .QueuedForRetry = {"a"}, .StatusChange = PublisherInfo.StatusChangeFlags.LockStatuses Or PublisherInfo.StatusChangeFlags.QueuedForRetry}
    Dim PubChunk As PublisherInfo = Pub.MoveStatus(New PublisherInfo().ClassSize + L + 5, New Dictionary(Of Guid, LockStatus), True)
    Assert.Single(PubChunk.LockStatuses)
    Assert.NotNull(PubChunk.QueuedForRetry)
  End Sub

  ' A task request clones with its own paths, keeps its chain, and sorts by request order.
  <Fact>
  Public Sub FileTaskRequestClonesAndSorts()
    Dim T As New FileTaskRequest(1) With {.Subfolder = "Reports\", .RequestOrder = 9, .WhenToProcess = #1/1/2020#}
    T.ActionPaths(0).RootPath = "C:\Data\"
    T.PrimaryFileName = "a.txt"
    Assert.Equal("C:\Data\Reports\a.txt", T.FullPath(0))
    Dim C As FileTaskRequest = T.Clone()
    C.RequestOrder = 5
    Assert.Equal(T.RequestId, C.ParentRequestId)
    Assert.NotSame(T.ActionPaths(0), C.ActionPaths(0))
    Dim L As New List(Of FileTaskRequest) From {T, C}
    L.Sort(New FileTaskRequestComparer)
    Assert.Same(C, L(0))
    Assert.Contains("a.txt", T.ToString())
  End Sub

  ' A UNC path is parsed; with no network here the server name, local path and DFS fall back to the path itself.
  <Fact>
  Public Sub PathInfoParsesAndResolves()
    Dim P As New MELRADEXPathInfo("\\srv\share\dir\file.txt", SetServerName:=True)
    Assert.Equal("srv", P.ServerName())
    Assert.Equal("\\srv\share", P.DriveOrShare)
    Assert.Equal("\dir\", P.Directory)
    Assert.Equal("file", P.FileName)
    Assert.Equal("\\?\UNC\srv\share\dir\file.txt", P.InternalPath(True))
    Dim Local As String = "\\" & DorleTra.MachineName.LocalMachine.ComputerName & "\docs\a.txt"
    Assert.Equal(Local, New MELRADEXPathInfo(Local).LocalPath())
    Assert.Equal("Z:\dir\f", New MELRADEXPathInfo("Z:\dir\f", SetUNCPath:=True).UNCPath)
    Assert.Equal("C:\root", New MELRADEXPathInfo("C:\root\", RootPathLength:=8).RootPath)
  End Sub

  ' A find-data entry takes name, size and times; FixZone moves the times by the zone offset, ConvertToUTC to UTC.
  <Fact>
  Public Sub FindDataTakesEntryAndFixesZone()
    Dim Ft As Long = New Date(2020, 1, 1).ToFileTimeUtc()
    Dim W As New WinAPIs.WIN32_FIND_DATA With {.cFileName = "a.txt", .nFileSizeHigh = 1, .nFileSizeLow = 5,
      .ftCreationTime = Ft, .ftLastAccessTime = Ft, .ftLastWriteTime = Ft}
    Dim TZ As String = Environment.GetEnvironmentVariable("TZ")
    ' Mono keeps TimeZone.CurrentTimeZone apart from TimeZoneInfo's cache for a minute; both are dropped.
    Dim SetZone = Sub(Zone As String)
                    Environment.SetEnvironmentVariable("TZ", Zone) : TimeZoneInfo.ClearCachedData()
                    GetType(TimeZone).GetField("currentTimeZone", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)?.SetValue(Nothing, Nothing)
                  End Sub
    SetZone("Etc/GMT+5")
    Try
      Dim M As New MELRADEXFindDataMember(W, FixZone:=True)
      Assert.Equal("a.txt", M.FileName)
      Assert.Equal(4294967301L, M.FileSize)
      Assert.Equal(Ft - TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks, M.ftLastWriteTime)
      Assert.Equal(TimeSpan.FromHours(-5), TimeZone.CurrentTimeZone.GetUtcOffset(Now))
      ' ConvertToUTC reads the times as local clock times: midnight at UTC-5 is 05:00 UTC.
      Assert.Equal(Ft + TimeSpan.FromHours(5).Ticks, New MELRADEXFindDataMember(W, ConvertToUTC:=True).ftLastWriteTime)
    Finally
      SetZone(TZ)
    End Try
  End Sub

  ' Matching parts drop out of SecInfo, and the SACL section does not repeat the DACL-defaulted note.
  <Fact>
  Public Sub SecurityDescriptorsCompareAndTrace()
    Dim A As New CommonSecurityDescriptor(False, False, "O:BAG:BAD:(A;;FA;;;BA)S:(AU;SA;FA;;;WD)")
    Dim B As New CommonSecurityDescriptor(False, False, "O:BAG:BAD:(A;;FR;;;BA)S:(AU;SA;FA;;;WD)")
    Dim All As WinAPIs.SECURITY_INFORMATION = WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or
      WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
    Dim SD As New MELRADEXSecurityDescriptor With {.SecurityDescriptor = A, .SecInfo = All}
    Assert.False(SD.CompareSecurity(B))
    Assert.Equal(WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION, SD.SecInfo)

    Dim Defaulted As New CommonSecurityDescriptor(False, False, A.ControlFlags Or ControlFlags.DiscretionaryAclDefaulted,
      A.Owner, A.Group, A.SystemAcl, A.DiscretionaryAcl)
    Dim Text As String = MELRADEXSecurityDescriptor.TraceSecurityDescriptor(Defaulted)
    Assert.Contains("Auditing Values:", Text)
    Assert.Single(Text.Split({"DACL values obtained from defaults."}, StringSplitOptions.None).Skip(1))
  End Sub

  ' Browse nodes build paths from their parents and report rule-state changes.
  <Fact>
  Public Sub BrowseNodesBuildPaths()
    Dim Root As New ShellObject With {.DisplayName = "Server", .ParseName = "C:"}
    Dim Kid As New ShellObject With {.DisplayName = "Temp", .ParseName = "Temp", .ParentObject = Root}
    Assert.Equal("C:\Temp", Kid.FullPath)
    Assert.Equal("Server|Temp", Kid.SearchPath)
    Dim Changed As String = Nothing
    AddHandler Kid.PropertyChanged, Sub(s, e) Changed = e.PropertyName
    Kid.ObjectRuleState = Windows.Automation.ToggleState.On
    Assert.Equal("ObjectRuleState", Changed)
  End Sub

  ' A typed header is read back from a message's headers; a missing one gives the default.
  <Fact>
  Public Sub MessageHeadersReadBack()
    Dim Msg As Message = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, "Test")
    Dim Id As Guid = Guid.NewGuid()
    Msg.Headers.Add(MessageHeader.CreateHeader("JobId", "MELRADEX", Id))
    Assert.Equal(Id, MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Msg.Headers, "JobId"))
    Assert.Equal(Guid.Empty, MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Msg.Headers, "TaskId"))
  End Sub

  ' Contracts round-trip through DataContractSerializer, as their operations send them, and print themselves;
  ' members that share an Order go on the wire by name.
  <Fact>
  Public Sub ContractsSerializeAndPrint()
    Dim Wire As String = Nothing
    Dim RoundTrip = Function(Value As Object) As Object
                      Dim Dcs As New Runtime.Serialization.DataContractSerializer(Value.GetType())
                      Dim Ms As New IO.MemoryStream
                      Dcs.WriteObject(Ms, Value) : Wire = Text.Encoding.UTF8.GetString(Ms.ToArray()) : Ms.Position = 0
                      Return Dcs.ReadObject(Ms)
                    End Function
    Dim Data As New FileIOConnectData With {.ComputerName = "AGENT1", .VersionInt = 7, .Flags = FileIOConnectData.ConnectFlags.DropOldCallbacks}
    Assert.Equal(Data.ToString(), RoundTrip(Data).ToString())
    Assert.True(Wire.IndexOf("<Flags>") < Wire.IndexOf("<VersionInt>"), Wire)
    Assert.Contains("ComputerName=AGENT1", Data.ToString())
    Dim Db As New MELRADEXSqlDatabase With {.DBName = "Sales", .BackupFileList = {New MELRADEXSqlBackupFile}}
    Assert.Equal(Db.ToString(), RoundTrip(Db).ToString())
  End Sub
End Class
