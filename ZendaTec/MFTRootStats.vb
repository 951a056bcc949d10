' Two serializable status snapshots, one for a scanned root path and one for a rule set, each
' carrying counters and a dictionary of queued-action records. Each class offers a Clone that
' makes a shallow copy and then rebuilds the action dictionary from cloned items. A ToString
' builds a multi-line report that includes the ClassSize estimate, and ClassSize adds fixed byte
' counts to string and nested-item sizes. Neither class has behaviour beyond copying, formatting
' and sizing.
Imports PelneVex.MELRADEXEnums
Imports System.Runtime.Serialization
Imports System.Text
Imports PelneVex.MFTEnums
<DataContract()> _
Public Class MFTRootStats
#Region "Class Properties"
    ''' <summary>
    ''' The Order values fix each member's position in the serialized data contract, so a new member
    ''' takes the next free number after 30.
    ''' </summary>
    <DataMember(Order:=1)> Public Property VolumeId As Long
    <DataMember(Order:=2)> Public Property RootPathId As Guid
    <DataMember(Order:=3)> Public Property RuleSetId As Guid
    <DataMember(Order:=4)> Public Property RootPathFileId As Long
    <DataMember(Order:=5)> Public Property AgentName As String
    <DataMember(Order:=6)> Public Property ServerName As String
    <DataMember(Order:=7)> Public Property RootPath As String
    <DataMember(Order:=8)> Public Property RuleSetName As String
    <DataMember(Order:=9)> Public Property ItemsScanned As Long
    <DataMember(Order:=10)> Public Property ItemsAdded As Long
    <DataMember(Order:=11)> Public Property ItemsReplaced As Long
    <DataMember(Order:=12)> Public Property ItemsDeleted As Long
    <DataMember(Order:=13)> Public Property ItemsAltered As Long
    <DataMember(Order:=14)> Public Property NumStateCompares As Long
    <DataMember(Order:=15)> Public Property NumFileStateFolderScans As Long
    <DataMember(Order:=16)> Public Property NumFolderScans As Long
    <DataMember(Order:=17)> Public Property QueuedFolderScans As Integer
    <DataMember(Order:=18)> Public Property NumActiveActions As Integer
    <DataMember(Order:=19)> Public Property CompletedSourceBytes As Long
    <DataMember(Order:=20)> Public Property CompletedDestBytes As Long
    <DataMember(Order:=21)> Public Property BytesTransmitted As Long
    <DataMember(Order:=22)> Public Property ActiveScans As List(Of String)
    <DataMember(Order:=23)> Public Property Flags As MFTRootStats_Flags
    <DataMember(Order:=24)> Public Property NextScheduleTime As Date
    <DataMember(Order:=25)> Public Property JournalItemsProcessed As Long
    <DataMember(Order:=26)> Public Property JournalItemsSkipped As Long
    ''' <summary>
    ''' Clone rebuilds this dictionary using each value's Priority as the key, so it expects at most
    ''' one entry per Priority value.
    ''' </summary>
    <DataMember(Order:=27)> Public Property ActionsQueued As Dictionary(Of Byte, MFTActionsQueued)
    <DataMember(Order:=28)> Public Property ServerId As Long
    <DataMember(Order:=29)> Public Property PermissionsGranted As PermissionGrantedFlags
    <DataMember(Order:=30)> Public Property UnresolvedAlerts As Integer
    ''' <summary>
    ''' The values are single bits and can be combined; for example, IsActive Or OnSchedule gives 6
    ''' and prints through ToString as "IsActive, OnSchedule".
    ''' </summary>
    <Flags()> _
    Public Enum MFTRootStats_Flags
        None = 0
        IsDisabled = &H1
        IsActive = &H2
        OnSchedule = &H4
        RootBlockFileActions = &H8
        RuleSetBlockFileActions = &H10
        RuleSetDisabled = &H20
    End Enum
#End Region
    ' Creates a new MFTRootStats that is a copy of the current instance.
    Public Function Clone() As MFTRootStats
        Dim NewMFTRootStats As MFTRootStats

        ' Clone the MFTRootStats object
        NewMFTRootStats = DirectCast(MemberwiseClone(), MFTRootStats)

        ' Deep-copy some class references individually
        With NewMFTRootStats
            ' The copy never carries the scan list, so the caller must fill ActiveScans again if
            ' the copy needs it.
            .ActiveScans = Nothing
            ' When the dictionary is Nothing or empty, the copy keeps the reference it got from
            ' MemberwiseClone, so an empty dictionary stays shared with the original.
            If ActionsQueued IsNot Nothing AndAlso ActionsQueued.Count > 0 Then 'the ActionsQueued was populated
                .ActionsQueued = New Dictionary(Of Byte, MFTActionsQueued)
                For Each ActionQueued As MFTActionsQueued In ActionsQueued.Values
                    ' Entries are re-keyed by Priority rather than by their original key, and
                    ' Dictionary.Add throws ArgumentException if two values report the same
                    ' Priority.
                    .ActionsQueued.Add(ActionQueued.Priority, ActionQueued.Clone())
                Next
            End If
        End With
        Return NewMFTRootStats
    End Function
    Public Overrides Function ToString() As String
        ' The initial capacity of 2048 only reserves buffer space, and the builder grows past it
        ' when many active scans or queued actions are appended.
        Dim sb As New StringBuilder(2048)
        sb.AppendFormat("MFTRootStats RuleSetName={0}", RuleSetName)
        sb.AppendFormat(", AgentName={0}", AgentName)
        sb.AppendFormat(", ServerName={0}", ServerName)
        sb.AppendFormat(", RootPath={0}", RootPath)

        sb.Append(vbCrLf)
        sb.AppendFormat("VolumeId={0}", DisplayKeyWithHubId(VolumeId))
        sb.AppendFormat(", RootPathId={0}", RootPathId)
        sb.AppendFormat(", ServerId={0}", DisplayKeyWithHubId(ServerId))
        ' The n0 format prints whole numbers with group separators for the current culture, so
        ' 1234567 appears as 1,234,567.
        sb.AppendFormat(", RootPathFileId={0:n0}", RootPathFileId)
        sb.AppendFormat(", RuleSetId={0}", RuleSetId)

        sb.Append(vbCrLf)
        sb.AppendFormat("ItemsScanned={0:n0}", ItemsScanned)
        sb.AppendFormat(", ItemsAdded={0:n0}", ItemsAdded)
        sb.AppendFormat(", ItemsReplaced={0:n0}", ItemsReplaced)
        sb.AppendFormat(", ItemsDeleted={0:n0}", ItemsDeleted)
        sb.AppendFormat(", ItemsAltered={0:n0}", ItemsAltered)

        sb.Append(vbCrLf)
        sb.AppendFormat("QueuedFolderScans={0:n0}", QueuedFolderScans)
        ' The g format gives the culture's general short date and short time.
        sb.AppendFormat(", NextScheduleTime={0:g}", NextScheduleTime)
        sb.AppendFormat(", UnresolvedAlerts={0:n0}", UnresolvedAlerts)

        sb.Append(vbCrLf)
        sb.AppendFormat("NumActiveActions={0:n0}", NumActiveActions)
        sb.AppendFormat(", Flags={0}", Flags)
        sb.AppendFormat(", JournalItemsProcessed={0:n0}", JournalItemsProcessed)
        sb.AppendFormat(", JournalItemsSkipped={0:n0}", JournalItemsSkipped)

        sb.Append(vbCrLf)
        sb.AppendFormat("CompletedDestBytes={0:n0}", CompletedDestBytes)
        sb.AppendFormat(", CompletedSourceBytes={0:n0}", CompletedSourceBytes)
        sb.AppendFormat(", BytesTransmitted={0:n0}", BytesTransmitted)

        sb.Append(vbCrLf)
        sb.AppendFormat("NumStateCompares={0:n0}", NumStateCompares)
        sb.AppendFormat(", NumFileStateFolderScans={0:n0}", NumFileStateFolderScans)
        sb.AppendFormat(", NumFolderScans={0:n0}", NumFolderScans)

        ' Reading ClassSize walks ActiveScans and ActionsQueued, so each ToString call also pays
        ' for that size calculation.
        sb.AppendFormat(", ClassSize={0:n0}", ClassSize)

        ' Each scan path goes on its own line after one blank line, and a list that is Nothing
        ' prints no section at all.
        If ActiveScans IsNot Nothing Then
            sb.Append(vbCrLf)
            For Each ScanPath As String In ActiveScans
                sb.Append(vbCrLf)
                sb.AppendFormat("ActiveScan={0}", ScanPath)
            Next
        End If
        If ActionsQueued IsNot Nothing Then
            sb.Append(vbCrLf)
            For Each ActionQueued As MFTActionsQueued In ActionsQueued.Values
                sb.Append(vbCrLf)
                sb.Append(ActionQueued.ToString)
            Next
        End If
        Return sb.ToString
    End Function
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim i As Integer

            ' The fixed part comes to 16 + 120 + 56 + 8 + 32 = 232 bytes before any strings or
            ' nested items are counted.
            i = 16        'object overhead
            i = i + 120   'guids
            i = i + 56    'longs
            i = i + 8     'datetime
            i = i + 32    'other 32 bit values
            ' Each string counts as two bytes per character plus one extra character, so "abc"
            ' adds (3 + 1) << 1 = 8. VB's Len returns 0 for Nothing, so a missing string still
            ' adds 2.
            i = i + ((Len(AgentName) + 1) << 1)
            i = i + ((Len(ServerName) + 1) << 1)
            i = i + ((Len(RootPath) + 1) << 1)
            i = i + ((Len(RuleSetName) + 1) << 1)

            If ActiveScans IsNot Nothing Then
                For Each Scan As String In ActiveScans
                    ' Each listed path adds 8 bytes for its reference plus its character cost, so
                    ' a path of 10 characters adds 8 + 22 = 30.
                    i = i + 8   'reference
                    i = i + ((Len(Scan) + 1) << 1)
                Next
            End If
            If ActionsQueued IsNot Nothing Then
                For Each ActionQueued As MFTActionsQueued In ActionsQueued.Values
                    ' Nested sizes come from each MFTActionsQueued's own ClassSize, so a change
                    ' there changes this total too.
                    i = i + ActionQueued.ClassSize
                Next
            End If

            Return i
        End Get
    End Property
End Class
<DataContract()> _
Public Class MFTRuleSetStatus
    <DataMember(Order:=1)> Public Property RuleSetId As Guid
    <DataMember(Order:=2)> Public Property RuleSetName As String
    <DataMember(Order:=3)> Public Property RuleSetFlags As RuleSet_Flags
    <DataMember(Order:=4)> Public Property ActionsQueued As Dictionary(Of Byte, MFTActionsQueued)
    <DataMember(Order:=5)> Public Property IsEnabled As Boolean
    <DataMember(Order:=6)> Public Property PermissionsGranted As PermissionGrantedFlags
    <DataMember(Order:=7)> Public Property UnresolvedAlerts As Integer
    <DataMember(Order:=8)> Public Property ResolvedAlerts As Integer
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim i As Integer

            ' The fixed part here adds up to 12 + 4 + 0 + 24 + 0 + 16 = 56 bytes, so a rule set
            ' named "Backup" with no queued actions gives 56 + (6 + 1) * 2 = 70.
            i = 12        'object overhead
            i = i + 4     'guids
            i = i + 0     'longs
            i = i + 24    'Timespans
            i = i + 0     'datetime
            i = i + 16    'other 32 bit values
            i = i + ((Len(RuleSetName) + 1) << 1)

            If ActionsQueued IsNot Nothing Then
                For Each ActionQueued As MFTActionsQueued In ActionsQueued.Values
                    i = i + ActionQueued.ClassSize
                Next
            End If

            Return i
        End Get
    End Property
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        sb.AppendFormat("MFTRuleSetStatus RuleSetId={0}", RuleSetId)
        sb.AppendFormat(", RuleSetName={0}", RuleSetName)

        sb.Append(vbCrLf)
        sb.AppendFormat("IsEnabled={0}", IsEnabled)
        sb.AppendFormat(", RuleSetFlags={0}", RuleSetFlags)
        sb.AppendFormat(", PermissionsGranted={0}", PermissionsGranted)

        sb.Append(vbCrLf)
        sb.AppendFormat("UnresolvedAlerts={0:n0}", UnresolvedAlerts)
        sb.AppendFormat(", ResolvedAlerts={0:n0}", ResolvedAlerts)

        ' Unlike MFTRootStats.ToString, no blank line comes before the queued actions, so each one
        ' starts directly on the next line.
        If ActionsQueued IsNot Nothing Then
            For Each ActionQueued As MFTActionsQueued In ActionsQueued.Values
                sb.Append(vbCrLf)
                sb.Append(ActionQueued.ToString)
            Next
        End If
        Return sb.ToString
    End Function
    ' Creates a new MFTRuleSetStatus that is a copy of the current instance.
    Public Function Clone() As MFTRuleSetStatus
        Dim NewMFTRuleSetStats As MFTRuleSetStatus

        ' Clone the MFTRuleSetStatus object
        NewMFTRuleSetStats = DirectCast(MemberwiseClone(), MFTRuleSetStatus)

        ' Deep-copy some class references individually
        With NewMFTRuleSetStats
            ' As in MFTRootStats.Clone, a dictionary that is Nothing or empty is left as the
            ' shared reference from MemberwiseClone. This clone has no scan list to reset.
            If ActionsQueued IsNot Nothing AndAlso ActionsQueued.Count > 0 Then 'the ActionsQueued was populated
                .ActionsQueued = New Dictionary(Of Byte, MFTActionsQueued)
                For Each ActionQueued As MFTActionsQueued In ActionsQueued.Values
                    ' The same Priority-keyed rebuild applies here, so duplicate priorities among
                    ' the values make Add throw and stop the clone.
                    .ActionsQueued.Add(ActionQueued.Priority, ActionQueued.Clone())
                Next
            End If
        End With
        Return NewMFTRuleSetStats
    End Function
End Class
