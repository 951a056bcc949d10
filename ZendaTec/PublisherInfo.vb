' Describes one publisher's status update as a WCF data contract, with header fields plus optional
' parts (database connection info, job status, object change, statistics, file actions, retry
' queue, lock statuses), each marked by a bit in StatusChange. Clone makes a copy holding only the
' parts requested by a flag mask. MoveStatus splits a pending update by a byte budget. It moves
' whatever parts fit into a returned copy and clears them and their flags from this instance, so
' repeated calls drain it across several messages. ClassSize gives the size estimate that both
' MoveStatus and ToString use. LockStatusList is not serialized; MoveStatus uses it with a
' caller-held dictionary of locks already sent.
Imports System.Runtime.Serialization
Imports DorleTra.MELRADEXCommon
Imports System.ServiceModel

<DataContract()> _
Public Class PublisherInfo
    ''' <summary>
    ''' Bit mask of the parts of an update that have changed or are wanted. Each payload property
    ''' has its own bit. Refresh and Basic carry no payload of their own, and All (&amp;H1FFF) sets
    ''' all 13 bits from Basic up to JobStatisticsL.
    ''' </summary>
    <Flags()> _
    Public Enum StatusChangeFlags
        None = 0
        Basic = 1
        JobStatus = 2
        ObjectChange = 4
        JobStatistics = 8
        RelationStatistics = 16
        FileActionStatuses = &H20
        PendingActions = &H40
        QueuedForRetry = &H80
        LockStatuses = &H100
        DBConnectInfo = &H200
        ''' <summary>
        ''' Not a payload bit: Clone strips it, and MoveStatus treats it as "resend every lock" and
        ''' clears it at the end of each call.
        ''' </summary>
        Refresh = &H400
        ClientMachines = &H800
        JobStatisticsL = &H1000
        All = &H1FFF
    End Enum

    ''' <summary>
    ''' The Order values fix the member order in the serialized contract, so a new member needs a
    ''' new, higher Order rather than a renumbering.
    ''' </summary>
    <DataMember(Order:=1)> Public Property PublisherType() As MELRADEXProgramIds
    <DataMember(Order:=2)> Public Property PublisherDetailLevel() As SubscribeRequest.StatusDetailFlags
    <DataMember(Order:=3)> Public Property SendImmediately() As Boolean
    <DataMember(Order:=4)> Public Property JobId() As Guid
    <DataMember(Order:=5)> Public Property ComServiceId() As Guid
    <DataMember(Order:=6)> Public Property JobDisplayId() As String
    <DataMember(Order:=7)> Public Property PublisherUserId() As String
    <DataMember(Order:=8)> Public Property PublisherMachine() As String
    <DataMember(Order:=9)> Public Property ScheduleId() As Integer
    <DataMember(Order:=10)> Public Property DBGuid() As Guid
    <DataMember(Order:=11)> Public Property DBConnectInfo() As DBConnectInfo
    <DataMember(Order:=12)> Public Property JobStatus() As JobStatus
    <DataMember(Order:=13)> Public Property ObjectChange() As ObjectChange
    <DataMember(Order:=14)> Public Property JobStatistics() As JobStatistics
    <DataMember(Order:=15)> Public Property RelationStatistics() As JobStatistics
    <DataMember(Order:=16)> Public Property FileActionStatuses() As FileActionStatus()
    <DataMember(Order:=17)> Public Property PendingActions() As FileActionStatus()
    <DataMember(Order:=18)> Public Property QueuedForRetry() As String()
    <DataMember(Order:=19)> Public Property LockStatuses() As LockStatus()
    <DataMember(Order:=20)> Public Property ScanSubFolder() As String
    <DataMember(Order:=21)> Public Property Messages() As String
    ''' <summary>
    ''' Says which optional parts this instance carries or still has to send. MoveStatus keeps it in
    ''' step with the payload properties on both the source and the returned copy.
    ''' </summary>
    <DataMember(Order:=22)> Public Property StatusChange() As StatusChangeFlags
    <DataMember(Order:=23)> Public Property Flags() As StatusPackage.StatusPkg_Flags
    <DataMember(Order:=24)> Public Property ViaServiceBus() As Boolean
    <DataMember(Order:=25)> Public Property RuleSetId() As Guid
    <DataMember(Order:=26)> Public Property ClientVersion() As Integer
    <DataMember(Order:=27)> Public Property JobStatisticsL() As JobStatisticsL

    ''' <summary>
    ''' Has no DataMember attribute, so it is not serialized. It is the full current set of locks
    ''' keyed by LockId, from which MoveStatus works out the lock changes.
    ''' </summary>
    Public Property LockStatusList() As Dictionary(Of Guid, LockStatus)

    ''' <summary>
    ''' Returns a copy filtered by StatusNeeded. A requested part that exists is deep-cloned and an
    ''' unrequested one is set to Nothing, so the copy never shares part objects with this instance.
    ''' Header fields and LockStatusList are carried over by the shallow MemberwiseClone.
    ''' </summary>
    Public Function Clone(ByVal StatusNeeded As StatusChangeFlags) As PublisherInfo
        Clone = DirectCast(MemberwiseClone(), PublisherInfo)
        With Clone
            ' Refresh is masked off so a copy never asks for a refresh. For example, StatusNeeded
            ' = JobStatus Or Refresh (&H402) gives StatusChange = &H2.
            .StatusChange = (StatusNeeded And (Not StatusChangeFlags.Refresh))
            ' A part that is Nothing here is already Nothing in the shallow copy, so only non-null
            ' parts need a decision.
            If Me.DBConnectInfo IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.DBConnectInfo) <> 0 Then
                    .DBConnectInfo = Me.DBConnectInfo.Clone()

                Else
                    .DBConnectInfo = Nothing
                End If
            End If
            If Me.JobStatus IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.JobStatus) <> 0 Then
                    .JobStatus = Me.JobStatus.Clone
                Else
                    .JobStatus = Nothing
                End If
            End If

            If Me.ObjectChange IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.ObjectChange) <> 0 Then
                    .ObjectChange = Me.ObjectChange.Clone
                Else
                    .ObjectChange = Nothing
                End If
            End If

            If Me.JobStatistics IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.JobStatistics) <> 0 Then
                    .JobStatistics = Me.JobStatistics.Clone
                Else
                    .JobStatistics = Nothing
                End If
            End If

            If Me.JobStatisticsL IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.JobStatisticsL) <> 0 Then
                    .JobStatisticsL = Me.JobStatisticsL.Clone
                Else
                    .JobStatisticsL = Nothing
                End If
            End If
            If RelationStatistics IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.RelationStatistics) <> 0 Then
                    .RelationStatistics = RelationStatistics.Clone
                Else
                    .RelationStatistics = Nothing
                End If
            End If

            If FileActionStatuses IsNot Nothing Then
                ' This tests the copy's StatusChange rather than StatusNeeded. The two differ only
                ' in the Refresh bit, so the result is the same.
                If (.StatusChange And StatusChangeFlags.FileActionStatuses) <> 0 Then
                    ' A new array is needed: the shallow copy still points at this instance's
                    ' array, and filling it in place would overwrite the source.
                    ReDim .FileActionStatuses(UBound(FileActionStatuses))
                    For X As Integer = 0 To UBound(FileActionStatuses)
                        .FileActionStatuses(X) = FileActionStatuses(X).Clone
                    Next X
                Else
                    .FileActionStatuses = Nothing
                End If
            End If

            If PendingActions IsNot Nothing Then
                If (.StatusChange And StatusChangeFlags.PendingActions) <> 0 Then
                    ReDim .PendingActions(UBound(PendingActions))
                    For X As Integer = 0 To UBound(PendingActions)
                        .PendingActions(X) = PendingActions(X).Clone
                    Next X
                Else
                    .PendingActions = Nothing
                End If
            End If

            If QueuedForRetry IsNot Nothing Then
                If (.StatusChange And StatusChangeFlags.QueuedForRetry) <> 0 Then
                    ReDim .QueuedForRetry(UBound(QueuedForRetry))
                    For X As Integer = 0 To UBound(QueuedForRetry)
                        ' The strings are copied by reference into a new array; .NET strings are
                        ' immutable, so sharing them is enough.
                        .QueuedForRetry(X) = QueuedForRetry(X)
                    Next X
                Else
                    .QueuedForRetry = Nothing
                End If
            End If

            If LockStatuses IsNot Nothing Then
                If (.StatusChange And StatusChangeFlags.LockStatuses) <> 0 Then
                    ReDim .LockStatuses(UBound(LockStatuses))
                    For X As Integer = 0 To UBound(LockStatuses)
                        .LockStatuses(X) = LockStatuses(X).Clone
                    Next X
                Else
                    .LockStatuses = Nothing
                End If
            End If

        End With
    End Function

    ''' <summary>
    ''' Splits off as much pending status as fits in BytesAvail. Moved parts leave this instance and
    ''' their flags are cleared here and set on the returned copy. Parts that do not fit stay with
    ''' their flags set for the next call. LockStatusSent belongs to the caller and is updated to
    ''' match the locks put in the copy. Callers can loop until StatusChange is None.
    ''' </summary>
    Public Function MoveStatus(ByVal BytesAvail As Integer, ByVal LockStatusSent As Dictionary(Of Guid, LockStatus), ByVal AllLocks As Boolean) As PublisherInfo
        MoveStatus = CType(MemberwiseClone, PublisherInfo)
        With MoveStatus
            ' The copy never carries the full lock dictionary; only the computed LockStatuses
            ' array goes out.
            .LockStatusList = Nothing
            ' Fast path used only when there is no lock dictionary to diff. The whole object fits,
            ' so the copy keeps every part by reference and this instance is emptied. The budget
            ' test here allows an exact fit (<=), while every later per-part test needs Sz to be
            ' strictly smaller than the bytes left.
            If Me.LockStatusList Is Nothing AndAlso Me.ClassSize <= BytesAvail Then
                .StatusChange = .StatusChange And Not StatusChangeFlags.LockStatuses
                Me.StatusChange = StatusChangeFlags.None
                Me.DBConnectInfo = Nothing
                Me.FileActionStatuses = Nothing
                Me.JobStatistics = Nothing
                Me.JobStatisticsL = Nothing
                Me.JobStatus = Nothing
                Me.LockStatuses = Nothing
                Me.ObjectChange = Nothing
                Me.PendingActions = Nothing
                Me.QueuedForRetry = Nothing
                Me.RelationStatistics = Nothing
                Exit Function
            End If
            ' The copy starts with no flags. Basic moves to the copy at most once, so later chunks
            ' of the same update do not repeat it.
            .StatusChange = StatusChangeFlags.None
            If (Me.StatusChange And StatusChangeFlags.Basic) <> 0 Then
                .StatusChange = StatusChangeFlags.Basic
                Me.StatusChange = (Me.StatusChange And (Not StatusChangeFlags.Basic))
            End If
            ' The copy's payloads are cleared before its ClassSize is taken, so the next
            ' subtraction charges only the header and strings.
            .DBConnectInfo = Nothing
            .FileActionStatuses = Nothing
            .JobStatistics = Nothing
            .JobStatisticsL = Nothing
            .JobStatus = Nothing
            .LockStatuses = Nothing
            .ObjectChange = Nothing
            .PendingActions = Nothing
            .QueuedForRetry = Nothing
            .RelationStatistics = Nothing

            ' Worked example: a budget of 1000 with a 300-byte header leaves 700. A 500-byte
            ' DBConnectInfo fits and leaves 200. A 250-byte ObjectChange is skipped and stays
            ' pending. A 150-byte JobStatistics still fits and leaves 50. If the header alone
            ' exceeds the budget, BytesAvail goes negative and no part moves.
            BytesAvail = BytesAvail - MoveStatus.ClassSize

            ' For these single-object parts, what decides is whether the part exists, not whether
            ' its flag is set. Any non-null part that fits is moved and flagged on the copy. The
            ' parts are tried in a fixed order, so earlier ones get first call on the budget.
            If Me.DBConnectInfo IsNot Nothing Then
                Dim Sz As Integer = Me.DBConnectInfo.ClassSize
                If Sz < BytesAvail Then
                    ' The object is moved by reference, not cloned, because this instance drops it
                    ' on the next line.
                    .DBConnectInfo = Me.DBConnectInfo
                    .StatusChange = .StatusChange Or StatusChangeFlags.DBConnectInfo
                    Me.DBConnectInfo = Nothing
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.DBConnectInfo)
                    BytesAvail = BytesAvail - Sz
                End If
            End If

            If Me.ObjectChange IsNot Nothing Then
                Dim Sz As Integer = Me.ObjectChange.ClassSize
                If Sz < BytesAvail Then
                    .ObjectChange = Me.ObjectChange
                    .StatusChange = .StatusChange Or StatusChangeFlags.ObjectChange
                    Me.ObjectChange = Nothing
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.ObjectChange)
                    BytesAvail = BytesAvail - Sz
                End If
            End If

            If Me.JobStatistics IsNot Nothing Then
                Dim Sz As Integer = Me.JobStatistics.ClassSize
                If Sz < BytesAvail Then
                    .JobStatistics = Me.JobStatistics
                    .StatusChange = .StatusChange Or StatusChangeFlags.JobStatistics
                    Me.JobStatistics = Nothing
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.JobStatistics)
                    BytesAvail = BytesAvail - Sz
                End If
            End If

            If Me.JobStatisticsL IsNot Nothing Then
                Dim Sz As Integer = Me.JobStatisticsL.ClassSize
                If Sz < BytesAvail Then
                    .JobStatisticsL = Me.JobStatisticsL
                    .StatusChange = .StatusChange Or StatusChangeFlags.JobStatisticsL
                    Me.JobStatisticsL = Nothing
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.JobStatisticsL)
                    BytesAvail = BytesAvail - Sz
                End If
            End If

            If Me.JobStatus IsNot Nothing Then
                Dim Sz As Integer = Me.JobStatus.ClassSize
                If Sz < BytesAvail Then
                    .JobStatus = Me.JobStatus
                    .StatusChange = .StatusChange Or StatusChangeFlags.JobStatus
                    Me.JobStatus = Nothing
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.JobStatus)
                    BytesAvail = BytesAvail - Sz
                End If
            End If

            If RelationStatistics IsNot Nothing Then
                Dim Sz As Integer = RelationStatistics.ClassSize
                If Sz < BytesAvail Then
                    .RelationStatistics = RelationStatistics
                    .StatusChange = .StatusChange Or StatusChangeFlags.RelationStatistics
                    RelationStatistics = Nothing
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.RelationStatistics)
                    BytesAvail = BytesAvail - Sz
                End If
            End If

            ' Lock changes are computed only when there is a lock dictionary and lock status is
            ' still pending. The list built here becomes the copy's LockStatuses.
            If Me.LockStatusList IsNot Nothing AndAlso (Me.StatusChange And StatusChangeFlags.LockStatuses) <> 0 Then
                Dim locksStatuses As New List(Of LockStatus)
                ' On refresh, the record of sent locks is wiped so every qualifying lock counts as
                ' new. A LockStatus with an empty LockId is put at the head of the list and
                ' charged against the budget.
                If (Me.StatusChange And StatusChangeFlags.Refresh) <> 0 Then
                    LockStatusSent.Clear()
                    Dim LockStatus As New LockStatus
                    LockStatus.LockId = Guid.Empty
                    locksStatuses.Add(LockStatus)
                    BytesAvail -= LockStatus.ClassSize
                End If
                Dim OutOfRoom As Boolean = False
                'Remove extra locks from view
                For X As Integer = LockStatusSent.Count - 1 To 0 Step -1
                    Dim SentLock As LockStatus = LockStatusSent.Values(X)
                    If Not LockStatusList.ContainsKey(SentLock.LockId) Then
                        Dim LockStatus As New LockStatus
                        LockStatus.LockId = LockStatusSent.Values(X).LockId
                        Dim Sz As Integer = LockStatus.ClassSize
                        ' When the budget runs out, the pass stops and OutOfRoom keeps the lock
                        ' flag pending. The entries not yet handled stay in LockStatusSent and are
                        ' found again on the next call.
                        If Sz > BytesAvail Then
                            OutOfRoom = True
                            Exit For
                        End If
                        locksStatuses.Add(LockStatus)
                        BytesAvail -= Sz
                        LockStatusSent.Remove(SentLock.LockId)
                    End If
                Next

                'Add locks to client view
                For Each CurrentLock As LockStatus In Me.LockStatusList.Values
                    Dim SentLock As LockStatus = Nothing
                    If LockStatusSent.TryGetValue(CurrentLock.LockId, SentLock) Then
                        If CurrentLock.NextLockTestTime > SentLock.NextLockTestTime Then
                            Dim Sz As Integer = CurrentLock.ClassSize
                            If Sz > BytesAvail Then
                                OutOfRoom = True
                                Exit For
                            End If
                            Dim LockStatus As LockStatus = CurrentLock.Clone
                            locksStatuses.Add(LockStatus)
                            BytesAvail -= Sz
                            ' The sent record is updated with the clone just queued, so the next
                            ' comparison is against what was actually sent.
                            LockStatusSent(LockStatus.LockId) = LockStatus
                        End If
                    ElseIf AllLocks OrElse (CurrentLock.BlockedUsers IsNot Nothing AndAlso CurrentLock.BlockedUsers.Count <> 0) OrElse (CurrentLock.Flags And LockStatus.LockStatus_Flags.MultipleLocks) <> 0 Then
                        Dim Sz As Integer = CurrentLock.ClassSize
                        If Sz > BytesAvail Then
                            OutOfRoom = True
                            Exit For
                        End If
                        Dim LockStatus As LockStatus = CurrentLock.Clone
                        locksStatuses.Add(LockStatus)
                        BytesAvail -= Sz
                        LockStatusSent.Add(LockStatus.LockId, LockStatus)
                    End If
                Next
                ' The flag goes on the copy only if at least one entry was queued. An empty result
                ' sends nothing.
                If locksStatuses.Count > 0 Then
                    .StatusChange = .StatusChange Or StatusChangeFlags.LockStatuses
                    .LockStatuses = locksStatuses.ToArray
                End If

                ' The lock flag is cleared only after both passes finish within budget. After a
                ' partial send the flag stays set, and the next call continues from the updated
                ' LockStatusSent.
                If Not OutOfRoom Then
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.LockStatuses)
                End If

            End If

            'FileActionStatuses
            Dim SizeFas As Integer
            ' When the flag is set but there is no array, an empty array is created. It totals 0
            ' bytes, so for any positive remaining budget the flag moves to the copy with an empty
            ' list rather than staying pending.
            If ((Me.StatusChange And StatusChangeFlags.FileActionStatuses) <> 0) AndAlso (Me.FileActionStatuses Is Nothing) Then
                ReDim Me.FileActionStatuses(-1)
            End If
            If Me.FileActionStatuses IsNot Nothing Then
                ' The list moves only as a whole: all entries are summed, and if the total does
                ' not fit, nothing from this list is sent this time.
                For X As Integer = 0 To UBound(Me.FileActionStatuses)
                    SizeFas = SizeFas + Me.FileActionStatuses(X).ClassSize
                Next X
                If SizeFas < BytesAvail Then
                    .FileActionStatuses = Me.FileActionStatuses
                    .StatusChange = .StatusChange Or StatusChangeFlags.FileActionStatuses
                    Me.FileActionStatuses = Nothing
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.FileActionStatuses)
                    BytesAvail = BytesAvail - SizeFas
                End If
            End If
            'PendingActions
            Dim SizePAs As Integer
            If ((Me.StatusChange And StatusChangeFlags.PendingActions) <> 0) AndAlso (Me.PendingActions Is Nothing) Then
                ReDim Me.PendingActions(-1)
            End If
            If Me.PendingActions IsNot Nothing Then
                For X As Integer = 0 To UBound(Me.PendingActions)
                    SizePAs = SizePAs + Me.PendingActions(X).ClassSize
                Next X
                If SizePAs < BytesAvail Then
                    .PendingActions = Me.PendingActions
                    .StatusChange = .StatusChange Or StatusChangeFlags.PendingActions
                    Me.PendingActions = Nothing
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.PendingActions)
                    BytesAvail = BytesAvail - SizePAs
                End If
            End If
            'QueuedForRetry
            Dim SizeQFRs As Integer
            If ((Me.StatusChange And StatusChangeFlags.QueuedForRetry) <> 0) AndAlso (Me.QueuedForRetry Is Nothing) Then
                ReDim Me.QueuedForRetry(-1)
            End If
            If Me.QueuedForRetry IsNot Nothing Then
                For X As Integer = 0 To UBound(Me.QueuedForRetry)
                    ' Each string is charged 2 bytes per character plus 2 (the shift binds after
                    ' the addition). For example, "abc" costs (3 + 1) << 1 = 8. The 8-byte
                    ' per-entry charge that ClassSize adds is not counted here.
                    SizeQFRs = SizeQFRs + (Len(Me.QueuedForRetry(X)) + 1 << 1)
                Next X
                If SizeQFRs < BytesAvail Then
                    .QueuedForRetry = Me.QueuedForRetry
                    .StatusChange = .StatusChange Or StatusChangeFlags.QueuedForRetry
                    Me.QueuedForRetry = Nothing
                    Me.StatusChange = Me.StatusChange And (Not StatusChangeFlags.QueuedForRetry)
                    BytesAvail = BytesAvail - SizeQFRs
                End If
            End If
            ' Refresh is cleared once per call, so only the first chunk after a refresh request
            ' clears LockStatusSent and starts over.
            Me.StatusChange = Me.StatusChange And Not StatusChangeFlags.Refresh
        End With
    End Function

    ''' <summary>
    ''' Builds a multi-line dump for logging. The header comes first, with ClientVersion in hex and
    ''' ClassSize included, so every part gets walked. Each part present follows after a blank line,
    ''' and lists show their item count.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Sb As New System.Text.StringBuilder(2048)
        With Sb
            .Append("PublisherInfo ")
            .AppendFormat("PublisherType={0}, PublisherDetailLevel={1}, " _
                        & "JobId={2}, ComServiceId={3}, JobDisplayId={4}", PublisherType.ToString, PublisherDetailLevel.ToString, JobId.ToString, ComServiceId.ToString, JobDisplayId)
            .Append(vbCrLf)
            .AppendFormat("ScheduleId={0}, DBGuid={1}, PublisherUserId={2}, " _
                        & "PublisherMachine={3}", ScheduleId, DBGuid.ToString, PublisherUserId, PublisherMachine)
            ' Reading ClassSize here walks every part and array, so ToString costs time in
            ' proportion to the payload.
            .AppendFormat(", ClassSize={0:n0}, SendImmediately={1}, ClientVersion=0x{2:x}", ClassSize, SendImmediately, ClientVersion)
            .Append(vbCrLf)
            .AppendFormat("StatusChange={0}, Flags={1}, ViaServiceBus={2}, RuleSetId={3}", StatusChange.ToString, Flags.ToString, ViaServiceBus, RuleSetId)
            ' Len returns 0 for Nothing as well as for an empty string, so both omit the line.
            If Len(ScanSubFolder) > 0 Then
                .Append(vbCrLf)
                .AppendFormat("ScanSubFolder={0}", ScanSubFolder)
            End If
            If Len(Messages) > 0 Then
                .Append(vbCrLf)
                .AppendFormat("Messages={0}", Messages)
            End If
            If Me.DBConnectInfo IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append(Me.DBConnectInfo.ToString)
            End If
            If Me.JobStatus IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append(Me.JobStatus.ToString)
            End If
            If Me.ObjectChange IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append(Me.ObjectChange.ToString)
            End If
            If Me.JobStatistics IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append(Me.JobStatistics.ToString)
            End If
            If Me.JobStatisticsL IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append(Me.JobStatisticsL.ToString)
            End If
            If RelationStatistics IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append("RelationStatistics ")
                .Append(RelationStatistics.ToString)
            End If
            If Me.FileActionStatuses IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("FileActionStatuses: ({0:n0} items)", Me.FileActionStatuses.Count)
                ' NotFirst starts True and is set False on the first item. The first entry
                ' therefore follows the count line after one line break, and each later entry
                ' after a blank line.
                Dim NotFirst As Boolean = True
                For Each FileActionStatus As FileActionStatus In Me.FileActionStatuses
                    If NotFirst Then
                        NotFirst = False
                    Else
                        .Append(vbCrLf)
                    End If
                    .Append(vbCrLf)
                    .Append(FileActionStatus.ToString)
                Next
            End If

            If Me.PendingActions IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("PendingActions: ({0:n0} items)", Me.PendingActions.Count)
                Dim NotFirst As Boolean = True
                For Each FileActionStatus As FileActionStatus In Me.PendingActions
                    If NotFirst Then
                        NotFirst = False
                    Else
                        .Append(vbCrLf)
                    End If
                    .Append(vbCrLf)
                    .Append(FileActionStatus.ToString)
                Next
            End If

            If Me.QueuedForRetry IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("QueuedForRetry: ({0:n0} items)", Me.QueuedForRetry.Count)
                ' Retry entries are plain strings, each on its own line, with no blank line
                ' between them.
                For Each QueuedForRetry As String In Me.QueuedForRetry
                    .Append(vbCrLf)
                    .Append(QueuedForRetry)
                Next
            End If

            If Me.LockStatuses IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("LockStatuses: ({0:n0} items)", Me.LockStatuses.Count)
                Dim NotFirst As Boolean = True
                For Each LockStatus As LockStatus In Me.LockStatuses
                    If NotFirst Then
                        NotFirst = False
                    Else
                        .Append(vbCrLf)
                    End If
                    .Append(vbCrLf)
                    .Append(LockStatus.ToString)
                Next
            End If
            ' Shows the unserialized lock dictionary too, so a log shows the full lock set next to
            ' the LockStatuses sent.
            If Me.LockStatusList IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("LockStatusList: ({0:n0} items)", Me.LockStatusList.Count)
                Dim NotFirst As Boolean = True
                For Each LockStatus As LockStatus In Me.LockStatusList.Values
                    If NotFirst Then
                        NotFirst = False
                    Else
                        .Append(vbCrLf)
                    End If
                    .Append(vbCrLf)
                    .Append(LockStatus.ToString)
                Next
            End If
            Return Sb.ToString
        End With
    End Function

    ''' <summary>
    ''' An estimate of the object's size that MoveStatus measures against its byte budget, not an
    ''' exact serialized length. It is a fixed 216-byte header charge plus strings plus every part
    ''' present. LockStatusList is not counted.
    ''' </summary>
    Public ReadOnly Property ClassSize() As Integer
        Get
            ClassSize = 24
            ClassSize = ClassSize + 8 'PublisherInfo.StatusChangeFlags
            ClassSize = ClassSize + 120 'PublisherType, PublisherDetailLevel, SendImmediately - PublisherMachine charge
            ClassSize = ClassSize + 64 '4 guids
            ' Strings cost 2 bytes per character plus 2. A Nothing string has Len 0 and still
            ' costs 2, so an empty header string adds 2 bytes.
            ClassSize = ClassSize + (Len(JobDisplayId) + 1 << 1)
            ClassSize = ClassSize + (Len(PublisherUserId) + 1 << 1)
            ClassSize = ClassSize + (Len(PublisherMachine) + 1 << 1)
            ClassSize = ClassSize + (Len(ScanSubFolder) + 1 << 1)
            ClassSize = ClassSize + (Len(Messages) + 1 << 1)
            If Me.DBConnectInfo IsNot Nothing Then
                ClassSize = ClassSize + Me.DBConnectInfo.ClassSize
            End If
            If Me.JobStatus IsNot Nothing Then
                ClassSize = ClassSize + Me.JobStatus.ClassSize
            End If
            If Me.ObjectChange IsNot Nothing Then
                ClassSize = ClassSize + Me.ObjectChange.ClassSize
            End If
            If Me.JobStatistics IsNot Nothing Then
                ClassSize = ClassSize + Me.JobStatistics.ClassSize
            End If
            If Me.JobStatisticsL IsNot Nothing Then
                ClassSize = ClassSize + Me.JobStatisticsL.ClassSize
            End If
            If RelationStatistics IsNot Nothing Then
                ClassSize = ClassSize + RelationStatistics.ClassSize
            End If
            If Me.FileActionStatuses IsNot Nothing Then
                For Each FileActionStatus As FileActionStatus In Me.FileActionStatuses
                    ClassSize = ClassSize + FileActionStatus.ClassSize
                Next
            End If

            If Me.PendingActions IsNot Nothing Then
                For Each FileActionStatus As FileActionStatus In Me.PendingActions
                    ClassSize = ClassSize + FileActionStatus.ClassSize
                Next
            End If

            If Me.QueuedForRetry IsNot Nothing Then
                ' Adds 8 bytes per entry on top of each string's character charge. For example,
                ' "a", "bc" and "" cost 3 * 8 + 4 + 6 + 2 = 36.
                ClassSize = ClassSize + 8 * Me.QueuedForRetry.Length
                For X As Integer = 0 To UBound(Me.QueuedForRetry)
                    ClassSize = ClassSize + (Len(Me.QueuedForRetry(X)) + 1 << 1)
                Next
            End If

            If Me.LockStatuses IsNot Nothing Then
                For Each LockStatus As LockStatus In Me.LockStatuses
                    ClassSize = ClassSize + LockStatus.ClassSize
                Next
            End If


        End Get
    End Property

End Class
