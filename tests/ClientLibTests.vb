Imports MELRADEXComConfigLib
Imports PelneVex.MFTEnums
Imports Xunit

Public Class ClientLibTests

    <Fact> Public Sub C1_ConfigIsWrittenAndReadBack()
        Dim File = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString(), "Config.xml")
        Dim Config As New MELRADEXComConfig(TestCommon.Instance, File)
        Dim Box = Config.FindOrCreateServiceConfig("Box1", "box1.lan", AgentConfig_Flags.Source, BindingTypes.GUI_SERVICE, EncryptionTypes.UseDefault, 9100, Server_ServiceConfigsFlags.ManualAdd)
        Box.Flags = Box.Flags Or Server_ServiceConfigsFlags.Scheduler
        Box.AddConnection().AccessName = "box1.other"
        Assert.Same(Box, Config.FindOrCreateServiceConfig("BOX1", "", AgentConfig_Flags.Server, BindingTypes.NetTcp, EncryptionTypes.None, 1, Server_ServiceConfigsFlags.None))
        Assert.Equal("BOX1", Config.FindOrCreateServiceConfig("Box2", "box1.lan").DuplicateAccessNameUse("BOX1.LAN").ToUpperInvariant())
        Config.WriteXMLDatabase()
        Config.DeleteServiceConfig(Box.ServiceConfigId)
        Config.DiscardChanges()
        Assert.False(Config.DBHasChanges)

        Dim Read = New MELRADEXComConfig(TestCommon.Instance, File).ServiceConfigList().Single(Function(s) s.ComputerName = "Box1")
        Assert.True(Read.HasScheduler)
        Assert.Equal(Server_ServiceConfigsFlags.ManualAdd Or Server_ServiceConfigsFlags.Scheduler, Read.Flags)
        Assert.Equal({"box1.lan:9100", "box1.other:0"}, Read.DestinationConfigs.Select(Function(c) c.AccessName & ":" & c.Port))
        Assert.Equal(AgentConfig_Flags.Source, Read.DestinationConfigs(0).Flags)
        IO.Directory.Delete(IO.Path.GetDirectoryName(File), True)
    End Sub
End Class
