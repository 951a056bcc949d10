Imports System.Runtime.Serialization
''' <summary>Credentials available to each paths in the machine, default implementation case</summary>
<DataContract()> Public Class PathCredential
    ''' <summary>Path, unique, independent variable from the PathsIncluded lsit below. Private Key</summary>
    <DataMember(Order:=1)> Public Property RootPath() As String
    ''' <summary>The path flags describes the type of credentials used at this path level, deprecated in clusters(ISILON/LINUX) and single machines(in-memory database)</summary>
    <DataMember(Order:=2)> Public Property Flags() As PathFlags
    ''' <summary>Account used at this Path entry target, in database there is a default </summary>
    <DataMember(Order:=3)> Public Property PathUserId() As String
    ''' <summary>Path Password, encrypted</summary>
    <DataMember(Order:=4)> Public Property PathPassword() As String

    Public Enum PathFlags As Integer
        None = 0
    End Enum

    ''' <summary>
    ''' RootPath is printed in full, but the account and password are only marked present.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(1024)
        sb.AppendFormat("PathCredential RootPath={0}", RootPath)
        sb.Append(", PathUserId=")
        ' The user id is hidden as well: more than two characters prints "(present)", otherwise
        ' the label stays blank, including for Nothing.
        If Len(PathUserId) > 2 Then
            sb.Append("(present)")
        End If
        sb.Append(", PathP=")
        ' Same rule as PathUserId, so the password text never reaches the output.
        If Len(PathPassword) > 2 Then
            sb.Append("(present)")
        End If
        sb.AppendFormat(", Flags={0}", Flags.ToString)
        Return sb.ToString
    End Function
End Class
