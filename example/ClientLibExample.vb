Imports DorleTra
Imports MELRADEXComConfigLib

Module ClientLibExample
  ''' <summary>A client's connection configuration made, saved and read back; the status service's stand-in asked for its status.</summary>
  Sub Run(Common As MELRADEXCommon)
    ' The file sits in the temp folder under a fixed name, so the writer here and the second
    ' instance below share it.
    Dim File = IO.Path.Combine(IO.Path.GetTempPath(), "ClientLibExample.xml")
    Dim Config As New MELRADEXComConfig(Common, File)
    Config.FindOrCreateServiceConfig("localhost").Flags = PelneVex.MFTEnums.Server_ServiceConfigsFlags.Scheduler
    Config.WriteXMLDatabase()
    ' A new MELRADEXComConfig is built on the same file, so the list it gives comes from what
    ' WriteXMLDatabase saved, not from Config's memory.
    For Each Service In New MELRADEXComConfig(Common, File).ServiceConfigList()
      ' Index 0 needs every listed service to have at least one destination config.
      Console.WriteLine("Service " & Service.ComputerName & " scheduler=" & Service.HasScheduler & " connection " & Service.DestinationConfigs(0).ToString())
    Next
    ' End Using disposes ServiceSet first, then StandIn.
    Using StandIn = WcfServices.WcfStandIn.Start(), ServiceSet As New MELRADEXComServiceSetLib.ComServiceSet(Common, Config)
      ' The skipped optional arguments keep their defaults. Sched1 is added to the Config that
      ' ServiceSet was built on before it is asked for.
      Config.FindOrCreateServiceConfig("Sched1", StandIn.StatusAddress.Uri.Host, , , , StandIn.StatusAddress.Uri.Port)
      Console.WriteLine("Sched1: " & ServiceSet.FindOrCreateServiceItem("Sched1").StatusGetServiceStatus().ToString())
    End Using
  End Sub
End Module
