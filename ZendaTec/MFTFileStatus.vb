' Holds the state of one managed file: its ids, file metadata, requested action, submission flags
' and a dictionary of queued actions. The DataContract attributes let the whole object serialize,
' queued actions included, in ascending member Order. Clone gives a copy whose queued-action
' dictionary and entries are separate from the original's. ClassSize sums a size estimate, and
' ToString builds a multi-line diagnostic dump.
Imports System.Runtime.Serialization
Imports PelneVex.MFTEnums
Imports System.IO
Imports System.Text

''' <summary>
''' The in-memory (and disk) images
''' of files being managed in the
''' Master File Table (MFT)
''' </summary>
<DataContract>
Public Class MFTFileStatus

    ''' <summary>
    ''' Clone this item
    ''' </summary>
    Public Function Clone() As MFTFileStatus
        ' MemberwiseClone copies every property shallowly, so without the block below the copy
        ' would share the original's ActionsQueued dictionary.
        Clone = MemberwiseClone()
        With Clone
            If ActionsQueued IsNot Nothing Then
                .ActionsQueued = New Dictionary(Of Byte, MFTActionsQueued)
                For Each _mftaq As MFTActionsQueued In ActionsQueued.Values
                    ' Each entry is cloned through its own Clone and re-keyed by its Priority
                    ' rather than its original key; if two entries share a Priority,
                    ' Dictionary.Add throws ArgumentException.
                    .ActionsQueued.Add(_mftaq.Priority, _mftaq.Clone)
                Next
            End If
        End With
    End Function

    Public Overrides Function ToString() As String
        ' The capacity of 2048 only presizes the buffer; longer output still grows it.
        With New StringBuilder(2048)
            .AppendFormat("MFTFileStatus VolumeId={0}", PelneVex.MELRADEXEnums.DisplayKeyWithHubId(VolumeId))
            .AppendFormat(", ParentFolderId={0:n0}", ParentFolderId)
            .AppendFormat(", FileId={0:n0}", FileId)
            .AppendFormat(", FileInstanceId={0:n0}", FileInstanceId)
            .AppendFormat(", RootPathId={0}", RootPathId)
            'File data...
            .Append(ControlChars.NewLine)
            ' Each continuation line starts with a newline plus 14 spaces, so its fields line up
            ' under the first line.
            .Append("              ")
            .AppendFormat("FileName={0}", FileName)
            .AppendFormat(", FileSize={0:n0}", FileSize)
            .AppendFormat(", ModificationDate={0}", ModificationDate)
            .AppendFormat(", FileCreationDate={0}", FileCreationDate)
            .Append(ControlChars.NewLine)
            .Append("              ")
            .AppendFormat("SubfolderPath={0}", SubfolderPath)
            .Append(ControlChars.NewLine)
            .Append("              ")
            .AppendFormat("Attributes={0}", Attributes)
            .AppendFormat(", ArchiveNumber={0:n0}", ArchiveNumber)
            .AppendFormat(", RecordNumber={0:n0}", RecordNumber)
            'Actions on file...
            .Append(ControlChars.NewLine)
            .Append("              ")
            .AppendFormat("ActionCode={0}", ActionCode)
            .AppendFormat(", Priority={0}", Priority)
            .AppendFormat(", IsBusy={0}", IsBusy)
            .AppendFormat(", IsSource={0}", IsSource)
            .AppendFormat(", UnresolvedAlerts={0:n0}", UnresolvedAlerts)
            'Submission status of file...
            .Append(ControlChars.NewLine)
            .Append("              ")
            .AppendFormat("ActionReqTime={0}", ActionReqTime)
            .AppendFormat(", FileStateFlags={0}", FileStateFlags)
            .AppendFormat(", Flags={0}", Flags)
            If ActionsQueued IsNot Nothing Then
                ' This extra newline leaves a blank line before the queued actions, each of which
                ' then gets its own line in dictionary enumeration order.
                .Append(ControlChars.NewLine)
                For Each _mftaq As MFTActionsQueued In ActionsQueued.Values
                    .Append(ControlChars.NewLine)
                    .Append(_mftaq.ToString)
                Next
            End If
            Return .ToString
        End With
    End Function

    Public ReadOnly Property ClassSize As Integer
        Get
            ' The fixed terms add up to 152. Each string then adds (length + 1) * 2 through the
            ' left shift, so a FileName of "abc" adds 8. A Nothing string adds 2, because Len
            ' returns 0 for Nothing.
            ClassSize = 32
            ClassSize += 8
            ClassSize += 40
            ClassSize += 32
            ClassSize += 24
            ClassSize += 16
            ClassSize += (Len(FileName) + 1) << 1
            ClassSize += (Len(SubfolderPath) + 1) << 1

            If ActionsQueued IsNot Nothing Then
                For Each _mftaq As MFTActionsQueued In ActionsQueued.Values
                    ' Each queued action adds its own ClassSize, so the total grows with the
                    ' number of entries.
                    ClassSize += _mftaq.ClassSize
                Next
            End If
        End Get
    End Property

    <Flags>
    Public Enum MFTFileStatus_Flags
        ''' <summary>
        ''' None is the only defined member, so Flags reads as None unless other bit values are cast
        ''' in.
        ''' </summary>
        None = 0
    End Enum

    ''' <summary>
    ''' DataMember Order sets the serialized sequence of members 1 to 22; renumbering an existing
    ''' member changes the serialized layout.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property VolumeId As Long

    <DataMember(Order:=2)>
    Public Property ParentFolderId As Long

    <DataMember(Order:=3)>
    Public Property FileId As Long

    <DataMember(Order:=4)>
    Public Property FileInstanceId As Long

    <DataMember(Order:=5)>
    Public Property FileSize As Long

    <DataMember(Order:=6)>
    Public Property FileName As String

    <DataMember(Order:=7)>
    Public Property ModificationDate As Date

    <DataMember(Order:=8)>
    Public Property FileCreationDate As Date

    <DataMember(Order:=9)>
    Public Property Attributes As FileAttributes

    <DataMember(Order:=10)>
    Public Property ArchiveNumber As Integer

    <DataMember(Order:=11)>
    Public Property ActionCode As Byte
    <DataMember(Order:=12)>
    Public Property Priority As Byte

    <DataMember(Order:=13)>
    Public Property IsBusy As Boolean

    <DataMember(Order:=14)>
    Public Property IsSource As Boolean

    <DataMember(Order:=15)>
    Public Property ActionReqTime As Date

    <DataMember(Order:=16)>
    Public Property Flags As MFTFileStatus_Flags

    <DataMember(Order:=17)>
    Public Property FileStateFlags As FileState_Flags

    <DataMember(Order:=18)>
    Public Property RootPathId As Guid

    <DataMember(Order:=19)>
    Public Property SubfolderPath As String

    <DataMember(Order:=20)>
    Public Property RecordNumber As Integer


    ''' <summary>
    ''' Clone rebuilds this dictionary keyed by each entry's Priority, so each key is expected to
    ''' match its entry's Priority.
    ''' </summary>
    <DataMember(Order:=21)>
    Public Property ActionsQueued As Dictionary(Of Byte, MFTActionsQueued)

    <DataMember(Order:=22)>
    Public Property UnresolvedAlerts As Integer

End Class
