Imports System.IO

''' <summary>
''' Writes the lines of one trace log file. The file is created new, may be read by others
''' while it is open, and each line reaches the file as soon as it is written.
''' </summary>
Friend Class LogWriter
  Inherits StreamWriter

  Public Sub New(ByVal Path As String)
    MyBase.New(New FileStream(Path, FileMode.CreateNew, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete))
    AutoFlush = True
  End Sub
End Class
