Imports DorleTra

''' <summary>One short example per library of the back end.</summary>
Module Program
  Sub Main()
    ' One MELRADEXCommon is shared by every example.
    Dim Common As New MELRADEXCommon("Example", MELRADEXCommon.ProductIds.None, "1.0", "1.0.0.0", False, MELRADEXCommon.MELRADEXProgramIds.Miscellaneous)
    ' The examples run in sequence, and each returns before the next starts.
    DorleTraExample.Run(Common)
    ZendaTecExample.Run(Common)
    DalvaTixExample.Run(Common)
    SyviRelExample.Run(Common)
    RalveTecExample.Run(Common)
    JalviLiaExample.Run(Common)
    ClientLibExample.Run(Common)
  End Sub
End Module
