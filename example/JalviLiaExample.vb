Imports DorleTra
Imports JalviLia

Module JalviLiaExample
  ''' <summary>The program's throttle: limits set for a job and a machine, then the job's statistics read.</summary>
  Sub Run(Common As MELRADEXCommon)
    MELRADEXThrottle.CreateThrottleClass()
    Dim Throttle As MELRADEXThrottle = MELRADEXThrottle.cMELRADEXThrottle
    Throttle.InitializePerformanceCounters(Common)
    Dim JobId As Guid = Guid.NewGuid
    Throttle.SaveJobInfo(JobId, "Nightly", 125, 0, Common)
    Throttle.SaveConnectionInfo("BRANCH-SERVER", 0, 0.5, Common)
    Console.WriteLine(Throttle(JobId, Common))
  End Sub
End Module
