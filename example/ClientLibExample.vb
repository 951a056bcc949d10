Imports DorleTra
Imports MELRADEXComConfigLib

Module ClientLibExample
  ''' <summary>A client's connection configuration made, saved and read back.</summary>
  Sub Run(Common As MELRADEXCommon)
    Dim File = IO.Path.Combine(IO.Path.GetTempPath(), "ClientLibExample.xml")
    Dim Config As New MELRADEXComConfig(Common, File)
    Config.FindOrCreateServiceConfig("localhost").Flags = PelneVex.MFTEnums.Server_ServiceConfigsFlags.Scheduler
    Config.WriteXMLDatabase()
    For Each Service In New MELRADEXComConfig(Common, File).ServiceConfigList()
      Console.WriteLine("Service " & Service.ComputerName & " scheduler=" & Service.HasScheduler & " connection " & Service.DestinationConfigs(0).ToString())
    Next
  End Sub
End Module
