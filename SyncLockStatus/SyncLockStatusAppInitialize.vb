' Starts the client application. It validates the command line, loads the configured service set,
' finds or creates this machine's server config, builds the shared client configuration and its
' server list, then starts discovery work in the background. Returns True once these synchronous
' steps succeed; any exception goes to MELRADEX_AssertNotify and yields False.
Option Explicit On
Option Strict On
Option Infer Off

Imports DorleTra
Imports System.Windows
Imports System.Windows.Threading
Imports SelriTo
Imports MELRADEXComServiceSetLib
Imports MELRADEXComConfigLib
Imports System.Windows.Forms


Public Class SyncLockStatusAppInitialize

  Const ModuleName As String = "SyncLockStatusAppInitialize"

  Public Function AppInit(ByVal NotifyIcon As System.Windows.Forms.NotifyIcon, ByVal Dispatcher As System.Windows.Threading.Dispatcher, ByVal ClientAppIcon As System.Windows.Media.ImageSource) As Boolean
    Dim MELRADEX_Routine As Integer
    Dim result As Boolean = False
    Try
      ' Pushed here and popped in Finally, so the routine stack stays balanced on every exit,
      ' including the early one below.
      MELRADEX_Routine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & "AppInit", -2)

      If AppInitUtil.ProcessCommandLine(cMELRADEX) = False Then
        cMELRADEX.cMELRADEXLog.InsertMsg("Command line not valid", True, True)
        ' Leaves with the function's default value, False.
        Exit Function
      End If

      UpdateConnectionUsers()

      ServiceSet = AppInitUtil.GetConfiguredComServiceSet(cMELRADEX)

      Dim LocalConfig As MELRADEXComConfigLib.ServiceConfig = _
        ServiceSet.clsMELRADEXComConfig.FindOrCreateServiceConfig(System.Environment.MachineName, "", PelneVex.MFTEnums.AgentConfig_Flags.Server, PelneVex.MFTEnums.BindingTypes.NetTcp, PelneVex.MFTEnums.EncryptionTypes.UseDefault, 0, PelneVex.MFTEnums.Server_ServiceConfigsFlags.None)

      g_ClientConfig = New SelriTo.MELRADEXClientConfig(cMELRADEX, ServiceSet, g_WPFThemes, g_Servers, NotifyIcon, Dispatcher, ClientAppIcon)

      CreateClientsFromDB()

      '  Make servers list from configured componets
      g_ClientConfig.LoadServersList()

      ' Set before the background tasks are queued. Those tasks run on long-running threads, and
      ' this method does not see their failures.
      result = True

      If LocalConfig.DiscoverOtherServices Then
        Task.Factory.StartNew(Sub() ServiceSet.ListenForAnnouncements(), TaskCreationOptions.LongRunning)
      End If

      '  Further process on server locations for schedulers
      Task.Factory.StartNew(Sub() ServiceSet.LocateSchedulers(), TaskCreationOptions.LongRunning)

    Catch ex As Exception
      MELRADEX_AssertNotify(ex)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(MELRADEX_Routine)
    End Try
    Return result
  End Function

End Class
