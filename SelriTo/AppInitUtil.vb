Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib

''' <summary>
''' Start-up steps shared by the client programs.
''' </summary>
Public Module AppInitUtil

    ''' <summary>The one switch is /trace (or -trace), which starts the log; anything else makes the command line invalid.</summary>
    Public Function ProcessCommandLine(ByVal Common As MELRADEXCommon) As Boolean
        For Each Arg As String In Environment.GetCommandLineArgs().Skip(1)
            If Not (Arg.Equals("/trace", StringComparison.OrdinalIgnoreCase) OrElse Arg.Equals("-trace", StringComparison.OrdinalIgnoreCase)) Then Return False
            Common.cMELRADEXLog.LogStart(True, True, 0)
        Next
        Return True
    End Function

    ''' <summary>The service set over the connection configuration kept in the product's shared data folder.</summary>
    Public Function GetConfiguredComServiceSet(ByVal Common As MELRADEXCommon) As ComServiceSet
        IO.Directory.CreateDirectory(Common.SharedDataFolderForProductVersion)
        Return New ComServiceSet(Common, New MELRADEXComConfig(Common, Common.SharedDataFolderForProductVersion & "MELRADEXComConfig.xml"))
    End Function
End Module
