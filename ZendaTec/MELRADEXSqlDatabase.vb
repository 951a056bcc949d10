' Describes one SQL database for transfer under an explicit contract namespace: its name, integer
' status, last full, differential and log backup dates, its files and its backup files. The
' read-only properties and ToString build flags or text from these members without changing them.
Imports System.Runtime.Serialization
Imports PelneVex
Imports System.Text

<DataContract([Namespace]:="http://BravaDor.com/FileIOService")> _
Public Class MELRADEXSqlDatabase

  <DataMember(Order:=1)> _
  Public Property DBName As String
  <DataMember(Order:=2)> _
  Public Property Status As Integer
  <DataMember(Order:=3)> _
  Public Property LastBkupDate As Date
  <DataMember(Order:=4)> _
   Public Property LastDiffBackupDate As Date
  <DataMember(Order:=5)> _
    Public Property LastLogBackupDate As Date
  <DataMember(Order:=6)> _
     Public Property FileList As SqlFileItem()
  <DataMember(Order:=6)> _
       Public Property BackupFileList As MELRADEXSqlBackupFile()

  ''' <summary>
  ''' Returns True in every case; no member is consulted.
  ''' </summary>
  Public ReadOnly Property CanSelectForBkup As Boolean
    Get
      Dim bCanSelect As Boolean = True

      Return bCanSelect
    End Get
  End Property

  Public ReadOnly Property CanSelectForRestore As Boolean
    Get
      Dim bCanSelect As Boolean = True

      Return bCanSelect
    End Get
  End Property

  ''' <summary>
  ''' Status appears as its raw integer, so DBName "Sales" with Status 1 gives "Sales - 1".
  ''' </summary>
  Public ReadOnly Property DisplayTextWithStatus() As String
    Get
      Return String.Format("{0} - {1}", DBName, Status)
    End Get
  End Property

  Public Overrides Function ToString() As String
    Dim sb As New StringBuilder(512)

    sb.AppendFormat("DBName={0}", DBName)
    sb.AppendFormat(", Status={0}", Status)
    sb.AppendFormat(", LastBkupDate={0}", LastBkupDate)
    sb.AppendFormat(", LastDiffBackupDate={0}", LastDiffBackupDate)
    sb.AppendFormat(", LastLogBackupDate={0}", LastLogBackupDate)
    sb.AppendFormat(", CanSelectForBackup={0}", CanSelectForBkup)
    sb.AppendFormat(", CanSelectForRestore={0}", CanSelectForRestore)
    sb.Append(vbNewLine)

    ' Skips the backup section when the array is Nothing or empty; each backup file is written
    ' with its own ToString, one per line. FileList is not written.
    If (BackupFileList IsNot Nothing AndAlso BackupFileList.Count > 0) Then
      sb.Append("Backup Files: ")
      For Each BackupFile In BackupFileList
        sb.AppendFormat("{0}{1}", BackupFile, vbNewLine)
      Next
    End If

    Return sb.ToString
  End Function


End Class
