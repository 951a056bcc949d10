' Defines serializable messages that report status for servers, subfolders and volumes, and
' describe file-monitor events. Each class pairs its data-contract members with the same three
' helpers: ToString builds multi-line diagnostic text, ClassSize estimates the footprint in bytes,
' and Clone makes a copy. The status classes nest MFTActionsQueued entries, and their ToString,
' ClassSize and Clone walk those entries and hand each one to the entry's own method.
' MonitorEvent's Clone instead points a copied event at a different relation, root, subfolder and
' rule.
Imports System.Runtime.Serialization
Imports DorleTra
Imports DorleTra.MELRADEXCommonTools
Imports PelneVex
Imports PelneVex.MELRADEXEnums
Imports PelneVex.WinAPIs
Imports System.Text

''' <summary>
''' Order values set the serialized sequence of members, so changing them changes the order that any
''' peer reading this contract sees.
''' </summary>
<DataContract()> _
Public Class MFTServerStatus

    ''' <summary>
    ''' These are combinable bits, so Flags can hold, for example, Online Or HasRootPaths = 9, which
    ''' ToString shows as "Online, HasRootPaths".
    ''' </summary>
    <Flags()> _
    Public Enum MFTServerStatus_Flags
        None = 0
        Online = 1
        ServerEnabled = 2
        ServerBlockFileActions = 4
        HasRootPaths = 8
    End Enum

    <DataMember(Order:=1)> Public Property AgentName As String
    <DataMember(Order:=2)> Public Property ServerName As String
    ''' <summary>
    ''' Kept as a raw Int32 and read as MFTEnums.Server_Flags only for display in ToString.
    ''' </summary>
    <DataMember(Order:=3)> Public Property ServerFlags As Int32
    <DataMember(Order:=4)> Public Property Flags As MFTServerStatus_Flags
    <DataMember(Order:=5)> Public Property ServerId As Int64
    <DataMember(Order:=6)> Public Property ActionsQueued As Dictionary(Of Byte, MFTActionsQueued)
    <DataMember(Order:=7)> Public Property UnresolvedAlerts As Int32

    ''' <summary>
    ''' Writes names and ids on the first line and the alert count with both flag sets on the
    ''' second, then one line per queued-actions entry in the dictionary's enumeration order.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As New System.Text.StringBuilder(2048)
        s.AppendFormat("MFTServerStatus ServerName={0}", ServerName)
        s.AppendFormat(", ServerId={0}", DisplayKeyWithHubId(ServerId))
        s.AppendFormat(", AgentName={0}", AgentName)
        s.Append(vbNewLine)
        s.AppendFormat("UnresolvedAlerts={0:n0}", UnresolvedAlerts)
        s.AppendFormat(", ServerFlags={0}", CType(ServerFlags, MFTEnums.Server_Flags).ToString)
        s.AppendFormat(", Flags={0}", Flags.ToString)
        If ActionsQueued IsNot Nothing Then
            For Each v In ActionsQueued.Values
                s.Append(vbNewLine)
                s.Append(v.ToString)
            Next
        End If
        Return s.ToString

    End Function

    ''' <summary>
    ''' Estimates the footprint rather than measuring it: 12 for the object, then 32 and 8 for
    ''' scalar members, then two bytes per UTF-16 character plus a terminator for each string. Len
    ''' of Nothing is 0, so a null string still adds 2. Example: AgentName "AB", ServerName Nothing
    ''' and no queue give 12+32+8+6+2 = 60.
    ''' </summary>
    Public ReadOnly Property ClassSize As Int32
        Get
            Dim iRet As Int32 = 12            'Class Base Size + VS Reserved
            iRet += 8 * 4
            iRet += 8
            iRet += (Len(AgentName) + 1) * 2
            iRet += (Len(ServerName) + 1) * 2
            If ActionsQueued IsNot Nothing Then
                For Each v In ActionsQueued.Values
                    iRet += v.ClassSize
                Next
            End If
            Return iRet
        End Get
    End Property

    ''' <summary>
    ''' MemberwiseClone already copies the strings and scalars, so only ActionsQueued is replaced,
    ''' which keeps edits to the copy's queue from reaching the original.
    ''' </summary>
    Public Function Clone() As MFTServerStatus
        Dim aCopy As MFTServerStatus = Me.MemberwiseClone
        With aCopy
            ' The copy gets its own dictionary, even when the original's is empty.
            If ActionsQueued IsNot Nothing Then
                .ActionsQueued = New Dictionary(Of Byte, MFTActionsQueued)
                For Each v In ActionsQueued.Values
                    ' Each copied entry is keyed by its own Priority, not by its original key, and
                    ' two entries with the same Priority make Add throw ArgumentException.
                    .ActionsQueued.Add(v.Priority, v.Clone)
                Next
            End If
        End With
        Return aCopy
    End Function

End Class

<DataContract()> _
Public Class MFTSubfolderStatus

    <Flags()> _
    Public Enum MFTSubfolderStatus_Flags
        None = 0
        IsFolder = 1
    End Enum

    <DataMember(Order:=1)> Public Property RuleSetId As Guid
    <DataMember(Order:=2)> Public Property Subfolder As String
    ''' <summary>
    ''' Computed on the first read and cached in _SubfolderUpper, so later changes to Subfolder are
    ''' not reflected, and a null Subfolder raises NullReferenceException on that first read.
    ''' </summary>
    Public ReadOnly Property SubfolderUpper As String
        Get
            If _SubfolderUpper Is Nothing Then _SubfolderUpper = Subfolder.ToUpperInvariant()
            Return _SubfolderUpper
        End Get
    End Property
    <DataMember(Order:=3)> Public Property [Flags] As MFTSubfolderStatus_Flags
    <DataMember(Order:=4)> Public Property RecordNumber As Int32
    <DataMember(Order:=5)> Public Property ActionsQueued As MFTActionsQueued
    <DataMember(Order:=6)> Public Property UnresolvedAlerts As Int32
    ''' <summary>
    ''' Not a data member, so it is never serialized. A deserialized instance computes it on its
    ''' first read, while Clone carries over any cached value together with Subfolder.
    ''' </summary>
    Private _SubfolderUpper As String

    Public Overrides Function ToString() As String
        Dim s As New System.Text.StringBuilder(2048)
        s.AppendFormat("MFTSubfolderStatus RuleSetId={0}", RuleSetId)
        s.AppendFormat(", Flags={0}", Flags.ToString)
        s.AppendFormat(", UnresolvedAlerts={0:n0}", UnresolvedAlerts)
        s.AppendFormat(", RecordNumber={0:n0}", RecordNumber)
        s.Append(vbNewLine)
        s.AppendFormat("Subfolder={0}", Subfolder)
        If ActionsQueued IsNot Nothing Then
            s.Append(vbNewLine)
            s.Append(ActionsQueued.ToString)
        End If
        Return s.ToString
    End Function

    ''' <summary>
    ''' Adds the 12-byte base, two 16-byte Guid-sized slots and the string. For example, a
    ''' 5-character Subfolder with no queue gives 12+16+16+12 = 56.
    ''' </summary>
    Public ReadOnly Property ClassSize As Int32
        Get
            Dim iRet As Int32 = 12            'Class Base Size + VS Reserved
            iRet += 0                      'Nullable
            iRet += 0                      'Enum32
            iRet += 16                      'Guid
            iRet += 0                      'Enum64
            iRet += 16                     'GUID
            iRet += (Len(Subfolder) + 1) * 2
            If ActionsQueued IsNot Nothing Then iRet += ActionsQueued.ClassSize
            Return iRet
        End Get
    End Property

    Public Function Clone() As MFTSubfolderStatus
        Dim aCopy As MFTSubfolderStatus = Me.MemberwiseClone
        With aCopy
            ' Only the single queued-actions object is copied in depth; the strings, including the
            ' cached upper-case one, are shared, and strings cannot change.
            If ActionsQueued IsNot Nothing Then .ActionsQueued = ActionsQueued.Clone
        End With
        Return aCopy
    End Function

End Class

''' <summary>
''' Volume-level counterpart of MFTServerStatus, with the same queue dictionary plus a volume path,
''' a hub id and agent, server and volume ids.
''' </summary>
<DataContract()> _
Public Class MFTVolStats

    <Flags()> _
    Public Enum MFTVolStats_Flags
        None = 0
        Online = 1
        ServerEnabled = 2
        ServerBlockFileActions = 4
    End Enum

    <DataMember(Order:=1)> Public Property VolumeId As Int64
    <DataMember(Order:=2)> Public Property AgentName As String
    <DataMember(Order:=3)> Public Property ServerName As String
    <DataMember(Order:=4)> Public Property VolumePath As String
    <DataMember(Order:=5)> Public Property PrimaryHubId As Int16
    <DataMember(Order:=6)> Public Property VolumeFlags As Int32
    <DataMember(Order:=7)> Public Property Flags As MFTVolStats_Flags
    <DataMember(Order:=8)> Public Property ActionsQueued As Dictionary(Of Byte, MFTActionsQueued)
    <DataMember(Order:=9)> Public Property ServerId As Int64
    <DataMember(Order:=10)> Public Property AgentId As Int64
    <DataMember(Order:=11)> Public Property UnresolvedAlerts As Int32

    Public Overrides Function ToString() As String
        Dim s As New System.Text.StringBuilder(2048)
        s.AppendFormat("MFTVolStats ServerName={0}", ServerName)
        s.AppendFormat(", VolumePath={0}", VolumePath)
        s.AppendFormat(", AgentName={0}", AgentName)
        s.Append(vbNewLine)
        s.AppendFormat("VolumeId={0}", DisplayKeyWithHubId(VolumeId))
        s.AppendFormat(", PrimaryHubId={0:n0}", PrimaryHubId)
        s.AppendFormat(", ServerId={0}", DisplayKeyWithHubId(ServerId))
        s.AppendFormat(", AgentId={0}", DisplayKeyWithHubId(AgentId))
        s.Append(vbNewLine)
        s.AppendFormat("UnresolvedAlerts={0:n0}", UnresolvedAlerts)
        ' Stored as Int32 and read as MFTEnums.Volume_Flags only for display.
        s.AppendFormat(", VolumeFlags={0}", CType(VolumeFlags, MFTEnums.Volume_Flags).ToString)
        s.AppendFormat(", Flags={0}", Flags.ToString)
        If ActionsQueued IsNot Nothing Then
            For Each v In ActionsQueued.Values
                s.Append(vbNewLine)
                s.Append(v.ToString)
            Next
        End If
        Return s.ToString

    End Function

    ''' <summary>
    ''' With all three strings Nothing and no queue, this yields 16+48+16+2+2+2 = 86.
    ''' </summary>
    Public ReadOnly Property ClassSize As Int32
        Get
            Dim iRet As Int32 = 16            'Class Base Size + VS Reserved
            iRet += 8 * 6
            iRet += 4 * 4
            iRet += (Len(AgentName) + 1) * 2
            iRet += (Len(ServerName) + 1) * 2
            iRet += (Len(VolumePath) + 1) * 2
            If ActionsQueued IsNot Nothing Then
                For Each v In ActionsQueued.Values
                    iRet += v.ClassSize
                Next
            End If
            Return iRet
        End Get
    End Property

    Public Function Clone() As MFTVolStats
        Dim aCopy As MFTVolStats = Me.MemberwiseClone
        With aCopy
            If ActionsQueued IsNot Nothing Then
                .ActionsQueued = New Dictionary(Of Byte, MFTActionsQueued)
                For Each v In ActionsQueued.Values
                    ' Keys are rebuilt from each entry's Priority, as in MFTServerStatus.Clone, so
                    ' a duplicate Priority makes Add throw.
                    .ActionsQueued.Add(v.Priority, v.Clone)
                Next
            End If
        End With
        Return aCopy
    End Function

End Class

''' <summary>
''' Marked for both data-contract serialization and classic runtime serialization.
''' </summary>
<DataContract()> _
<Serializable()> _
Public Class MonitorEvent

    <Flags()> _
    Public Enum EventFlags
        None = 0
        DoNotProcess = 1
        FileLockHeld = 2

        USNStopFound = 4

        ''' <summary>
        ''' ScanReason masks bits 16 to 23, and the Scan values below share those bits rather than
        ''' each owning one, so ScanJrnlSmall (&amp;HB0000) contains every bit of ScanRequested
        ''' (&amp;H80000), and a HasFlag test for one can match the other.
        ''' </summary>
        ScanReason = &HFF0000
        ScanOptimize = &H40000
        ScanRequested = &H80000
        ScanJrnlSmall = &HB0000
        ScanFRNNotFound = &HC0000
        ScanLargeJrnl = &HD00000
        ScanBadUSN = &HE00000
        ScanNewJrnl = &HF00000

    End Enum

    <DataMember(Order:=1)> Public Property RelationId As Int32
    <DataMember(Order:=2)> Public Property RootIndex As Int32
    <DataMember(Order:=3)> Public Property Subfolder As String
    <DataMember(Order:=4)> Public Property FileName As String
    <DataMember(Order:=5)> Public Property RuleIndex As Int32
    <DataMember(Order:=6)> Public Property USN As Int64
    <DataMember(Order:=7)> Public Property NextUSN As Int64
    <DataMember(Order:=8)> Public Property FRN As FRN
    <DataMember(Order:=9)> Public Property EventTimestamp As Int64
    <DataMember(Order:=10)> Public Property USN_ReasonCode As USN_ReasonCodes
    <DataMember(Order:=11)> Public Property FileAttributes As FileAttributes
    <DataMember(Order:=12)> Public Property Flags As EventFlags
    <DataMember(Order:=13)> Public Property VolumeId As Int64
    <DataMember(Order:=14)> Public Property ModificationDate As Date = #1/1/1900#
    <DataMember(Order:=15)> Public Property FileCreationDate As Date = #1/1/1900#
    <DataMember(Order:=16)> Public Property SecurityError As Int32
    <DataMember(Order:=17)> Public Property Security As Byte()
    <DataMember(Order:=18)> Public Property FileSize As Int64
    <DataMember(Order:=19)> Public Property MELRADEXEx As MELRADEXExceptionData
    <DataMember(Order:=20)> Public Property AccessedBy As String

    Public Overrides Function ToString() As String
        ' Date.FromFileTime converts EventTimestamp to local time, so EventTimestamp must be a
        ' valid FILETIME, and a negative value throws ArgumentOutOfRangeException. ClassSize is
        ' recomputed on every call.
        Dim s As String = String.Format("MonitorEvent RelationId={0}, RootIndex={1}, ClassSize={2:n0}", RelationId, RootIndex, ClassSize) & vbNewLine & _
                          "Subfolder=" & Subfolder & ", FileName=" & FileName & vbNewLine & _
                          String.Format("USN=0x{0:x}, NextUSN=0x{1:x}, {2}, RuleIndex={3}, FileAttributes={4}", USN, NextUSN, FRN.ToString, RuleIndex, FileAttributes.ToString) & vbNewLine & _
                          String.Format("EventTimestamp.ToLocalTime={0}, USN_ReasonCode={1}, Flags={2}", Date.FromFileTime(EventTimestamp), USN_ReasonCode.ToString, Flags.ToString)
        s &= String.Format(", AccessedBy={0}", AccessedBy)
        ' Volume details, the Security length and the exception data are printed only when
        ' VolumeId is non-zero, and are left out when it is 0 even if they are set.
        If VolumeId <> 0 Then
            s &= vbNewLine & String.Format("VolumeId={0}, ModificationDate={1}, FileCreationDate={2}, FileSize={3:n0}, SecurityError=0x{4:x}", DisplayKeyWithHubId(VolumeId), ModificationDate, FileCreationDate, FileSize, SecurityError)
            If Me.Security IsNot Nothing Then s &= String.Format(", Security.Length={0:n0}", Me.Security.Length)
            If MELRADEXEx IsNot Nothing Then s &= vbNewLine & MELRADEXEx.ToString
        End If
        Return s
    End Function

    ''' <summary>
    ''' The parameters share names with properties, so inside the With block the dotted names
    ''' address the copy and the plain names the arguments. The copy is shallow, so the Security
    ''' array is the same instance as the original's.
    ''' </summary>
    Public Function Clone(RelationId As Int32, RootIndex As Int32, Subfolder As String, RuleIndex As Int32) As MonitorEvent
        Dim _clone As MonitorEvent = Me.MemberwiseClone
        With _clone
            .RelationId = RelationId
            .RootIndex = RootIndex
            .Subfolder = Subfolder
            .RuleIndex = RuleIndex
        End With
        Return _clone
    End Function

    ''' <summary>
    ''' Example: a 1-character Subfolder, a 5-character FileName, AccessedBy Nothing and a 20-byte
    ''' Security array give 148+4+12+2+20 = 186.
    ''' </summary>
    Public ReadOnly Property ClassSize As Int32
        Get
            Dim iRet As Int32 = 28            'Class Base Size + VS Reserved
            iRet += 8 * 6         'Long x 6
            iRet += 16
            iRet += 56
            iRet += (Len(Subfolder) + 1) * 2
            iRet += (Len(FileName) + 1) * 2
            iRet += (Len(AccessedBy) + 1) * 2
            ' Security counts one byte per element, with no allowance for the array's own header.
            If Me.Security IsNot Nothing Then iRet += Me.Security.Length
            Return iRet
        End Get
    End Property

End Class
