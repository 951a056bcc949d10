' Describes one change to a stored configuration item as a data contract, naming the kind of item
' in ChangeType and identifying it by up to two GUID keys and a Long key. The constructor gives
' every new instance its own ChangeId. ToString writes the fields as two log lines, and ClassSize
' returns a fixed size estimate.
Imports System.Runtime.Serialization
Imports System.Text

<DataContract()>
Public Class MFTDBUpdate
    <DataMember(Order:=1)>
    Public Property ChangeId As Guid
    <DataMember(Order:=2)>
    Public Property ChangeType As MFTDBUpdate_Types
    <DataMember(Order:=3)>
    Public Property KeyGUID As Guid
    <DataMember(Order:=4)>
    Public Property KeyGUID2 As Guid
    <DataMember(Order:=5)>
    Public Property KeyLong As Long
    <DataMember(Order:=6)>
    Public Property Flags As MFTDBUpdate_Flags

    <Flags()>
    Public Enum MFTDBUpdate_Flags
        None = 0
    End Enum

    ''' <summary>
    ''' After AgentConnection = 2, the members number themselves in order, so AlertDefn is 3 and
    ''' Options is 22. Inserting a member in the middle shifts the value of every member after it.
    ''' </summary>
    Public Enum MFTDBUpdate_Types
        None = 0
        AgentConfig = 1
        AgentConnection = 2
        AlertDefn
        ArchiveRuleInterval
        ArchiveRule
        DesktopFolder
        FTPProfile
        Interval
        IntervalSet
        IntervalSizeFilters
        RootPath
        RulePath
        Rule
        RuleSet
        Schedule
        Security
        ServerFolder
        Server
        ServerInFolder
        SMTPProfile
        Volume
        Options
    End Enum

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        ' The enums print by name, so Flags shows "None" when it is 0.
        sb.AppendFormat("MFTDBUpdate ChangeType={0}", ChangeType.ToString)
        sb.AppendFormat(", KeyGUID={0}", KeyGUID)
        sb.AppendFormat(", KeyLong={0:n0}", KeyLong)
        sb.AppendFormat(", KeyGUID2={0}", KeyGUID2)
        sb.Append(vbCrLf)
        sb.AppendFormat("ChangeId={0}", ChangeId)
        sb.AppendFormat(", Flags={0}", Flags.ToString)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Unlike MFTCompletedAction, this estimate has no strings to add, so it is always 64.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim lclSize As Integer = 8

            lclSize += 8
            lclSize += 48
            Return lclSize
        End Get
    End Property

    Public Sub New()
        ' DataContractSerializer does not run constructors when it deserializes, so a received
        ' instance keeps the ChangeId it was sent with rather than getting a new one.
        ChangeId = Guid.NewGuid
    End Sub


End Class
