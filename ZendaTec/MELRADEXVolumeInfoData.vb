' Carries a snapshot of one volume's sizes, label, file system, serial number, flags, drive type
' and required privileges in a data contract, along with a path, server name and two agent values.
' Clone returns a shallow copy, which is independent because every property is a value type, enum
' or immutable string, and ToString gives a multi-line summary.
Imports System.Runtime.Serialization
Imports PelneVex

<DataContract()> _
Public Class MELRADEXVolumeInfoData

#Region "Enumerations"
#End Region

#Region "Constructors"
#End Region

#Region "Methods"
    Public Function Clone() As MELRADEXVolumeInfoData
        Dim y As MELRADEXVolumeInfoData = CType(MemberwiseClone(), MELRADEXVolumeInfoData)
        Return y
    End Function
    ''' <summary>
    ''' Byte counts and MaxNameLength use the n0 format, so 1234567 prints as 1,234,567 under an
    ''' English culture; the agent values themselves are never printed, only shown as (Present) when
    ''' non-empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim strData As String = String.Format("MELRADEXVolumeInfoData: Path={0}" & vbNewLine & _
                                              "ErrorCode={1}, TotalNumberOfBytes={2:n0}, FreeBytesAvailable={3:n0}, TotalNumberOfFreeBytes={4:n0}," & vbNewLine & _
                                              "VolumeName={5}, FileSystemType={6}, SerialNumber={7}, MaxNameLength={8:n0}," & vbNewLine & _
                                              "Flags={9}, DriveType={10}, Version={11}, RequiredPrivileges={12}, ServerName={13}, AgentReg1={14}, AgentReg2={15}", _
                                     Path, ErrorCode, TotalNumberOfBytes, FreeBytesAvailable, TotalNumberOfFreeBytes, _
                                     VolumeName, FileSystemType, SerialNumber, MaxNameLength, _
                                     Flags, DriveType, Version, RequiredPrivileges, ServerName, _
                                     If(String.IsNullOrEmpty(AgentReg1), "", "(Present)"), _
                                     If(String.IsNullOrEmpty(AgentReg2), "", "(Present)"))
        Return strData
    End Function
#End Region

#Region "Properties"
    <DataMember(Order:=1)> Public Property Version() As Int16
    <DataMember(Order:=2)> Public Property ErrorCode() As Int32
    <DataMember(Order:=3)> Public Property TotalNumberOfBytes() As Int64
    <DataMember(Order:=4)> Public Property FreeBytesAvailable() As Int64
    <DataMember(Order:=5)> Public Property TotalNumberOfFreeBytes() As Int64
    <DataMember(Order:=6)> Public Property VolumeName() As String
    <DataMember(Order:=7)> Public Property FileSystemType() As String
    <DataMember(Order:=8)> Public Property SerialNumber() As Int32
    <DataMember(Order:=9)> Public Property MaxNameLength() As Int32
    <DataMember(Order:=10)> Public Property Flags() As Int32
    <DataMember(Order:=11)> Public Property DriveType() As MELRADEXEnums.DriveTypes
    <DataMember(Order:=12)> Public Property Path() As String
    <DataMember(Order:=13)> Public Property RequiredPrivileges() As MELRADEXEnums.TokenPrivileges
    ''' <summary>
    ''' Has no DataMember, so it is not serialized and is Nothing on a deserialized copy; orders 14
    ''' and 15 continue past it.
    ''' </summary>
    Public Property ServerName() As String
    <DataMember(Order:=14)> Public Property AgentReg1() As String
    <DataMember(Order:=15)> Public Property AgentReg2() As String
#End Region

End Class
