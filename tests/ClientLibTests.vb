Imports System.ServiceModel
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports PelneVex.MFTEnums
Imports Xunit
Imports ZendaTec

''' <summary>In the status bus's collection: its handlers are shared by the whole process.</summary>
<Collection("MELRADEXStatusBus")> Public Class ClientLibTests

    <Fact> Public Sub ConfigIsWrittenAndReadBack()
        ' The file sits in a new Guid-named folder, and the test deletes that whole folder at the
        ' end.
        Dim File = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString(), "Config.xml")
        Dim Config As New MELRADEXComConfig(TestCommon.Instance, File)
        ' Box1 starts as a Source destination on port 9100 with ManualAdd; the read-back below
        ' expects these values, plus Scheduler.
        Dim Box = Config.FindOrCreateServiceConfig("Box1", "box1.lan", AgentConfig_Flags.Source, BindingTypes.GUI_SERVICE, EncryptionTypes.UseDefault, 9100, Server_ServiceConfigsFlags.ManualAdd)
        Box.Flags = Box.Flags Or Server_ServiceConfigsFlags.Scheduler
        ' The added connection has only its access name set, so its port reads back as 0, giving
        ' 'box1.other:0'.
        Box.AddConnection().AccessName = "box1.other"
        ' Looking up 'BOX1' returns the same object, so names match without regard to case. The
        ' differing flags, binding, encryption and port passed here leave the existing entry as it
        ' was, as the flag checks after the reload show.
        Assert.Same(Box, Config.FindOrCreateServiceConfig("BOX1", "", AgentConfig_Flags.Server, BindingTypes.NetTcp, EncryptionTypes.None, 1, Server_ServiceConfigsFlags.None))
        ' Box2 is created with Box1's access name, and asking who already uses 'BOX1.LAN' gives
        ' Box1's name; upper-casing lets the check pass whatever case the name comes back in.
        Assert.Equal("BOX1", Config.FindOrCreateServiceConfig("Box2", "box1.lan").DuplicateAccessNameUse("BOX1.LAN").ToUpperInvariant())
        Config.WriteXMLDatabase()
        ' DiscardChanges drops the pending delete and leaves no unsaved changes, so the file read
        ' below holds what WriteXMLDatabase wrote.
        Config.DeleteServiceConfig(Box.ServiceConfigId)
        Config.DiscardChanges()
        Assert.False(Config.DBHasChanges)

        ' A second config object reads the same file, so the asserts see only what reached disk;
        ' Single also proves Box1 was stored once.
        Dim Read = New MELRADEXComConfig(TestCommon.Instance, File).ServiceConfigList().Single(Function(s) s.ComputerName = "Box1")
        Assert.True(Read.HasScheduler)
        Assert.Equal(Server_ServiceConfigsFlags.ManualAdd Or Server_ServiceConfigsFlags.Scheduler, Read.Flags)
        ' Destinations keep their order: first the one made with the config (port 9100), then the
        ' one from AddConnection.
        Assert.Equal({"box1.lan:9100", "box1.other:0"}, Read.DestinationConfigs.Select(Function(c) c.AccessName & ":" & c.Port))
        Assert.Equal(AgentConfig_Flags.Source, Read.DestinationConfigs(0).Flags)
        ' Removes the Guid-named folder together with the config file in it.
        IO.Directory.Delete(IO.Path.GetDirectoryName(File), True)
    End Sub

    <Fact> Public Sub SubscriptionBringsLockStatusesToTheEvent()
        Using StandIn = WcfServices.WcfStandIn.Start()
            Dim Config As New MELRADEXComConfig(TestCommon.Instance, IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml"))
            Config.FindOrCreateServiceConfig("Sched1", StandIn.StatusAddress.Uri.Host, , , , StandIn.StatusAddress.Uri.Port)
            Dim Received As New Concurrent.BlockingCollection(Of StatusPackage())
            Using ServiceSet As New ComServiceSet(TestCommon.Instance, Config)
                AddHandler ServiceSet.StatusPackages, Sub(Pkgs, Id) Received.Add(Pkgs)
                ' 'SCHED1' finds the 'Sched1' entry, so the lookup ignores case; LockStatusAll
                ' asks for the lock statuses this test then expects.
                ServiceSet.FindOrCreateServiceItem("SCHED1").StatusSubscribe(New SubscribeRequest With {.DetailsNeeded = SubscribeRequest.StatusDetailFlags.LockStatusAll})
                ' The scheduler's side: a publisher sends a lock status to the service.
                Dim Publisher = New DuplexChannelFactory(Of ISPIStatus)(New InstanceContext(New RalveTec.MELRADEXStatusBus), WcfServices.WcfStandIn.Binding(), StandIn.StatusAddress).CreateChannel()
                ' StatusChange names LockStatuses, so the published package carries the lock list.
                Publisher.Publish(New PublisherInfo With {.ComServiceId = Guid.NewGuid, .StatusChange = PublisherInfo.StatusChangeFlags.LockStatuses,
                                  .LockStatuses = {New LockStatus With {.LockId = Guid.NewGuid, .FileName = "a.txt", .LockOwner = "DOM\BOB"}}})
                Dim Packages As StatusPackage() = Nothing
                ' The package reaches the handler through the service's callback rather than
                ' through Publish's return, so TryTake waits up to 10000 ms.
                Assert.True(Received.TryTake(Packages, 10000))
                ' Exactly one package with exactly one lock status is expected; Single throws on
                ' any other count.
                Assert.Equal("a.txt DOM\BOB", Packages.Single().LockStatuses.Select(Function(l) l.FileName & " " & l.LockOwner).Single())
            End Using
        End Using
    End Sub

    <Fact> Public Sub NewComputerListsItsConnectionOnce()
        ' A new config made from just a name and an access name gets one destination, carrying
        ' that access name.
        Dim Box = New MELRADEXComConfig(TestCommon.Instance, IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")).FindOrCreateServiceConfig("Box3", "box3.lan")
        Assert.Equal({"box3.lan"}, Box.DestinationConfigs.Select(Function(c) c.AccessName))
        ' Deleting that destination by its AgentConfigId leaves the computer with none.
        Box.DeleteConnection(Box.DestinationConfigs(0).AgentConfigId)
        Assert.Empty(Box.DestinationConfigs)
    End Sub

    <Fact> Public Sub UnreachableServiceIsOneLostConnection()
        ' Port 0 lets the system pick a free port, and stopping the listener at once leaves a port
        ' that nothing listens on, so calls to it fail.
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Free.Stop()
        Dim Config As New MELRADEXComConfig(TestCommon.Instance, IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml"))
        Config.FindOrCreateServiceConfig("Gone1", "127.0.0.1", , , , CType(Free.LocalEndpoint, Net.IPEndPoint).Port)
        Dim Lost = 0
        Using ServiceSet As New ComServiceSet(TestCommon.Instance, Config)
            ' The count is kept with Interlocked, so it stays right even if the handler runs on
            ' another thread.
            AddHandler ServiceSet.ConnectionLost, Sub(i, ex, Name) Threading.Interlocked.Increment(Lost)
            ' Two failing calls go to the same item, and each one is expected to throw.
            For Each Unused In {1, 2}
                Assert.Throws(Of DorleTra.MELRADEXException)(Sub() ServiceSet.FindOrCreateServiceItem("Gone1").StatusGetServiceStatus())
            Next
        End Using
        ' The second failure, on a connection already lost, must raise no second ConnectionLost
        ' event.
        Assert.Equal(1, Lost)
    End Sub

    <Fact> Public Sub LostConnectionComesBackByItself()
        ' This is a Shared setting and stays at 1 for the rest of the process; one second lets the
        ' reconnect happen well within the 10000 ms waits below.
        ComServiceSet.AnnouncementSeconds = 1
        ' Host wraps the same StatusServiceStandIn object as StandIn but is opened only after
        ' StandIn's own hosts are closed, so the service comes back at the same address with the
        ' same state.
        Using StandIn = WcfServices.WcfStandIn.Start(), Host As New ServiceHost(StandIn.Status)
            Dim Config As New MELRADEXComConfig(TestCommon.Instance, IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml"))
            Config.FindOrCreateServiceConfig("Sched2", StandIn.StatusAddress.Uri.Host, , , , StandIn.StatusAddress.Uri.Port)
            Dim Events As New Concurrent.BlockingCollection(Of String), Received As New Concurrent.BlockingCollection(Of StatusPackage())
            Using ServiceSet As New ComServiceSet(TestCommon.Instance, Config)
                AddHandler ServiceSet.StatusPackages, Sub(Pkgs, Id) Received.Add(Pkgs)
                AddHandler ServiceSet.ConnectionLost, Sub(i, ex, Name) Events.Add("Lost")
                ' As the tray program does: each established connection subscribes again.
                AddHandler ServiceSet.ConnectionEstablished, Sub(Item)
                                                                 Item.StatusSubscribe(New SubscribeRequest With {.DetailsNeeded = SubscribeRequest.StatusDetailFlags.LockStatusAll})
                                                                 Events.Add("Established")
                                                             End Sub
                StandIn.Dispose()
                Assert.Throws(Of DorleTra.MELRADEXException)(Sub() ServiceSet.FindOrCreateServiceItem("Sched2").StatusGetServiceStatus())
                ' The ComServiceSet is never told the service is back; the test only reopens the
                ' old address and waits.
                Host.AddServiceEndpoint(GetType(ISPIStatus), WcfServices.WcfStandIn.Binding(), StandIn.StatusAddress.Uri)
                Host.Open()
                Dim E1 As String = Nothing, E2 As String = Nothing
                Assert.True(Events.TryTake(E1, 10000) AndAlso Events.TryTake(E2, 10000))
                ' The events must come in this order: the loss first, then the new connection.
                Assert.Equal("Lost Established", E1 & " " & E2)
                ' The package can only arrive through the subscription made again in the
                ' ConnectionEstablished handler, since the set subscribes nowhere else in this
                ' test.
                Dim Publisher = New DuplexChannelFactory(Of ISPIStatus)(New InstanceContext(New RalveTec.MELRADEXStatusBus), WcfServices.WcfStandIn.Binding(), StandIn.StatusAddress).CreateChannel()
                Publisher.Publish(New PublisherInfo With {.ComServiceId = Guid.NewGuid, .StatusChange = PublisherInfo.StatusChangeFlags.LockStatuses, .LockStatuses = {New LockStatus With {.FileName = "b.txt"}}})
                Dim Packages As StatusPackage() = Nothing
                Assert.True(Received.TryTake(Packages, 10000))
                Assert.Equal("b.txt", Packages.Single().LockStatuses.Single().FileName)
            End Using
        End Using
    End Sub
End Class
