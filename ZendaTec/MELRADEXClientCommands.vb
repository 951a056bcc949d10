Imports System.Runtime.Serialization
Imports System.Text
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MFTEnums

''' <summary>
''' A Status Alert to be issued to the subscribers
''' </summary>
<DataContract>
Public Class StatusAlert

    Public Sub New
    End Sub

#Region "DataMembers"

    'For Comparisons, Make Sure BaseID is in the same order
    'All Comparisons are done in AlertSubscription.IsEqual()
    <DataMember(Order:=1)> Public Property AlertId As Int32
    <DataMember(Order:=2)> Public Property ScheduleId As Int32
    <DataMember(Order:=3)> Public Property RelationId As Int32
    <DataMember(Order:=4)> Public Property DestRootId As Int32
    <DataMember(Order:=5)> Public Property DestNodeId As Int32
    <DataMember(Order:=6)> Public Property DisplayPath As String                    '  2 x Len() + Overhead
    <DataMember(Order:=7)> Public Property FileName As String                       '  2 x Len() + Overhead
    <DataMember(Order:=8)> Public Property Flags As Alert_Flags
    <DataMember(Order:=9)> Public Property IsResolved As Boolean
    <DataMember(Order:=10)> Public Property EventTime As Date
    <DataMember(Order:=11)> Public Property ResolvedByUser As String                'Limited to 100 chars
    <DataMember(Order:=12)> Public Property EventSeverity As EventSeverity          'Enum - Flag only
    <DataMember(Order:=13)> Public Property EventCategory As EventCategory          'Enum - Flag only
    <DataMember(Order:=14)> Public Property AlertType As AlertFilter_FilterTypes
    <DataMember(Order:=15)> Public Property ReportTime As Date
    <DataMember(Order:=16)> Public Property Message As String                       '  2 x Len() + Overhead
    <DataMember(Order:=17)> Public Property RuleSetId As Guid                       'Schedule Id at the time of execution
    <DataMember(Order:=18)> Public Property JobName As String                       'Schedule Name at time of execution
    ''' <summary>
    ''' Add new members with the next Order value. Renumbering existing members changes the
    ''' serialized member order that clients expect.
    ''' </summary>
    <DataMember(Order:=19)> Public Property MFTAlertId As Guid                      'Alert Id in the History table 

#End Region

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        sb.AppendFormat("StatusAlert AlertId={0}", AlertId)
        sb.AppendFormat(", ScheduleId={0}", ScheduleId)
        sb.AppendFormat(", RelationId={0}", RelationId)
        sb.AppendFormat(", DestRootId={0}", DestRootId)
        sb.Append(vbCrLf)
        sb.AppendFormat("JobName={0}", JobName)
        sb.AppendFormat(", RuleSetId={0}", RuleSetId)
        sb.AppendFormat(", MFTAlertId={0}", MFTAlertId)
        sb.AppendFormat(", ClassSize={0}", ClassSize)
        sb.Append(vbCrLf)
        sb.AppendFormat("DestNodeId={0}", DestNodeId)
        sb.AppendFormat(", FileName={0}", FileName)
        sb.AppendFormat(", DisplayPath={0}", DisplayPath)
        sb.Append(vbCrLf)
        sb.AppendFormat("IsResolved={0}", IsResolved)
        sb.AppendFormat(", Flags={0}", Flags)
        ' Only EventTime is converted to local time; ReportTime is printed as stored. ToLocalTime
        ' treats a Date of Unspecified kind as UTC.
        sb.AppendFormat(", EventTime.ToLocalTime={0}", EventTime.ToLocalTime)
        sb.AppendFormat(", ResolvedByUser={0}", ResolvedByUser)
        sb.Append(vbCrLf)
        sb.AppendFormat("EventSeverity={0}", EventSeverity)
        sb.AppendFormat(", EventCategory={0}", EventCategory)
        sb.AppendFormat(", AlertType={0}", AlertType)
        sb.AppendFormat(", ReportTime={0}", ReportTime)
        sb.Append(vbCrLf)
        sb.AppendFormat("Message={0}", Message)
        Return sb.ToString
    End Function
    Public Function Clone() As StatusAlert
        ' This is a shallow copy. Every member is a value type or an immutable String, so changing
        ' a property on the copy leaves the source unchanged.
        Return DirectCast(Me.MemberwiseClone(), StatusAlert)           'Copy everything first
    End Function

    ''' <summary>
    ''' Rough size estimate of one alert, not a measured value. The fixed part is 48+4+16+8+32 =
    ''' 108, and each string adds (length + 1) x 2.
    ''' </summary>
    Public ReadOnly Property ClassSize As Int32
        Get
            Dim Size As Int32 = 0
            'Length of all Members
            Size += 48           'Guid x 2 Members
            Size += 4            'Integers x 4
            Size += 16           'DateTime x 2
            Size += 8            'Long Flags
            Size += 32           'Int32 Enums x 2

            'Strings - Overhead (24) + 2 x Length
            Size += ((Len(ResolvedByUser) + 1) << 1)                'Limited to 100 chars
            Size += ((Len(DisplayPath) + 1) << 1)
            Size += ((Len(FileName) + 1) << 1)
            Size += ((Len(Message) + 1) << 1)

            Return Size
        End Get
    End Property

End Class

''' <summary>
''' Class for Querying Status Alerts (for History)
''' </summary>
<DataContract>
Public Class StatusAlertQuery
    Public Sub New()
        ' The wide default range means a query with no times set does not filter on time.
        Me.LowEventTime = New DateTime(1900, 1, 1, 0, 0, 0)     'Jan 01, 1900
        Me.HighEventTime = New DateTime(2078, 12, 31, 0, 0, 0)  'Dec 31 2078
        ' Nothing means every alert type. ToString prints no AlertTypes line for either Nothing or
        ' an empty list.
        Me.AlertTypes = Nothing
    End Sub

    ''' <summary>
    ''' The values are combinable bits. For example, ReturnResolved Or ReturnUnresolved = 3 asks for
    ''' both states.
    ''' </summary>
    <Flags>
    Public Enum StatusAlertQuery_Flags
        ReturnResolved = 1
        ReturnUnresolved = 2
        FilterOnNodeId = 4
        FilterOnFileName = 8
        FilterOnRelationId = 16
        OnlyLastExecution = 32
    End Enum

#Region "DataMembers - Be sure to update ToString()"

    'For Comparisons, Make Sure BaseID is in the same order
    <DataMember(Order:=1)> Public Property LowEventTime As Date
    <DataMember(Order:=2)> Public Property HighEventTime As Date
    <DataMember(Order:=3)> Public Property Flags As StatusAlertQuery_Flags
    <DataMember(Order:=4)> Public Property AlertTypes As List(Of AlertFilter_FilterTypes)     'Nothing = All


#End Region

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        sb.AppendFormat("StatusAlertQuery LowEventTime={0}", LowEventTime)
        sb.AppendFormat(", HighEventTime={0}", HighEventTime)
        sb.AppendFormat(", Flags={0}", Flags)
        If AlertTypes IsNot Nothing AndAlso AlertTypes.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("AlertTypes={0}", String.Join(", ", AlertTypes))
        End If
        Return sb.ToString
    End Function

End Class
