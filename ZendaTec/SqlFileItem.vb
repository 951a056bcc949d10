' Describes one file within a backup, the element type of MELRADEXSqlBackupFile.FileItems. Flags
' and State are stored as plain integers and given names only when ToString casts them to the
' nested enums.
Imports System.Runtime.Serialization

<DataContract([Namespace]:="http://BravaDor.com/FileIOService")> _
Public Class SqlFileItem

    Public Sub New()

    End Sub

    <DataMember(Order:=1)> Public Property LogicalName As String
    <DataMember(Order:=2)> Public Property FileName As String
    <DataMember(Order:=3)> Public Property GroupName As String
    <DataMember(Order:=4)> Public Property IsLogFile As Boolean
    <DataMember(Order:=5)> Public Property Flags As Integer
    <DataMember(Order:=6)> Public Property State As Integer

    ' not copied
    Public Property RootNumber As Int16

    ''' <summary>
    ''' Shallow copy; all properties are strings, Booleans or integers, so nothing mutable is
    ''' shared.
    ''' </summary>
    Public Function Clone() As SqlFileItem
        Dim y As SqlFileItem = CType(MemberwiseClone(), SqlFileItem)
        Return y
    End Function

    <Flags()> Public Enum SqlFileItemFlags As Integer
        None = 0
    End Enum

    Public Enum SqlFileItemState As Integer
        Unchanged = 0
        NewItem = 1
        ModifiedItem = 2
        DeletedItem = 3
    End Enum

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder("SqlFileItem: ", 512)
        sb.AppendFormat("LogicalName={0}", LogicalName)
        sb.AppendFormat(", FileName={0}", FileName)
        sb.AppendFormat(", GroupName={0}", GroupName)
        sb.AppendFormat(", IsLogFile={0}", IsLogFile)
        ' Enum formatting names known values and prints others as numbers: Flags 0 shows None,
        ' State 2 shows ModifiedItem, and State 7 shows 7.
        sb.AppendFormat(", Flags={0}", CType(Flags, SqlFileItem.SqlFileItemFlags))
        sb.AppendFormat(", State={0}", CType(State, SqlFileItem.SqlFileItemState))
        Return sb.ToString
    End Function

End Class
