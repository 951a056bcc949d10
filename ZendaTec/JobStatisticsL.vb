' Holds a serializable set of job counters: bytes moved, journal items, item operations, queue
' depths, exceptions, locks, actions and alerts. DataContract serialization writes the members in
' the order fixed by their Order values 1 to 27. Clone returns a memberwise copy, and because
' every member is a Long or Integer, the copy shares nothing with the original. ToString prints
' all 27 counters over several lines and ends with ClassSize, a fixed size estimate.
Imports System.Runtime.Serialization
Imports PelneVex
Imports DorleTra

<DataContract()>
Public Class JobStatisticsL

    ''' <summary>
    ''' The Order values set the element sequence on the wire, so renumbering or reusing one changes
    ''' the layout a reader on the other side expects.
    ''' </summary>
    <DataMember(Order:=1)> Public Property BytesTransmitted As Long
    <DataMember(Order:=2)> Public Property BytesCopied As Long
    <DataMember(Order:=3)> Public Property JournalItemsProcessed As Long
    <DataMember(Order:=4)> Public Property JournalItemsSkipped As Long
    <DataMember(Order:=5)> Public Property ItemsScanned As Long
    <DataMember(Order:=6)> Public Property ItemsAdded As Long
    <DataMember(Order:=7)> Public Property ItemsReplaced As Long
    <DataMember(Order:=8)> Public Property ItemsDeleted As Long
    <DataMember(Order:=9)> Public Property ItemsAltered As Long
    ''' <summary>
    ''' Orders 18 through 26 are Integer rather than Long, and Order 27 goes back to Long.
    ''' </summary>
    <DataMember(Order:=10)> Public Property QueuedCopies As Long
    <DataMember(Order:=11)> Public Property QueuedDeletes As Long
    <DataMember(Order:=12)> Public Property QueuedAlters As Long
    <DataMember(Order:=13)> Public Property QueuedDestBytes As Long
    <DataMember(Order:=14)> Public Property QueuedFolderScans As Long
    <DataMember(Order:=15)> Public Property QueuedFileStateScans As Long
    <DataMember(Order:=16)> Public Property FileStateCompares As Long
    <DataMember(Order:=17)> Public Property FoldersScanned As Long
    <DataMember(Order:=18)> Public Property NumExceptions As Integer
    <DataMember(Order:=19)> Public Property NumWarnings As Integer
    <DataMember(Order:=20)> Public Property NumLocks As Integer
    <DataMember(Order:=21)> Public Property NumActiveActions As Integer
    <DataMember(Order:=22)> Public Property NumPendingActions As Integer
    <DataMember(Order:=23)> Public Property QueuedRetries As Integer
    <DataMember(Order:=24)> Public Property NumUnresolvedAlerts As Integer
    <DataMember(Order:=25)> Public Property NumResolvedAlerts As Integer
    <DataMember(Order:=26)> Public Property TotalUnresolvedAlerts As Integer
    <DataMember(Order:=27)> Public Property NumFileStateFolderScans As Long

    Public Function Clone() As JobStatisticsL
        Dim S As JobStatisticsL

        ' MemberwiseClone copies each field, and all of them are value types, so later changes to
        ' S never show up in Me.
        S = CType(MemberwiseClone(), JobStatisticsL)
        Return S
    End Function

    Public Overrides Function ToString() As String
        Dim MySB As Text.StringBuilder

        ' 1024 is only the starting capacity, and the builder grows if the report is longer.
        MySB = New Text.StringBuilder(1024)

        With MySB
            .Append("JobStatisticsL ")
            ' The n0 format adds group separators and no decimals using the current culture, so
            ' 1234567 prints as 1,234,567 under en-US.
            .AppendFormat("BytesTransmitted={0:n0}, BytesCopied={1:n0}, JournalItemsProcessed={2:n0}, JournalItemsSkipped={3:n0}", BytesTransmitted, BytesCopied, JournalItemsProcessed, JournalItemsSkipped)
            ' vbCrLf separates report lines, and no line break follows the last line.
            .Append(vbCrLf)

            .AppendFormat("ItemsScanned={0:n0}, ItemsAdded={1:n0}, ItemsReplaced={2:n0}, ItemsDeleted={3:n0}, itemsAltered={4:n0}", ItemsScanned, ItemsAdded, ItemsReplaced, ItemsDeleted, ItemsAltered)
            .Append(vbCrLf)

            .AppendFormat("NumExceptions={0:n0}, NumWarnings={1:n0}", NumExceptions, NumWarnings)
            .AppendFormat(", FoldersScanned={0:n0}", FoldersScanned)
            .AppendFormat(", NumFileStateFolderScans={0:n0}", NumFileStateFolderScans)
            .Append(vbCrLf)

            .AppendFormat("NumUnresolvedAlerts={0:n0}, NumResolvedAlerts={1:n0}, TotalUnresolvedAlerts={2:n0}", NumUnresolvedAlerts, NumResolvedAlerts, TotalUnresolvedAlerts)
            .Append(vbCrLf)

            .AppendFormat("QueuedCopies={0:n0}, QueuedDeletes={1:n0}, QueuedAlters={2:n0}", QueuedCopies, QueuedDeletes, QueuedAlters)
            .AppendFormat(", QueuedDestBytes={0:n0}", QueuedDestBytes)
            .Append(vbCrLf)

            .AppendFormat("QueuedFolderScans={0:n0}", QueuedFolderScans)
            .AppendFormat(", QueuedFileStateScans={0:n0}", QueuedFileStateScans)
            .AppendFormat(", QueuedRetries={0:n0}", QueuedRetries)
            .Append(vbCrLf)

            .AppendFormat("FileStateCompares={0:n0}", FileStateCompares)
            .AppendFormat(", NumLocks={0:n0}, NumActiveActions={1:n0}", NumLocks, NumActiveActions)
            .AppendFormat(", NumPendingActions={0:n0}", NumPendingActions)
            ' ClassSize is appended last so the size estimate closes the report.
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
        End With

        Return MySB.ToString
    End Function

    Public ReadOnly Property ClassSize As Integer
        Get
            ' The constants add up to 44 + 104 = 148, and no instance value is read, so every
            ' object reports 148 whatever its counters hold.
            Const kOverhead As Integer = 44
            Const kDates As Integer = 0
            Const kLongs As Integer = 104
            Const kIntegers As Integer = 0
            Const kDoubles As Integer = 0

            With Me
                Return kOverhead + kDates + kLongs + kIntegers + kDoubles
            End With
        End Get
    End Property

End Class
