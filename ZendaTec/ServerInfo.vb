Imports System.Runtime.Serialization
Imports PelneVex.WinAPIs
''' <summary>Server Information request and response</summary>
<DataContract()> Public Class ServerInfo
    ' copy from the Windows structure
    ''' <summary>error for this server name, if any</summary>
    <DataMember(Order:=1)> Public Property ErrorCode() As Integer
    ''' <summary>primary key to the request, the server name to be queried</summary>
    <DataMember(Order:=2)> Public Property ServerName() As String
    ''' <summary>Platform ID of this server</summary>
    <DataMember(Order:=3)> Public Property PlatformID() As Integer
    ''' <summary>Major version of the server</summary>
    <DataMember(Order:=4)> Public Property VersionMajor() As Integer
    ''' <summary>Minor version of the server </summary>
    <DataMember(Order:=5)> Public Property VersionMinor() As Integer
    ''' <summary>Type of this server </summary>
    <DataMember(Order:=6)> Public Property SV_Type() As SV_101_TYPES
    ''' <summary>Comment of this server </summary>
    <DataMember(Order:=7)> Public Property Comment() As String

    ''' <summary>Computed fields filled by procesing </summary>
    <DataMember(Order:=8)> Public Property SID() As String
    ''' <summary>Computed fields filled by procesing </summary>
    <DataMember(Order:=9)> Public Property DomainName() As String
    ''' <summary>Computed fields filled by procesing </summary>
    <DataMember(Order:=10)> Public Property Provider() As String
    ''' <summary>Computed fields filled by procesing </summary>
    <DataMember(Order:=11)> Public Property NetType() As Integer
    ''' <summary>Computed fields filled by procesing </summary>
    <DataMember(Order:=12)> Public Property ProviderVersion() As Integer
    ''' <summary>Computed fields filled by procesing </summary>
    <DataMember(Order:=13)> Public Property SIDNameUse() As SID_NAME_USE

    ''' <summary>Server///Computer flags </summary>
    <DataMember(Order:=14)> Public Property Flags() As MELRADEXServerInfoFlags

    ''' <summary>Required privileges for this server </summary>
    <DataMember(Order:=15)> Public Property RequiredPrivileges() As PelneVex.MELRADEXEnums.TokenPrivileges

    ''' <summary>
    ''' MemberwiseClone copies fields shallowly. Every field here is a String, Integer or enum, so
    ''' the copy shares no mutable state with the original.
    ''' </summary>
    Public Function Clone() As ServerInfo
        Dim SI As ServerInfo = CType(MyBase.MemberwiseClone, ServerInfo)
        Return SI
    End Function

    'flag enumeration
    Public Enum MELRADEXServerInfoFlags As Integer
        ''' <summary>
        ''' This is not marked Flags: 0 and 1 print by name, and any other value prints as a number.
        ''' </summary>
        MELRADEX_Server_Info_Flag_None = 0
        MELRADEX_Server_Info_Flag_IsServer = 1
    End Enum

    'single field display
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder
        ' The trailing comma is part of the first line. Nothing strings print as empty text.
        sb.AppendFormat("ServerInfo: ErrorCode={0}, ServerName={1}, DomainName={2}, Comment={3}, Flags={4}, RequiredPrivilieges={5},", ErrorCode, ServerName, DomainName, Comment, Flags.ToString, RequiredPrivileges.ToString)
        sb.Append(vbCrLf)
        ' The version is joined as Major.Minor, for example 6 and 1 print "6.1". NetType prints as
        ' a plain integer.
        sb.AppendFormat("SV_Type={0}, Version={1}.{2}, NetType={3}", SV_Type.ToString, VersionMajor, VersionMinor, NetType.ToString)
        sb.Append(vbCrLf)
        ' SID, Provider and ProviderVersion are computed fields, so they print empty or zero until
        ' processing fills them.
        sb.AppendFormat("SID={0}, PlatformID={1}, Provider={2}, ProviderVersion={3}", SID, PlatformID, Provider, ProviderVersion)
        Return sb.ToString
    End Function
End Class
