Imports System.ServiceModel
Imports System.Threading.Tasks
Imports RalveTec
Imports WcfServices
Imports Xunit
Imports ZendaTec

' Each bus is joined as its callers join it: a duplex channel to the service stand-in with the bus's callback
' object as InstanceContext, the ptr* delegates pointed at the proxy.
<Collection("MELRADEXStatusBus")> Public Class RalveTecTests
  ''' <summary>
  ''' Started once when the class is first used and shared by all three tests; each test reaches it
  ''' only through its FileIO, Jrnl or Status address.
  ''' </summary>
  Private Shared ReadOnly Server As WcfStandIn = WcfStandIn.Start()

  ''' <summary>
  ''' The InstanceContext makes the server's replies call into Callback, the bus's own callback
  ''' object, which hands them on through the ptrCallback* delegates each test sets before calling.
  ''' </summary>
  Private Shared Function Proxy(Of T)(Callback As Object, Address As EndpointAddress) As T
    Return New DuplexChannelFactory(Of T)(New InstanceContext(Callback), WcfStandIn.Binding(), Address).CreateChannel()
  End Function

  ''' <summary>
  ''' Waits at most 10 s, so a callback that never comes fails the test instead of hanging it;
  ''' Result is read only after that wait has succeeded.
  ''' </summary>
  Private Shared Function Arrived(Of T)(Got As TaskCompletionSource(Of T)) As T
    Assert.True(Got.Task.Wait(10000))
    Return Got.Task.Result
  End Function

  ' A file-IO request comes back through FileIOResponse; a copy-block ping through CallbackPingCopyBlockTask.
  <Fact>
  Public Sub FileIOBusCallsAndCallbacks()
    Dim P As IFileIOService = Proxy(Of IFileIOService)(SPIIOBus.CallbackFileIO, Server.FileIOAddress)
    ' The bus's outgoing calls below go out through these delegates, so each must point at the
    ' proxy before the first SPIIOBus call.
    SPIIOBus.ptrConnectToService = AddressOf P.ConnectToService
    SPIIOBus.ptrFileIORequest = AddressOf P.FileIORequest
    SPIIOBus.ptrPingCopyBlockTask = AddressOf P.PingCopyBlockTask
    Dim Response As New TaskCompletionSource(Of FileTaskRequest), Ping As New TaskCompletionSource(Of Guid)
    ' TrySetResult, not SetResult, so a second callback of the same kind returns False instead of
    ' throwing on the callback thread.
    SPIIOBus.ptrFileIOResponse = Sub(R) Response.TrySetResult(R)
    SPIIOBus.ptrCallbackPingCopyBlockTask = Sub(Id) Ping.TrySetResult(Id)

    ' The response arrives as a new object through the callback, so the round trip is checked by
    ' RequestId, not by identity.
    Dim Req As New FileTaskRequest(1) With {.PrimaryFileName = "a.txt"}
    SPIIOBus.FileIORequest(Req)
    Assert.Equal(Req.RequestId, Arrived(Response).RequestId)
    ' Nothing is checked from ConnectToService; the call only has to complete before the ping goes
    ' out.
    SPIIOBus.ConnectToService(2, "here", Guid.NewGuid, "Job1", New FileIOConnectData)
    Dim TaskId As Guid = Guid.NewGuid
    SPIIOBus.PingCopyBlockTask(TaskId)
    Assert.Equal(TaskId, Arrived(Ping))
  End Sub

  ' A lock list sent comes back through CallbackLockList.
  <Fact>
  Public Sub JrnlBusLockListComesBack()
    Dim P As ISPIFileJrnl = Proxy(Of ISPIFileJrnl)(MELRADEXJrnlBus.CallbackJrnl, Server.JrnlAddress)
    MELRADEXJrnlBus.ptrExchangeLockLists = AddressOf P.ExchangeLockLists
    Dim Got As New TaskCompletionSource(Of LockList)
    MELRADEXJrnlBus.ptrCallbackLockList = Sub(L) Got.TrySetResult(L)
    ' JobKey and the one lock's file name are the two values compared after the round trip.
    Dim Sent As New LockList With {.JobKey = Guid.NewGuid}
    Sent.Locks.Add(New LockStatus With {.FileName = "a.txt"})
    MELRADEXJrnlBus.ExchangeLockLists(Sent)
    Dim Back As LockList = Arrived(Got)
    Assert.Equal(Sent.JobKey, Back.JobKey)
    Assert.Equal("a.txt", Back.Locks.Single().FileName)
  End Sub

  ' Published status reaches the subscriber as a package; a command and its completion come back; configuration kept.
  <Fact>
  Public Sub StatusBusPublishCommandsAndConfiguration()
    Dim P As ISPIStatus = Proxy(Of ISPIStatus)(MELRADEXStatusBus.CallbackStatus, Server.StatusAddress)
    MELRADEXStatusBus.ptrSubscribe = AddressOf P.Subscribe
    MELRADEXStatusBus.ptrPublish = AddressOf P.Publish
    MELRADEXStatusBus.ptrSendCommand = AddressOf P.SendCommand
    MELRADEXStatusBus.ptrSendCommandResponse = AddressOf P.SendCommandCompletion
    MELRADEXStatusBus.ptrSendConfiguration = AddressOf P.SendConfiguration
    MELRADEXStatusBus.ptrGetConfiguration = AddressOf P.GetConfiguration
    Dim Pkgs As New TaskCompletionSource(Of StatusPackage()), Cmd As New TaskCompletionSource(Of CommandRequest), Done As New TaskCompletionSource(Of CommandRequest)
    ' Each status callback also gets an Id argument, which these tests ignore; only the first
    ' payload is kept.
    MELRADEXStatusBus.ptrCallbackStatusPackages = Sub(S, Id) Pkgs.TrySetResult(S)
    MELRADEXStatusBus.ptrCallbackCommand = Sub(C, Id) Cmd.TrySetResult(C)
    MELRADEXStatusBus.ptrCallbackCommandCompleted = Sub(C, Id) Done.TrySetResult(C)

    Assert.Null(MELRADEXStatusBus.Subscribe(New SubscribeRequest With {.ComServiceId = Guid.NewGuid}))
    Dim JobId As Guid = Guid.NewGuid
    ' StatusChange marks LockStatuses as the changed part, and the package that arrives must carry
    ' this JobId and the lock file name b.txt.
    MELRADEXStatusBus.Publish(New PublisherInfo With {.ComServiceId = Guid.NewGuid, .JobId = JobId, .LockStatuses = {New LockStatus With {.FileName = "b.txt"}},
                              .StatusChange = PublisherInfo.StatusChangeFlags.LockStatuses})
    ' Single() also fails the test unless exactly one package came in that callback.
    Dim Pkg As StatusPackage = Arrived(Pkgs).Single()
    Assert.Equal(JobId, Pkg.JobId)
    Assert.Equal("b.txt", Pkg.LockStatuses.Single().FileName)

    Dim Command As New CommandRequest With {.JobId = JobId}
    MELRADEXStatusBus.SendCommand(Command)
    Assert.Equal(Command.RequestId, Arrived(Cmd).RequestId)
    ' The same request is sent as a completion, so its RequestId must come back a second time,
    ' through CallbackCommandCompleted rather than CallbackCommand.
    MELRADEXStatusBus.SendCommandCompletion(Command)
    Assert.Equal(Command.RequestId, Arrived(Done).RequestId)

    ' The text sent must come back unchanged from GetConfiguration(0).
    MELRADEXStatusBus.SendConfiguration("<Config/>")
    Assert.Equal("<Config/>", MELRADEXStatusBus.GetConfiguration(0))
  End Sub
End Class
