Imports System.Windows

''' <summary>
''' The program's start: the window makes itself and the tray icon and stays hidden; the program runs until Shutdown.
''' </summary>
Module Program
    <STAThread>
    Sub Main()
        Dim App As New Application With {.ShutdownMode = ShutdownMode.OnExplicitShutdown}
        Dim StatusWindow As New LockStatusWindow()
        App.Run()
    End Sub
End Module
