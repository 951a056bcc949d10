Imports System.Runtime.Serialization
Imports PelneVex
''' <summary>Credentials available to the remote system, default implementation case</summary>
<DataContract()> Public Class MELRADEXCredentials
    ''' <summary>Primary key to the system, unique per Credentials</summary>
    <DataMember(Order:=1)> Public Property JobId() As Guid
    ''' <summary>NOT Primary key to the system</summary>
    <DataMember(Order:=2)> Public Property JobDisplayId() As String
    ''' <summary>Define the type of the credentials being used, Private Key Value</summary>
    <DataMember(Order:=3)> Public Property Flags() As CredentialsFlags
    ''' <summary>REQUIRED parameter, the uppercase name of the computer, supposed to be unique, Private Key Value</summary>
    <DataMember(Order:=4)> Public Property ClientMachine() As String

    ' credentials for the machine, pc or cluster ------------------------------------------
    ''' <summary>Credentials stored/computed for this machine in the SQLHost database</summary>
    <DataMember(Order:=5)> Public Property Credentials() As List(Of MELRADEXCredential)
    ''' <summary>Database Connection information for this ClientMachine, stored for use in lazy access to the database</summary>
    <DataMember(Order:=6)> Public Property ConnectionDB() As String
    ''' <summary>Credentials retrieval latency in milliseconds</summary>
    <DataMember(Order:=7)> Public Property Latency() As Double

    ''' <summary>
    ''' This is not marked Flags, so a combined value prints as a number, while 0 prints "None".
    ''' </summary>
    Public Enum CredentialsFlags As Integer
        None = 0
        UseWindowsCredential = &H1 ' back when the stored passwords were encrypted, it only worked when using Windows Authentication. So legacy
    End Enum

    ''' <summary>
    ''' Each credential is preceded by a blank line, and the ConnectionDB line always comes last.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(4096)
        sb.AppendFormat("MELRADEXCredentials ClientMachine={0}", ClientMachine)
        sb.AppendFormat(", JobDisplayId={0}", JobDisplayId)
        sb.AppendFormat(", JobId={0}", JobId)
        ' n0 rounds to whole milliseconds with current-culture grouping, for example 1234.6 prints
        ' "1,235" on an en-US thread.
        sb.AppendFormat(", Latency={0:n0}", Latency)
        sb.AppendFormat(", Flags={0}", Flags.ToString)
        ' A Nothing list adds no credential lines, but the newline before ConnectionDB is still
        ' written.
        If Credentials IsNot Nothing Then
            For Each cred As MELRADEXCredential In Credentials
                sb.Append(vbCrLf)
                sb.Append(vbCrLf) 'space for the next credential
                sb.Append(cred.ToString)
            Next
            sb.Append(vbCrLf)
        End If
        sb.Append(vbCrLf)
        ' Len returns 0 for Nothing, so both Nothing and an empty string print
        ' "ConnectionDB=Nothing".
        If Len(ConnectionDB) > 0 Then
            sb.Append("ConnectionDB=")
            sb.Append(ConnectionDB)
        Else
            sb.Append("ConnectionDB=Nothing")
        End If
        Return sb.ToString
    End Function
End Class
