' Holds serializable journal statistics for one job: its id, display id, records returned, start
' time and lock-driver counters. JobStart stores values with Kind Unspecified, and the constructor
' sets it to 1/1/1900. ToString builds a two-line report.
Imports System.Runtime.Serialization

<DataContract()> Public Class JrnlJobStatistics

    Private _JobStart As Date

    <DataMember(Order:=1)> Public Property JobId As Guid
    <DataMember(Order:=2)> Public Property JobDisplayId As String
    <DataMember(Order:=3)> Public Property NumRecsReturned As Integer

    <DataMember(Order:=4)> Public Property JobStart As Date
        Get
            Return _JobStart
        End Get
        Set(value As Date)
            _JobStart = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=5)> Public Property LockDriverVersion As String
    <DataMember(Order:=6)> Public Property LockRecordsProcessed As Long
    <DataMember(Order:=7)> Public Property LocksCreated As Long
    <DataMember(Order:=8)> Public Property LockBlockedOpens As Long

    Public Overrides Function ToString() As String
        ' ToLocalTime treats an Unspecified value as UTC, so the printed start is the stored time
        ' shifted by the local offset and differs from the value held.
        Return String.Format("JrnlJobStatistics JobId={0}, JobDisplayId={1}, NumRecsReturned={2:n0}, JobStart.ToLocalTime={3}" & vbCrLf &
                             "LockDriverVersion={4}, LockRecordsProcessed={5:n0}, LocksCreated={6:n0}, LockBlockedOpens={7:n0}",
                             JobId.ToString, JobDisplayId, NumRecsReturned, JobStart.ToLocalTime,
                             LockDriverVersion, LockRecordsProcessed, LocksCreated, LockBlockedOpens)
    End Function

    Public Sub New()
        JobStart = #1/1/1900#
    End Sub
End Class
