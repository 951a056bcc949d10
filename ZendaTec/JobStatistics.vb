''' <summary>
''' Holds a snapshot of a job's counters as a DataContract with 28 ordered members. Members 1–4 are
''' Int64 byte and journal counts; members 5–28 are Int32 counts of files, folders, scans,
''' exceptions, warnings, locks, queued work and alerts. Every field is a value type, so Clone's
''' MemberwiseClone gives a fully independent copy: a caller can take a snapshot while the original
''' keeps changing. ToString lists every counter across seven lines, using n0 grouping for the
''' current culture. ClassSize is always 128 (24×4 + 4×8), whatever the values are.
''' </summary>
<Runtime.Serialization.DataContractAttribute()> Public Class JobStatistics

    '1 Int64 BytesTransmitted
    Private _BytesTransmitted As System.Int64
    <Runtime.Serialization.DataMember(Order:=1)> _
    Public Property BytesTransmitted As System.Int64
        Get
            Return _BytesTransmitted
        End Get
        Set(value As System.Int64)
            _BytesTransmitted = value
        End Set
    End Property
    '2 Int64 BytesCopied
    Private _BytesCopied As System.Int64
    <Runtime.Serialization.DataMember(Order:=2)> _
    Public Property BytesCopied As System.Int64
        Get
            Return _BytesCopied
        End Get
        Set(value As System.Int64)
            _BytesCopied = value
        End Set
    End Property
    '3 Int64 JournalItemsProcessed
    Private _JournalItemsProcessed As System.Int64
    <Runtime.Serialization.DataMember(Order:=3)> _
    Public Property JournalItemsProcessed As System.Int64
        Get
            Return _JournalItemsProcessed
        End Get
        Set(value As System.Int64)
            _JournalItemsProcessed = value
        End Set
    End Property
    '4 Int64 JournalItemsSkipped
    Private _JournalItemsSkipped As System.Int64
    <Runtime.Serialization.DataMember(Order:=4)> _
    Public Property JournalItemsSkipped As System.Int64
        Get
            Return _JournalItemsSkipped
        End Get
        Set(value As System.Int64)
            _JournalItemsSkipped = value
        End Set
    End Property
    '5 Int32 FilesScanned
    Private _FilesScanned As System.Int32
    <Runtime.Serialization.DataMember(Order:=5)> _
    Public Property FilesScanned As System.Int32
        Get
            Return _FilesScanned
        End Get
        Set(value As System.Int32)
            _FilesScanned = value
        End Set
    End Property
    '6 Int32 FilesAdded
    Private _FilesAdded As System.Int32
    <Runtime.Serialization.DataMember(Order:=6)> _
    Public Property FilesAdded As System.Int32
        Get
            Return _FilesAdded
        End Get
        Set(value As System.Int32)
            _FilesAdded = value
        End Set
    End Property
    '7 Int32 FilesReplaced
    Private _FilesReplaced As System.Int32
    <Runtime.Serialization.DataMember(Order:=7)> _
    Public Property FilesReplaced As System.Int32
        Get
            Return _FilesReplaced
        End Get
        Set(value As System.Int32)
            _FilesReplaced = value
        End Set
    End Property
    '8 Int32 FilesDeleted
    Private _FilesDeleted As System.Int32
    <Runtime.Serialization.DataMember(Order:=8)> _
    Public Property FilesDeleted As System.Int32
        Get
            Return _FilesDeleted
        End Get
        Set(value As System.Int32)
            _FilesDeleted = value
        End Set
    End Property
    '9 Int32 FilesAltered
    Private _FilesAltered As System.Int32
    <Runtime.Serialization.DataMember(Order:=9)> _
    Public Property FilesAltered As System.Int32
        Get
            Return _FilesAltered
        End Get
        Set(value As System.Int32)
            _FilesAltered = value
        End Set
    End Property
    '10 Int32 FoldersScanned
    Private _FoldersScanned As System.Int32
    <Runtime.Serialization.DataMember(Order:=10)> _
    Public Property FoldersScanned As System.Int32
        Get
            Return _FoldersScanned
        End Get
        Set(value As System.Int32)
            _FoldersScanned = value
        End Set
    End Property
    '11 Int32 FoldersAdded
    Private _FoldersAdded As System.Int32
    <Runtime.Serialization.DataMember(Order:=11)> _
    Public Property FoldersAdded As System.Int32
        Get
            Return _FoldersAdded
        End Get
        Set(value As System.Int32)
            _FoldersAdded = value
        End Set
    End Property
    '12 Int32 FoldersDeleted
    Private _FoldersDeleted As System.Int32
    <Runtime.Serialization.DataMember(Order:=12)> _
    Public Property FoldersDeleted As System.Int32
        Get
            Return _FoldersDeleted
        End Get
        Set(value As System.Int32)
            _FoldersDeleted = value
        End Set
    End Property
    '13 Int32 FoldersAltered
    Private _FoldersAltered As System.Int32
    <Runtime.Serialization.DataMember(Order:=13)> _
    Public Property FoldersAltered As System.Int32
        Get
            Return _FoldersAltered
        End Get
        Set(value As System.Int32)
            _FoldersAltered = value
        End Set
    End Property
    '14 Int32 NumExceptions
    Private _NumExceptions As System.Int32
    <Runtime.Serialization.DataMember(Order:=14)> _
    Public Property NumExceptions As System.Int32
        Get
            Return _NumExceptions
        End Get
        Set(value As System.Int32)
            _NumExceptions = value
        End Set
    End Property
    '15 Int32 NumWarnings
    Private _NumWarnings As System.Int32
    <Runtime.Serialization.DataMember(Order:=15)> _
    Public Property NumWarnings As System.Int32
        Get
            Return _NumWarnings
        End Get
        Set(value As System.Int32)
            _NumWarnings = value
        End Set
    End Property
    '16 Int32 FolderRootScans
    Private _FolderRootScans As System.Int32
    <Runtime.Serialization.DataMember(Order:=16)> _
    Public Property FolderRootScans As System.Int32
        Get
            Return _FolderRootScans
        End Get
        Set(value As System.Int32)
            _FolderRootScans = value
        End Set
    End Property
    '17 Int32 FolderAndSubScans
    Private _FolderAndSubScans As System.Int32
    <Runtime.Serialization.DataMember(Order:=17)> _
    Public Property FolderAndSubScans As System.Int32
        Get
            Return _FolderAndSubScans
        End Get
        Set(value As System.Int32)
            _FolderAndSubScans = value
        End Set
    End Property
    '18 Int32 FolderSingleScans
    Private _FolderSingleScans As System.Int32
    <Runtime.Serialization.DataMember(Order:=18)> _
    Public Property FolderSingleScans As System.Int32
        Get
            Return _FolderSingleScans
        End Get
        Set(value As System.Int32)
            _FolderSingleScans = value
        End Set
    End Property
    '19 Int32 NumLocks
    Private _NumLocks As System.Int32
    <Runtime.Serialization.DataMember(Order:=19)> _
    Public Property NumLocks As System.Int32
        Get
            Return _NumLocks
        End Get
        Set(value As System.Int32)
            _NumLocks = value
        End Set
    End Property
    '20 Int32 NumActiveTasks
    Private _NumActiveTasks As System.Int32
    <Runtime.Serialization.DataMember(Order:=20)> _
    Public Property NumActiveTasks As System.Int32
        Get
            Return _NumActiveTasks
        End Get
        Set(value As System.Int32)
            _NumActiveTasks = value
        End Set
    End Property
    '21 Int32 NumQueuedTasks
    Private _NumQueuedTasks As System.Int32
    <Runtime.Serialization.DataMember(Order:=21)> _
    Public Property NumQueuedTasks As System.Int32
        Get
            Return _NumQueuedTasks
        End Get
        Set(value As System.Int32)
            _NumQueuedTasks = value
        End Set
    End Property
    '22 Int32 NumQueuedForRetry
    Private _NumQueuedForRetry As System.Int32
    <Runtime.Serialization.DataMember(Order:=22)> _
    Public Property NumQueuedForRetry As System.Int32
        Get
            Return _NumQueuedForRetry
        End Get
        Set(value As System.Int32)
            _NumQueuedForRetry = value
        End Set
    End Property
    '23 Int32 QueuedFolderScans
    Private _QueuedFolderScans As System.Int32
    <Runtime.Serialization.DataMember(Order:=23)> _
    Public Property QueuedFolderScans As System.Int32
        Get
            Return _QueuedFolderScans
        End Get
        Set(value As System.Int32)
            _QueuedFolderScans = value
        End Set
    End Property
    '24 Int32 QueuedJrnlEvents
    Private _QueuedJrnlEvents As System.Int32
    <Runtime.Serialization.DataMember(Order:=24)> _
    Public Property QueuedJrnlEvents As System.Int32
        Get
            Return _QueuedJrnlEvents
        End Get
        Set(value As System.Int32)
            _QueuedJrnlEvents = value
        End Set
    End Property
    '25 Int32 QueuedFolderItems
    Private _QueuedFolderItems As System.Int32
    <Runtime.Serialization.DataMember(Order:=25)> _
    Public Property QueuedFolderItems As System.Int32
        Get
            Return _QueuedFolderItems
        End Get
        Set(value As System.Int32)
            _QueuedFolderItems = value
        End Set
    End Property
    '26 Int32 NumAlerts
    Private _NumAlerts As System.Int32
    <Runtime.Serialization.DataMember(Order:=26)> _
    Public Property NumAlerts As System.Int32
        Get
            Return _NumAlerts
        End Get
        Set(value As System.Int32)
            _NumAlerts = value
        End Set
    End Property
    '27 Int32 NumResolvedAlerts
    Private _NumResolvedAlerts As System.Int32
    <Runtime.Serialization.DataMember(Order:=27)> _
    Public Property NumResolvedAlerts As System.Int32
        Get
            Return _NumResolvedAlerts
        End Get
        Set(value As System.Int32)
            _NumResolvedAlerts = value
        End Set
    End Property
    '28 Int32 TotalAlerts
    Private _TotalAlerts As System.Int32
    <Runtime.Serialization.DataMember(Order:=28)> _
    Public Property TotalAlerts As System.Int32
        Get
            Return _TotalAlerts
        End Get
        Set(value As System.Int32)
            _TotalAlerts = value
        End Set
    End Property

    Public Function Clone() As JobStatistics
        Dim RetVal As JobStatistics
        RetVal = DirectCast(Me.MemberwiseClone(), JobStatistics)
        Return RetVal
    End Function

    Public Overrides Function ToString() As String
        Dim SB As New System.Text.StringBuilder(1024)
        With SB
            .Append("JobStatistics ")
            .AppendFormat("BytesTransmitted={0:n0}, BytesCopied={1:n0}, JournalItemsProcessed={2:n0}, JournalItemsSkipped={3:n0}", BytesTransmitted, BytesCopied, JournalItemsProcessed, JournalItemsSkipped)
            .Append(vbCrLf)
            .AppendFormat("FilesScanned={0:n0}, FilesAdded={1:n0}, FilesReplaced={2:n0}, FilesDeleted={3:n0}, FilesAltered={4:n0}", FilesScanned, FilesAdded, FilesReplaced, FilesDeleted, FilesAltered)
            .Append(vbCrLf)
            .AppendFormat("FoldersScanned={0:n0}, FoldersAdded={1:n0}, FoldersDeleted={2:n0}, FoldersAltered={3:n0}", FoldersScanned, FoldersAdded, FoldersDeleted, FoldersAltered)
            .Append(vbCrLf)
            .AppendFormat("NumExceptions={0:n0}, NumWarnings={1:n0}", Me.NumExceptions, Me.NumWarnings)
            .AppendFormat(", NumAlerts={0:n0}, NumResolvedAlerts={1:n0}, TotalAlerts={2:n0}", Me.NumAlerts, Me.NumResolvedAlerts, Me.TotalAlerts)
            .Append(vbCrLf)
            .AppendFormat("FolderRootScans={0:n0}, FolderAndSubScans={1:n0}, FolderSingleScans={2:n0}", Me.FolderRootScans, Me.FolderAndSubScans, Me.FolderSingleScans)
            .Append(vbCrLf)
            .AppendFormat("NumLocks={0:n0}, NumActiveTasks={1:n0}, NumQueuedTasks={2:n0}, NumQueuedForRetry={3:n0}", NumLocks, NumActiveTasks, NumQueuedTasks, NumQueuedForRetry)
            .Append(vbCrLf)
            .AppendFormat("QueuedFolderScans={0:n0}, QueuedJrnlEvents={1:n0}, QueuedFolderItems={2:n0}", Me.QueuedFolderScans, Me.QueuedJrnlEvents, Me.QueuedFolderItems)
            .AppendFormat(", ClassSize={0:n0}", Me.ClassSize)
        End With
        Return SB.ToString()
    End Function
    Public ReadOnly Property ClassSize() As Integer
        Get
            Dim Size As Integer = 96  '24 4-Byte fields = 24 * 4 = 96. 
            Size += 32                '4 8-Byte fields = 4 * 8 = 32.
            Return Size
        End Get
    End Property
End Class
