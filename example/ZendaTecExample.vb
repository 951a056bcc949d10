Imports DorleTra
Imports ZendaTec

Module ZendaTecExample
  ''' <summary>A path taken apart, a status package split into budget-sized chunks.</summary>
  Sub Run(Common As MELRADEXCommon)
    ' SetServerName is passed by name, and the other optional parameters keep their defaults.
    Dim Path As New MELRADEXPathInfo("\\server\share\reports\q1.xlsx", SetServerName:=True)
    Console.WriteLine("Server={0}, Share={1}, Long form={2}", Path.ServerName(), Path.DriveOrShare, Path.InternalPath(True))
    Dim Pkg As New StatusPackage With {.LockStatuses = Enumerable.Range(0, 5).Select(Function(I) New LockStatus With {.FileName = "file" & I}).ToArray()}
    ' The loop ends only when MoveStatus has taken out the last locks and LockStatuses becomes
    ' Nothing.
    Do While Pkg.LockStatuses IsNot Nothing
      ' Each chunk's budget is 400 more than an empty StatusPackage's ClassSize.
      Console.WriteLine("Chunk with {0} locks", Pkg.MoveStatus(New StatusPackage().ClassSize + 400).LockStatuses.Length)
    Loop
  End Sub
End Module
