' Carries the record of one finished action between a source and a destination as a data contract:
' root path, volume, parent folder and file IDs on each side, byte counts, timing, event severity
' and category, and a message. All state is in public auto-properties with no validation, so
' callers fill them directly and the serializer writes them in the order given by each DataMember.
' ToString turns the record into multi-line log text, passing both volume IDs through
' MELRADEXEnums.DisplayKeyWithHubId. ClassSize adds up a size estimate from fixed amounts plus the
' length of the two strings.
Imports System.Runtime.Serialization
Imports System.Text
Imports PelneVex
Imports PelneVex.MFTEnums
Imports DorleTra.MELRADEXCommon

<DataContract()>
Public Class MFTCompletedAction
    ''' <summary>
    ''' The Order values fix each member's position in the serialized contract, so renumbering,
    ''' renaming or removing a member changes what the other side reads.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property SourceRootPathId As Guid
    <DataMember(Order:=2)>
    Public Property DestRootPathId As Guid
    <DataMember(Order:=3)>
    Public Property SourceVolumeId As Long
    <DataMember(Order:=4)>
    Public Property DestVolumeId As Long
    <DataMember(Order:=5)>
    Public Property SourceFileId As Long
    <DataMember(Order:=6)>
    Public Property DestFileId As Long
    <DataMember(Order:=7)>
    Public Property SubfolderPath As String
    <DataMember(Order:=8)>
    Public Property CompletedActionFlags As Integer
    <DataMember(Order:=9)>
    Public Property BytesTransmitted As Long
    <DataMember(Order:=10)>
    Public Property LogicalBytesCopied As Long
    <DataMember(Order:=11)>
    Public Property DataBytesCopied As Long
    <DataMember(Order:=12)>
    Public Property CompletionTime As DateTime
    <DataMember(Order:=13)>
    Public Property LastAction As PelneVex.MFTEnums.QueuedAction_ActionCodes
    <DataMember(Order:=14)>
    Public Property EventSeverity As EventSeverity
    <DataMember(Order:=15)>
    Public Property EventCategory As EventCategory
    <DataMember(Order:=16)>
    Public Property Duration As Double
    <DataMember(Order:=17)>
    Public Property Message As String
    <DataMember(Order:=18)>
    Public Property AlertId As Guid
    <DataMember(Order:=19)>
    Public Property RecordNumber As Integer
    <DataMember(Order:=20)>
    Public Property RuleSetId As Guid
    <DataMember(Order:=21)>
    Public Property SourceParentFolderId As Long
    <DataMember(Order:=22)>
    Public Property DestParentFolderId As Long

    ''' <summary>
    ''' Six lines are built, grouped as source, destination, path, byte counts, action and timing,
    ''' then the message. The n0 format adds group separators for the current culture, so 1234567
    ''' prints as "1,234,567".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        sb.AppendFormat("MFTCompletedAction SourceRootPathId={0}", SourceRootPathId)
        sb.AppendFormat(", SourceVolumeId={0}", MELRADEXEnums.DisplayKeyWithHubId(SourceVolumeId))
        sb.AppendFormat(", SourceParentFolderId={0:n0}", SourceParentFolderId)
        sb.AppendFormat(", SourceFileId={0:n0}", SourceFileId)
        sb.AppendFormat(", RecordNumber={0:n0}", RecordNumber)
        sb.AppendFormat(", AlertId={0}", AlertId)
        sb.Append(vbCrLf)

        sb.AppendFormat("DestRootPathId={0}", DestRootPathId)
        sb.AppendFormat(", DestVolumeId={0}", MELRADEXEnums.DisplayKeyWithHubId(DestVolumeId))
        sb.AppendFormat(", DestParentFolderId={0:n0}", DestParentFolderId)
        sb.AppendFormat(", DestFileId={0:n0}", DestFileId)
        ' The flags print in hex, so a value of 26 shows as 0x1a.
        sb.AppendFormat(", CompletedActionFlags=0x{0:x}", CompletedActionFlags)
        sb.Append(vbCrLf)

        sb.AppendFormat("SubfolderPath={0}", SubfolderPath)
        sb.AppendFormat(", RuleSetId={0}", RuleSetId)
        sb.Append(vbCrLf)

        sb.AppendFormat("BytesTransmitted={0:n0}", BytesTransmitted)
        sb.AppendFormat(", LogicalBytesCopied={0:n0}", LogicalBytesCopied)
        sb.AppendFormat(", DataBytesCopied={0:n0}", DataBytesCopied)
        sb.Append(vbCrLf)

        sb.AppendFormat("LastAction={0}", LastAction)
        sb.AppendFormat(", EventSeverity={0}", EventSeverity)
        sb.AppendFormat(", EventCategory={0}", EventCategory)
        ' A Duration of 90.5 prints as 00:01:30.5000000.
        sb.AppendFormat(", Duration={0}", TimeSpan.FromSeconds(Duration))
        ' ToLocalTime treats a DateTime whose Kind is Unspecified as UTC, so the printed time
        ' shifts by the local offset.
        sb.AppendFormat(", CompletionTime.ToLocalTime={0}", CompletionTime.ToLocalTime)
        sb.Append(vbCrLf)

        sb.AppendFormat("Message={0}", Message)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' The estimate grows with the two strings at two bytes per character plus one extra character
    ''' each. For a SubfolderPath of "abc", (3 + 1) * 2 adds 8. Len returns 0 for Nothing, so a
    ''' missing string still adds 2.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim lclSize As Integer = 20

            lclSize += 16   'Guid
            lclSize += 56   '7 longs
            lclSize += 8    'Datetime
            lclSize += 80
            lclSize += (Len(SubfolderPath) + 1) * 2
            lclSize += (Len(Message) + 1) * 2
            Return lclSize
        End Get
    End Property

    Public Sub New()

    End Sub

End Class
