Imports System.Runtime.Serialization
Imports PelneVex
''' <summary>Credentials available to the remote system, default implementation case</summary>
<DataContract()> Public Class MELRADEXCredential
    ''' <summary>Primary key to the system, unique per Credentials, default machine name for the credentials, used to name other variable names and Flags API metods</summary>
    <DataMember(Order:=1)> Public Property MachineNameUpper() As String
    ''' <summary>Required prvileges to perform the move, copy, read and possibly other tasks</summary>
    <DataMember(Order:=2)> Public Property RequiredPrivileges() As MELRADEXEnums.TokenPrivileges
    ''' <summary>The credential flags describes the type of credentials</summary>
    <DataMember(Order:=3)> Public Property Flags() As CredentialFlags

    ' credentials private and retrieved from the db, passed out encrypted, same as seen in the config file
    ''' <summary>Agent Info, Encrypted, in base.Reg1</summary>
    <DataMember(Order:=4)> Public Property AgentReg1() As String
    ''' <summary>Agent Password, Encrypted, in base.UserParameter</summary>
    <DataMember(Order:=5)> Public Property AgentReg2() As String

    ' credentials for each of the Paths ------------------------------------------
    ''' <summary>Credentials down to the Path level, valid at a domain server (AD/DB for deleteing and updating), deprecated in clusters(ISILON/LINUX) and single machines(in memory db)</summary>
    <DataMember(Order:=6)> Public Property PathCredentials() As List(Of PathCredential)

    ''' <summary>
    ''' Only None is defined, so ToString prints "None" for 0 and a bare number for any other value.
    ''' </summary>
    Public Enum CredentialFlags As Integer
        None = 0
    End Enum

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(2048)
        sb.AppendFormat("MELRADEXCredential MachineNameUpper={0}", MachineNameUpper)
        sb.Append(", AgentReg1=")
        ' The encrypted value is never written, only a marker. Len of Nothing is 0, so values of
        ' two characters or fewer leave the label blank. For example, "abc" prints "(present)" and
        ' "" prints nothing.
        If Len(AgentReg1) > 2 Then
            sb.Append("(present)")
        End If
        ' AgentReg2 appears in the output under the label PathP, with the same length rule.
        sb.Append(", PathP=")
        If Len(AgentReg2) > 2 Then
            sb.Append("(present)")
        End If
        sb.AppendFormat(", Flags={0}", Flags.ToString)
        sb.AppendFormat(", RequiredPrivileges={0}", RequiredPrivileges.ToString)
        ' Each PathCredential goes on its own line with no blank line between them, and a Nothing
        ' list adds nothing.
        If PathCredentials IsNot Nothing Then
            For Each cred As PathCredential In PathCredentials
                sb.Append(vbCrLf)
                sb.Append(cred.ToString)
            Next
        End If
        Return sb.ToString
    End Function
End Class
