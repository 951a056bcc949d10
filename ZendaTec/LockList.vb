' Holds a batch of lock records passed between services, tagged with job and service keys, a block
' number and flags. MoveLockStatus splits a long lock list into size-limited blocks. Each call
' fills a target LockList from the front of this list and removes what it moved, so repeated calls
' hand the list out piece by piece until EndOfCompleteList comes back set.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Channels

<DataContract()> Public Class LockList
    <DataMember(Order:=1)> Public Property ComServiceId As Guid
    <DataMember(Order:=2)> Public Property JobKey As Guid
    <DataMember(Order:=3)> Public Property TimeStamp As Date = New Date(1900, 1, 1)
    <DataMember(Order:=4)> Public Property Flags As LockList_Flags
    <DataMember(Order:=5)> Public Property Locks As List(Of LockStatus) = New List(Of LockStatus)
    <DataMember(Order:=6)> Public Property ViaServiceBus As Boolean
    <DataMember(Order:=7)> Public Property BlockNumber As Long
    <DataMember(Order:=8)> Public Property ClientVersion As Integer

    ''' <summary>
    ''' Moves the leading locks whose summed ClassSize fits in MaxBytes. For example, sizes 100, 200
    ''' and 300 with MaxBytes 350 move the first two (50 bytes left), stop at the third, clear
    ''' EndOfCompleteList and leave only the 300-byte lock here.
    ''' </summary>
    Public Sub MoveLockStatus(LockList As LockList, MaxBytes As Integer)
        ' The target's old locks are discarded but its other flags are kept. It counts as the last
        ' block unless a lock fails to fit.
        LockList.Locks.Clear()
        LockList.Flags = LockList.Flags Or LockList_Flags.EndOfCompleteList
        If Locks.Count <> 0 Then
            LockList.Locks.Capacity = Locks.Count
            Dim i As Integer
            For i = 0 To Locks.Count - 1
                Dim Size As Integer = Locks(i).ClassSize
                If Size > MaxBytes Then
                    Exit For
                End If
                LockList.Locks.Add(Locks(i))
                MaxBytes -= Size
            Next
            ' After Exit For, i is the index of the first lock that did not fit. After a full pass
            ' it equals Count, so every lock moved.
            If i >= Locks.Count Then
                Locks.Clear()
                Return
            End If
            LockList.Flags = LockList.Flags And Not LockList_Flags.EndOfCompleteList
            Locks.RemoveRange(0, i)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Const CL = vbCrLf
        Dim rval As String
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(4096)
        sb.Append(String.Format("LockList JobKey={0}, TimeStamp={1}" & vbCrLf & _
                  "Flags={2}, ComServiceId={3}, ViaServiceBus={4}, BlockNumber={5:n0}, ClientVersion=0x{6:x}",
                  JobKey.ToString, TimeStamp, Flags.ToString, ComServiceId.ToString, ViaServiceBus, BlockNumber, ClientVersion))
        If Locks IsNot Nothing Then
            For i As Integer = 0 To Locks.Count - 1
                sb.Append(CL)
                sb.Append(CL)
                sb.Append(Locks(i).ToString)
            Next
        End If
        rval = sb.ToString()
        Return rval
    End Function


    <Flags()> Public Enum LockList_Flags
        None = 0
        ReturnLockList = 1  'If set return list of locks from MELRADEXFileIOService; otherwise return nothing
        LocksFromService = 2     'If set returned locks are from MELRADEXFileIOService. Otherwise locks are from SPICOMService
        StartOfCompleteList = 4     '=0=Intermediate block, 1=First block
        EndOfCompleteList = 8   '=0=Intermediate block, 1=Last block
    End Enum
End Class
