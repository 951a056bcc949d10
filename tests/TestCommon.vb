Imports DorleTra

''' <summary>The one program context the tests share, made as a program makes it.</summary>
Friend Module TestCommon
  Friend ReadOnly Instance As New MELRADEXCommon("BackEndTests", MELRADEXCommon.ProductIds.None, "1.0", "1.0.0.0", False, MELRADEXCommon.MELRADEXProgramIds.Miscellaneous)
End Module
