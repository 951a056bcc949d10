Imports System.Runtime.Serialization
Imports System.Text

Imports DorleTra
Imports PelneVex
Imports DalvaTix

''' <summary>
''' EnumeratedObjects is typed Object(), so every runtime type placed in it must be listed as a
''' KnownType or serialization of the request fails.
''' </summary>
<DataContract([Namespace]:="http://vendor.example/FileIOService")> _
<KnownType(GetType(ShellObject))> _
<KnownType(GetType(SPISQLServer))> _
<KnownType(GetType(MELRADEXSqlBackupFile))> _
<KnownType(GetType(MELRADEXSqlDatabase))> _
<KnownType(GetType(CloudObject))> _
Public Class BrowseRequest

	' Use with Flags field
	<Flags>
	Public Enum BrowseFlags
		''' <summary>
		''' Each member is a distinct bit, so values combine with Or. A new member needs the next
		''' unused bit.
		''' </summary>
		None = 0
		EndOfEnumeration = 1<<0
		UseSQLAuthorization = 1<<1
		SQLBrowseLocalServersOnly = 1<<2
		ReturnFiles = 1<<3
		ProcessingFindData = 1<<4
	End Enum

	''' <summary>
	''' Start, Continue and Close come in groups of three per enumeration kind. Values are implied
	''' by position, so append rather than insert.
	''' </summary>
	Public Enum RequestTypes
		None
		StartEnumeration
		ContinueEnumeration
		CloseEnumeration
		StartSQLEnumeration
		ContinueSQLEnumeration
		CloseSQLEnumeration
		StartSQLDbEnumeration
		ContinueSQLDbEnumeration
		CloseSQLDbEnumeration
		StartSQLStagingPathEnumeration
		ContinueSQLStagingPathEnumeration
		CloseSQLStagingPathEnumeration
	End Enum

#Region "Fields and Properties"
	''' <summary>
	''' Each instance gets a new RequestId. A Continue or Close request must be given the RequestId
	''' of its Start request instead.
	''' </summary>
	Public Sub New()
		' Failure to use a NON-Empty Guid will cause app failures
		Me.BrowseClassId = Guid.Empty

		' Create a Unique Guid
		Me.RequestId = Guid.NewGuid
	End Sub
	''' <summary>
	''' Order numbers are the protobuf-net field tags, so never reuse or renumber one once senders
	''' and receivers exchange it.
	''' </summary>
	<DataMember(Order:=1)> Public Property BrowseClassId As Guid		' FileBrowseLib Guid
	<DataMember(Order:=2)> Public Property RequestType As RequestTypes
	<DataMember(Order:=3)> Public Property Flags As BrowseFlags
	<DataMember(Order:=4)> Public Property Path As String
	<DataMember(Order:=5)> Public Property NumberToReturn As Integer
	<DataMember(Order:=6)> Public Property EnumeratedObjects As Object()
	<DataMember(Order:=7)> Public Property AgentReg1 As String			' agent enum'ing registration
	<DataMember(Order:=8)> Public Property AgentReg2 As String			' agent enum'ing registration
	<DataMember(Order:=9)> Public Property ExceptionData As MELRADEXExceptionData
	<DataMember(Order:=10)> Public Property RequestId As Guid			' to correlate "Continue" requests with the same guid for all Request
	<DataMember(Order:=11)> Public Property PidlFromDesktop As Byte()	' Pidl from Desktop (or special folder) when using IShellFolder interface
	<DataMember(Order:=12)> Public Property SQLServer As String			' SQL Server for SQL enum'ing
	<DataMember(Order:=13)> Public Property SQLDb As String			' SQL Database for SQL enum'ing; Nothing if SQL server root request
	<DataMember(Order:=14)> Public Property SQLReg1 As String			' Encrypted SQL credentials
	<DataMember(Order:=15)> Public Property SQLReg2 As String			' Encrypted SQL credentials
	<DataMember(Order:=16)> Public Property JobDisplayId As String		' job being configured, searching directories
	<DataMember(Order:=17)> Public Property ViaServiceBus As Boolean	' to indicate a request or reply came in via Azure ServicerBus
	<DataMember(Order:=18)> Public Property StorageType As Integer		' LibraryStorage.StorageIOTypes from ICloudLib
	<DataMember(Order:=19)> Public Property StorageAccessName As String
	<DataMember(Order:=20)> Public Property StorageRegion As String		' e.g., us-east-1

	' Note following 2 sourc fields are available, but not currently transmitted as part of protobuf
	Public Property SourceMachine As String
	Public Property SourceId As Guid
	' Dev Note: Changes here requires an entry in SvcProxyMsgInspector.CopyBrowseRequest

#End Region

	Public Overrides Function ToString() As String
		Const kMaxLine As Integer = 512

		Dim sb As New StringBuilder(kMaxLine)

		sb.AppendFormat("BrowseRequest: RequestType={0}", RequestType)
		sb.AppendFormat(", RequestId={0}", RequestId)
		sb.AppendFormat(", ViaServiceBus={0}", ViaServiceBus)

		sb.Append(vbCrLf)
		sb.AppendFormat("BrowseClassId={0}", BrowseClassId)
		sb.AppendFormat(", SourceMachine={0}", SourceMachine)
		sb.AppendFormat(", SourceId={0}", SourceId)

		sb.Append(vbCrLf)
		sb.AppendFormat("Flags={0}", Flags)
		sb.AppendFormat(", SQLServer={0}", SQLServer)
		sb.AppendFormat(", SQLDb={0}", SQLDb)
		sb.AppendFormat(", NumberToReturn={0:n0}", NumberToReturn)
		sb.AppendFormat(", JobDisplayId={0}", JobDisplayId)

		sb.Append(vbCrLf)
		sb.AppendFormat("StorageType={0}", StorageType)
		sb.AppendFormat(", StorageAccessName={0}", StorageAccessName)
		sb.AppendFormat(", StorageRegion={0}", StorageRegion)

		sb.Append(vbCrLf)
		' Credential fields are reported only as present, so their values never reach log text.
		If Not String.IsNullOrEmpty(AgentReg1) Then sb.Append("AgentReg1=(present)")
		If Not String.IsNullOrEmpty(AgentReg2) Then sb.Append(", AgentReg2=(present)")
		If Not String.IsNullOrEmpty(SQLReg1) Then sb.Append(", SQLReg1=(present)")
		If Not String.IsNullOrEmpty(SQLReg2) Then sb.Append(", SQLReg2=(present)")
		sb.AppendFormat(", Path={0}", Path)

		sb.Append(vbCrLf)
		If PidlFromDesktop IsNot Nothing Then
			sb.AppendFormat("PidlFromDesktop={0:n0} bytes", PidlFromDesktop.Length)
		Else
			sb.Append("PidlFromDesktop is NOTHING")
		End If


		' Display top parts
		If EnumeratedObjects IsNot Nothing Then
			sb.Append(vbCrLf)
			sb.AppendFormat("NumberReturned={0:n0}", EnumeratedObjects.Count)
			sb.Append(vbCrLf)

			' Each element must be non-Nothing, since its ToString is called directly.
			For Each obj In EnumeratedObjects
				sb.Append(obj.ToString)
				sb.Append(vbCrLf)
			Next
		End If

		If ExceptionData IsNot Nothing Then
			sb.Append(vbCrLf)
			sb.Append(ExceptionData.ToString)
		End If

		Return sb.ToString
	End Function

End Class
