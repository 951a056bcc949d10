' Holds the description of one backup file for exchange in a data contract: where the file is,
' which server and database it came from, its type code, file items, LSN values, media count and
' restore details. The DataMember orders fix member order when serialized, and
' BackupTypeDescription and ToString derive readable text from the stored values.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://BravaDor.com/FileIOService")> _
Public Class MELRADEXSqlBackupFile

    <DataMember(Order:=1)> Public Property BkupFileName As String
    <DataMember(Order:=2)> Public Property StagingPath As String
    <DataMember(Order:=3)> Public Property ServerName As String
    <DataMember(Order:=4)> Public Property DataBaseName As String
    <DataMember(Order:=5)> Public Property BackupDate As DateTime
    <DataMember(Order:=6)> Public Property BackupType As Integer ' 1=Full, 5=Differential, 2=Log
    <DataMember(Order:=7)> Public Property FileItems As SqlFileItem()

    <DataMember(Order:=8)> Public Property FirstLSN As Decimal
    <DataMember(Order:=9)> Public Property LastLSN As Decimal

    <DataMember(Order:=10)> Public Property DatabaseBackupLSN As Decimal
    <DataMember(Order:=11)> Public Property MediaCount As Integer

    <DataMember(Order:=12)> Public Property RestoredDate As DateTime
    <DataMember(Order:=13)> Public Property RestoreType As String
    <DataMember(Order:=14)> Public Property FromSQLServer As Boolean

    ''' <summary>
    ''' Not a data member, so it is never serialized and is recomputed from BackupType on each read;
    ''' for example 5 gives "Differential" and 3 falls to "Unknown".
    ''' </summary>
    Public ReadOnly Property BackupTypeDescription As String
        Get
            Dim strDesc As String
            Select Case BackupType
                Case 1 : strDesc = "Full"
                Case 5 : strDesc = "Differential"
                Case 2 : strDesc = "Log"
                Case Else : strDesc = "Unknown"
            End Select
            Return strDesc
        End Get
    End Property

    ''' <summary>
    ''' Builds one line of Name=value pairs separated by commas; FileItems is left out, and dates
    ''' and numbers use the current culture's formatting.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(512)
        sb.AppendFormat("BkupFileName={0}", BkupFileName)
        sb.AppendFormat(", StagingPath={0}", StagingPath)
        sb.AppendFormat(", ServerName={0}", ServerName)
        sb.AppendFormat(", DataBaseName={0}", DataBaseName)
        sb.AppendFormat(", BackupDate={0}", BackupDate)
        sb.AppendFormat(", BackupType={0}", BackupType)
        sb.AppendFormat(", FirstLSN={0}", FirstLSN)
        sb.AppendFormat(", LastLSN={0}", LastLSN)
        sb.AppendFormat(", DatabaseBackupLSN={0}", DatabaseBackupLSN)
        sb.AppendFormat(", MediaCount={0}", MediaCount)
        sb.AppendFormat(", RestoredDate={0}", RestoredDate)
        sb.AppendFormat(", RestoreType={0}", RestoreType)
        sb.AppendFormat(", FromSQLServer={0}", FromSQLServer)
        Return sb.ToString
    End Function
End Class
