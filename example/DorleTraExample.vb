Imports DorleTra

Module DorleTraExample
  ''' <summary>A log file written, a routine trace, a formatted byte count.</summary>
  Sub Run(Common As MELRADEXCommon)
    Dim Log As MELRADEXLog = Common.cMELRADEXLog
    ' The GUID subfolder gives each run a folder of its own, and LogFolder ends with a separator.
    Log.LogFolder = IO.Path.Combine(IO.Path.GetTempPath(), "BackEndExample", Guid.NewGuid().ToString()) & IO.Path.DirectorySeparatorChar
    ' The folder must exist before LogStart.
    IO.Directory.CreateDirectory(Log.LogFolder)
    Log.LogStart()
    ' The level returned here goes back to RoutinePop, which pairs the two calls.
    Dim Level As Integer = Common.MELRADEX_RoutinePush("DorleTraExample.Run", 1)
    ' 5L makes the product a Long: 5,368,709,120 bytes would overflow an Integer.
    Log.InsertMsg("5 GiB is " & Common.MELRADEX_ByteCountToString(5L * 1024 * 1024 * 1024), True, True)
    Console.WriteLine("Routine trace:" & Environment.NewLine & Common.MELRADEX_DumpRoutineTrace())
    Common.MELRADEX_RoutinePop(Level)
    Log.LogStop()
    For Each LogFile As String In IO.Directory.GetFiles(Log.LogFolder) : Console.WriteLine("Log file: " & LogFile) : Next
  End Sub
End Module
