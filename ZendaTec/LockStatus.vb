Imports System.Runtime.Serialization
Imports DorleTra
Imports PelneVex

<DataContract()> Public Class LockStatus
    <DataMember(Order:=1)> Public Property LockStartTime As Date = New Date(1900, 1, 1)
    <DataMember(Order:=2)> Public Property LockingServiceSID As String
    <DataMember(Order:=3)> Public Property ComputerName As String
    <DataMember(Order:=4)> Public Property RelationId As Integer
    <DataMember(Order:=5)> Public Property RootIndex As Integer
    <DataMember(Order:=6)> Public Property RuleIndex As Integer
    <DataMember(Order:=7)> Public Property Folder As String
    <DataMember(Order:=8)> Public Property FileName As String
    <DataMember(Order:=9)> Public Property LockOwner As String
    <DataMember(Order:=10)> Public Property BlockedUsers As String()
    <DataMember(Order:=11)> Public Property Flags As LockStatus_Flags
    <DataMember(Order:=12)> Public Property LockId As Guid    'GUID unique to this specific lock
    <DataMember(Order:=13)> Public Property JobKey As Guid    'SPICOMService SessionKey is this was replicated from COM service. Otherwise ServiceJobkey
    <DataMember(Order:=14)> Public Property VolumeId As Long   'Volume GUID + HubId in high byte
    <DataMember(Order:=15)> Public Property RuleSetId As Guid 'Used for remote jobs to detect stopped rule sets
    ''' <summary>
    ''' Not a DataMember, so it is never serialized and stays local to the process that sets it.
    ''' </summary>
    Public Property NextLockTestTime As DateTime = New Date(1900, 1, 1)

    <Flags()> Enum LockStatus_Flags
        None = 0
        ContainsSubfolder = 1
        MonitorForClose = 2     'Waiting for file to close so it can be released from lock list
        CloseSentToJob = 4  'Sent to job. Used for tracking confirm message
        ForceLockRelease = 8    'Force release of lock in lock manager, JrnlLockReleaseByLockId
        MultipleLocks = 16     'Not voided flag
        FileClosedEvent = 32    'State flag to prevent duplicate close events from processing
        TestedForFolder = 64 'Redundent lock has already been tested for subfolders (Only valid for multiple locks)
        LockRelease = 128
        NoTriggerEventNeeded = 256
        FolderLockNeeded = 512
    End Enum

    ''' <summary>
    ''' Shallow copy, so the clone shares the BlockedUsers array with the original.
    ''' </summary>
    Public Function Clone() As LockStatus
        Dim rval As LockStatus = MemberwiseClone()
        Return rval
    End Function

    Public Overrides Function ToString() As String
        Const CL = vbCrLf
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(1024)
        With sb
            .Append("LockStatus ")
            ' Times are converted to local time for display only; stored values are unchanged.
            .AppendFormat("ComputerName={0}, Folder={1}, FileName={2}, LockOwner={3}, LockStartTime.ToLocalTime={4}",
                          ComputerName, Folder, FileName, LockOwner, LockStartTime.ToLocalTime)
            .Append(CL)
            ' VolumeId is shown through DisplayKeyWithHubId rather than as a raw number.
            .AppendFormat("RelationId={0}, RootIndex={1}, VolumeId={2}, Flags={3}, NextLockTestTime.ToLocalTime={4}",
                          RelationId, RootIndex, MELRADEXEnums.DisplayKeyWithHubId(VolumeId), Flags.ToString(), NextLockTestTime.ToLocalTime)
            .Append(CL)
            .AppendFormat("ClassSize={0:n0}, LockId={1}, JobKey={2}, LockingServiceSID={3}, RuleSetId={4}",
                          ClassSize, LockId.ToString, JobKey.ToString, LockingServiceSID, RuleSetId)
            ' The BlockedUsers line appears only when the array is present.
            If BlockedUsers IsNot Nothing Then
                .Append(CL)
                .AppendFormat("BlockedUsers={0}", MELRADEXCommon.DisplayArray(BlockedUsers, True))
            End If
        End With
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Estimated in-memory size in bytes, which LockList.MoveLockStatus uses to fill size-limited
    ''' blocks. It is computed from the fields, not measured from serialized output. The fixed part
    ''' is 128 bytes.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim rval As Integer = 16
            rval += 8 'LockStartTime
            rval += 48 'LockId
            rval += 8  'NextLockTestTime
            rval += 48   'JobKey
            ' Each string counts two bytes per character plus a terminator. Len of Nothing is 0,
            ' so a missing string still adds 2. Example: FileName "abc" adds 8.
            rval += (Len(LockingServiceSID) + 1) << 1
            rval += (Len(ComputerName) + 1) << 1
            rval += (Len(Folder) + 1) << 1
            rval += (Len(FileName) + 1) << 1
            rval += (Len(LockOwner) + 1) << 1
            If BlockedUsers IsNot Nothing Then
                ' Eight bytes per array slot, plus each string's own size in the loop below.
                rval += 8 * BlockedUsers.Length
                For i As Integer = 0 To UBound(BlockedUsers)
                    rval += (Len(BlockedUsers(i)) + 1) << 1
                Next
            End If
            Return rval
        End Get
    End Property
End Class
