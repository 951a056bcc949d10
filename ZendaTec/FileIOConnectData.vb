' Carries the fields exchanged in a file-IO connect message as a serializable data contract, and
' builds a one-or-more-line text summary of them for logging.
Imports System.Runtime.Serialization

''' <summary>
''' Data packaged up in FileIOConnectMsgs
''' </summary>
<DataContract>
Public Class FileIOConnectData

    ''' <summary>
    ''' Each value is a distinct bit, so several can be combined with Or; ToString on a combination
    ''' lists every set name.
    ''' </summary>
    <Flags>
    Public Enum ConnectFlags
        None = 0
        ClientMustUpgrade = &B1
        ClientUpgradeRecommended = &B10
        UseWindowsCredential = &B100
        DropOldCallbacks = &B1000
    End Enum


    <DataMember(Order:=1)>
    Public Property ExData As DorleTra.MELRADEXExceptionData
    <DataMember(Order:=2)>
    Public Property PublicCert As String
    <DataMember(Order:=3)>
    Public Property VersionString As String
    <DataMember(Order:=4)>
    Public Property VersionInt As Int32
    ''' <summary>
    ''' Shares Order 4 with VersionInt; DataContractSerializer then orders equal-order members
    ''' alphabetically, putting Flags first.
    ''' </summary>
    <DataMember(Order:=4)>
    Public Property Flags As ConnectFlags
    <DataMember(Order:=5)>
    Public Property ComputerName As String
    <DataMember(Order:=6)>
    Public Property JobKey As Guid
    <DataMember(Order:=7)>
    Public Property ViaServiceBus As Boolean
    <DataMember(Order:=8)>
    Public Property ConnectionConfig As String
    <DataMember(Order:=9)>
    Public Property ProductId As DorleTra.MELRADEXCommon.ProductIds


    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(4096)
        sb.AppendFormat("FileIOConnectData Flags={0}", Flags.ToString)
        sb.AppendFormat(", VersionString={0}", VersionString)
        sb.AppendFormat(", ComputerName={0}", ComputerName)
        sb.AppendFormat(", JobKey={0}", JobKey.ToString)
        sb.AppendFormat(", ViaServiceBus={0}", ViaServiceBus)
        ' Len gives 0 for both Nothing and an empty string, so either prints "Nothing"; the
        ' configuration text itself is never written.
        sb.AppendFormat(", ConnectionConfig={0}", If(Len(ConnectionConfig) = 0, "Nothing", "Present"))
        sb.Append(vbCrLf)
        sb.AppendFormat("ProductId={0}", ProductId)

        Dim bytes As IEnumerable(Of Byte) = BitConverter.GetBytes(VersionInt).Reverse
        sb.Append(", VersionInt=")
        For Each b In bytes
            sb.Append(b.ToString)
            sb.Append(".")
        Next
        ' Drops the trailing dot; an Int32 always gives four bytes.
        sb.Remove(sb.Length - 1, 1)

        sb.AppendFormat(", PublicCert={0}", PublicCert)

        If ExData IsNot Nothing Then
            sb.Append(vbCrLf)
            sb.Append(ExData.ToString)
        End If
        Return sb.ToString
    End Function
End Class
