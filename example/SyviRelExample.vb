Imports DorleTra
Imports SyviRel

Module SyviRelExample
  ''' <summary>A control value set and read, a sequence number, a table filled, against the SQL Server stand-in.</summary>
  Sub Run(Common As MELRADEXCommon)
    ' The "N" format gives 32 hex digits without hyphens, so each run gets its own folder.
    Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "BackEndExample", "SqlServer" & Guid.NewGuid().ToString("N"))
    ' End Using disposes Db first, then Server.
    Using Server As New SqlServerStandIn.SqlServerStandIn(Folder), Db As New MELRADEXAdoNet(Common)
      Db.DBConnString = "Server=127.0.0.1," & Server.Port & ";Initial Catalog=Example;User ID=sa;Password=sa"
      ' The script, read from the program's folder, must run before any Control call so that its
      ' objects exist.
      Db.ExecuteCmd(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "MELRADEX_Control.sql")))
      Db.ControlValueSet("Greeting", "Hello from " & Db.DatabaseName)
      Console.WriteLine("Control value Greeting: " & Db.ControlValueGet("Greeting", ""))
      Console.WriteLine("Next order number: " & Db.ControlNumIncrement("OrderNumber"))
      ' Table starts as Nothing and is read after the fill, so FillDataTable must supply it.
      Dim Table As DataTable = Nothing
      Db.FillDataTable("SELECT ItemName, IntegerValue, LastUser FROM MELRADEX_Control", Table)
      For Each Row As DataRow In Table.Rows
        Console.WriteLine(MELRADEXAdoNet.DisplayRow(Table, Row))
      Next
    End Using
  End Sub
End Module
