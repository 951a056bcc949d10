' Bundles a list of MFTDBUpdate changes into one request as a data contract, together with the
' request ID, the program type and details about the requestor. ToString writes the request header
' across two lines, then adds the ToString text of each contained update, each on a new line.
Imports System.Runtime.Serialization
Imports System.Text
Imports DorleTra.MELRADEXCommon

<DataContract()>
Public Class MFTDBUpdates
    <DataMember(Order:=1)>
    Public Property RequestId As Guid
    <DataMember(Order:=2)>
    Public Property Flags As MFTDBUpdates_Flags
    <DataMember(Order:=3)>
    Public Property DBUpdates As List(Of MFTDBUpdate)
    <DataMember(Order:=4)>
    Public Property ProgramType As MELRADEXProgramIds
    <DataMember(Order:=5)>
    Public Property RequestorUserId As String
    <DataMember(Order:=6)>
    Public Property RequestorMachine As String
    <DataMember(Order:=7)>
    Public Property RequestorGroups As String
    <DataMember(Order:=8)>
    Public Property ComServiceId As Guid

    <Flags()>
    Public Enum MFTDBUpdates_Flags
        None = 0
    End Enum

    ''' <summary>
    ''' DBUpdates is left as Nothing here, so callers must assign a list before adding updates.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        sb.Append("MFTDBUpdates ")
        sb.AppendFormat("RequestId={0}", RequestId)
        sb.AppendFormat(", Flags={0}", Flags)
        sb.AppendFormat(", ProgramType={0}", ProgramType)
        sb.AppendFormat(", ComServiceId={0}", ComServiceId)
        sb.Append(vbCrLf)
        sb.AppendFormat("RequestorUserId={0}", RequestorUserId)
        sb.AppendFormat(", RequestorMachine={0}", RequestorMachine)
        sb.AppendFormat(", RequestorGroups={0}", RequestorGroups)

        ' With no list assigned, only the header lines are written. With an empty list, the output
        ' is the same.
        If Not DBUpdates Is Nothing Then
            For Each msg As MFTDBUpdate In DBUpdates
                sb.Append(vbCrLf)
                sb.Append(msg.ToString)
            Next
        End If

        Return sb.ToString
    End Function

End Class
