' Holds a serializable snapshot of one job run: identifiers, step progress, name and type, four
' timestamps, relation, server and status. Each Date property stores its value through a setter
' that relabels the DateTimeKind as Unspecified, and the constructor uses those setters to start
' all four dates at 1/1/1900. Clone gives a shallow copy, and ToString builds a three-line report.
' ClassSize estimates memory use as fixed constants plus two bytes per character, plus one
' terminator, for each string.
Imports System.Runtime.Serialization
Imports PelneVex.MELRADEXEnums
Imports DorleTra

<DataContract()>
Public Class JobStatus

    ''' <summary>
    ''' These backing fields exist so the four Date setters can normalize Kind before storing, and
    ''' the DataMembers at Orders 10, 11, 12 and 15 serialize through them.
    ''' </summary>
    Private _JobStartTime As Date
    Private _JobCompletedTime As Date
    Private _NextExecution As Date
    Private _RelationStartTime As Date

    <DataMember(Order:=1)> Public Property DBGuid As Guid
    <DataMember(Order:=2)> Public Property FolderId As Integer
    <DataMember(Order:=3)> Public Property ScheduleId As Integer
    <DataMember(Order:=4)> Public Property ExecId As Integer
    <DataMember(Order:=5)> Public Property JobDisplayId As String
    <DataMember(Order:=6)> Public Property NumSteps As Integer
    <DataMember(Order:=7)> Public Property CurStep As Integer
    <DataMember(Order:=8)> Public Property JobName As String
    <DataMember(Order:=9)> Public Property JobType As SyncObjectTypes

    <DataMember(Order:=10)> Public Property JobStartTime As Date
        Get
            Return _JobStartTime
        End Get
        Set(value As Date)
            ' SpecifyKind keeps the ticks and only changes the Kind label, so a Utc value of 10:00
            ' is stored as an Unspecified 10:00 with no time zone conversion.
            _JobStartTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=11)> Public Property JobCompletedTime As Date
        Get
            Return _JobCompletedTime
        End Get
        Set(value As Date)
            _JobCompletedTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=12)> Public Property NextExecution As Date
        Get
            Return _NextExecution
        End Get
        Set(value As Date)
            _NextExecution = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=13)> Public Property RelationId As Integer
    <DataMember(Order:=14)> Public Property RelationName As String

    <DataMember(Order:=15)> Public Property RelationStartTime As Date
        Get
            Return _RelationStartTime
        End Get
        Set(value As Date)
            _RelationStartTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=16)> Public Property ServerName As String
    <DataMember(Order:=17)> Public Property JobStatus As JobObjectStatus

    Public Function Clone() As JobStatus
        Dim S As JobStatus

        ' The copy shares the same string instances, which can't be changed in place, and the
        ' Guid, Date and Integer fields are copied by value.
        S = CType(MemberwiseClone(), JobStatus)
        Return S
    End Function

    Public Overrides Function ToString() As String
        Dim MySB As Text.StringBuilder

        MySB = New Text.StringBuilder(1024)

        With MySB
            .Append("JobStatus ")
            ' FolderId is not part of the report, and the Guid prints in its default hyphenated
            ' form.
            .AppendFormat("DBGuid={0}, ScheduleId={1}, ExecId={2}, JobDisplayId={3}, NumSteps={4}, CurStep={5}", DBGuid.ToString, ScheduleId, ExecId, JobDisplayId, NumSteps, CurStep)
            .Append(vbCrLf)

            ' The dates use the current culture's default date and time format.
            .AppendFormat("JobName={0}, JobType={1}, JobStartTime={2}, JobCompletedTime={3}, NextExecution={4}", JobName, JobType.ToString, JobStartTime, JobCompletedTime, NextExecution)
            .Append(vbCrLf)

            .AppendFormat("RelationId={0}, RelationName={1}, RelationStartTime={2}, ServerName={3}, JobStatus={4}", RelationId, RelationName, RelationStartTime, ServerName, JobStatus.ToString)
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
        End With

        Return MySB.ToString
    End Function

    Public ReadOnly Property ClassSize As Integer
        Get
            Const kOverhead As Integer = 32
            Const kDates As Integer = 32
            Const kLongs As Integer = 32
            Const kIntegers As Integer = 16
            Const kDoubles As Integer = 0

            With Me
                ' The fixed part is 32 + 32 + 32 + 16 = 112.
                Dim MySize As Integer = kOverhead + kDates + kLongs + kIntegers + kDoubles
                ' Len returns 0 for Nothing, so a missing string still adds 2, and JobName
                ' "Nightly" (7 chars) would add (7 + 1) << 1 = 16.
                MySize += (Len(.JobDisplayId) + 1) << 1
                MySize += (Len(.JobName) + 1) << 1
                MySize += (Len(.RelationName) + 1) << 1
                MySize += (Len(.ServerName) + 1) << 1

                Return MySize
            End With
        End Get
    End Property

    Public Sub New()
        ' These go through the property setters, so the starting dates already have Kind
        ' Unspecified, and the VB literal reads month/day/year.
        JobStartTime = #1/1/1900#
        JobCompletedTime = #1/1/1900#
        NextExecution = #1/1/1900#
        RelationStartTime = #1/1/1900#
    End Sub
End Class
