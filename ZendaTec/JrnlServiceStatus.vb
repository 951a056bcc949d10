' Carries a snapshot of the journal service's state across a data contract: version numbers, clock
' and start times, per-job and per-volume statistics, a message and flag bits. ToString turns the
' snapshot into a multi-line text report and adds the job, volume and message sections only when
' they are present.
Imports System.Runtime.Serialization

<DataContract()> Public Class JrnlServiceStatus

    <DataMember(Order:=1)> Public Property ServiceVersionString As String
    <DataMember(Order:=2)> Public Property ServiceVersion As Integer
    <DataMember(Order:=3)> Public Property ServiceRelease As Integer
    ''' <summary>
    ''' Date members start at 1 January 1900, so an unset time shows as that fixed date rather than
    ''' the Date default.
    ''' </summary>
    <DataMember(Order:=4)> Public Property CurrentUTCTime As Date = New Date(1900, 1, 1)
    <DataMember(Order:=5)> Public Property DBDateZero As Date = New Date(1900, 1, 1)
    <DataMember(Order:=6)> Public Property TimeZoneUtcOffset As Integer
    <DataMember(Order:=7)> Public Property ServiceStartTime As Date = New Date(1900, 1, 1)
    <DataMember(Order:=8)> Public Property Jobs As List(Of JrnlJobStatistics)
    <DataMember(Order:=9)> Public Property Volumes As List(Of JrnlVolumeStatistics)
    <DataMember(Order:=10)> Public Property StatusMessage As String
    <DataMember(Order:=11)> Public Property Flags As JrnlStatus_Flags

    Public Overrides Function ToString() As String
        Const CL = vbCrLf
        Dim sb As New System.Text.StringBuilder(1024)
        sb.Append(String.Format("JrnlServiceStatus ServiceVersionString={0}, ServiceVersion={1}, ServiceRelease={2}, ServiceStartTime.ToLocalTime={3}",
                                ServiceVersionString, ServiceVersion, ServiceRelease, ServiceStartTime.ToLocalTime))
        sb.Append(CL)
        sb.AppendFormat("CurrentUTCTime={0}, .ToLocalTime={1}, DBDateZero={2}, TimeZoneUtcOffset={3}, Flags={4}",
                        CurrentUTCTime, CurrentUTCTime.ToLocalTime, DBDateZero, TimeZoneUtcOffset, Flags.ToString)

        ' A null list is skipped. Otherwise a blank line opens the section, and each item's own
        ' ToString goes on its own line.
        If Jobs IsNot Nothing Then
            sb.Append(CL)
            For Each JobItem In Jobs
                sb.Append(CL)
                sb.Append(JobItem.ToString)
            Next
        End If

        If Volumes IsNot Nothing Then
            sb.Append(CL)
            For Each VolumeItem In Volumes
                sb.Append(CL)
                sb.Append(VolumeItem.ToString)
            Next
        End If

        ' Len returns 0 for Nothing, so a null message and an empty message are both left out.
        If Len(StatusMessage) > 0 Then
            sb.Append(CL)
            sb.Append("StatusMessage=")
            sb.Append(StatusMessage)
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The values are powers of two, so they can be combined, and ToString then names every set
    ''' flag; for example, 5 shows as ClientMustUpgrade, FullStatus.
    ''' </summary>
    <Flags()> Public Enum JrnlStatus_Flags
        None = 0
        ClientMustUpgrade = 1
        ClientUpgradeRecommended = 2
        FullStatus = 4

    End Enum
End Class
