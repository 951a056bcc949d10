' Holds the connection settings for one database: either a file path, or a SQL Server name,
' database and failover server. It also holds paired arrays of permission groups and their granted
' flags, and is serialized as a data contract in the member order shown. ToString and ClassSize
' read the fields for logging and size estimates. Clone copies the permission arrays when groups
' exist.
Imports PelneVex
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.ServiceModel
<DataContract()> Public Class DBConnectInfo

	<DataMember(Order:=1)>
	Public Property DBGuid As Guid

	<DataMember(Order:=2)>
	Public Property JetPath As String
	<DataMember(Order:=3)>
	Public Property SQLServerName As String
	<DataMember(Order:=4)>
	Public Property SQLDBName As String
	''' <summary>
	''' PermissionsGroups and PermissionsGranted are paired by index; the code treats them as
	''' matched only when both exist and have equal length.
	''' </summary>
	<DataMember(Order:=5)>
	Public Property PermissionsGroups() As String()
	<DataMember(Order:=6)>
	Public Property PermissionsGranted() As MELRADEXEnumerations.PermissionGrantedFlags()

	<DataMember(Order:=7)>
	Public Property Register1 As String
	<DataMember(Order:=8)>
	Public Property Register2 As String
	<DataMember(Order:=9)>
	Public Property SQLFailServer As String
	Public Overrides Function ToString() As String

		Dim sBuf As New Text.StringBuilder(1024)
		With sBuf
			.Append("DBConnectInfo ")
			.AppendFormat("DBGuid={0}, JetPath={1}, SQLServerName={2}, SQLDBName={3}, SQLFailServer={4}", _
						  DBGuid.ToString, JetPath, SQLServerName, SQLDBName, SQLFailServer)
			.AppendFormat(", ClassSize={0:n0}", ClassSize)
			' Register values are never written out; a non-empty Register1 only adds a note that
			' an account is used.
			If Len(Register1) > 0 Then .Append(", SQL account used")
		End With
		If PermissionsGroups IsNot Nothing Then
			' With no Granted array or a length mismatch, only group names are listed, so Granted
			' is never indexed past its end.
			If PermissionsGranted Is Nothing OrElse PermissionsGranted.Length <> PermissionsGroups.Length Then
				For indx As Integer = 0 To UBound(PermissionsGroups)
					sBuf.Append(vbCrLf)
					sBuf.AppendFormat("Permissions Group={0}", PermissionsGroups(indx))
				Next
			Else
				For indx As Integer = 0 To UBound(PermissionsGroups)
					sBuf.Append(vbCrLf)
					sBuf.AppendFormat("Permissions Group={0}, Granted={1}", _
									  PermissionsGroups(indx), PermissionsGranted(indx))
				Next
			End If
		End If

		Return sBuf.ToString
	End Function
	Public Function Clone() As DBConnectInfo
		Dim tmpDBInfo As DBConnectInfo = MemberwiseClone()

		If PermissionsGroups IsNot Nothing Then
			ReDim tmpDBInfo.PermissionsGroups(UBound(PermissionsGroups))
			' Granted is sized to the Groups count; entries the source lacks stay at the enum's
			' default, and extra source entries are dropped.
			ReDim tmpDBInfo.PermissionsGranted(UBound(PermissionsGroups))
			Array.Copy(PermissionsGroups, tmpDBInfo.PermissionsGroups, PermissionsGroups.Length)
			If PermissionsGranted IsNot Nothing Then
				For indx As Integer = 0 To Math.Min(PermissionsGranted.Length, PermissionsGroups.Length) - 1
					tmpDBInfo.PermissionsGranted(indx) = PermissionsGranted(indx)
				Next
			End If
		End If
		Return tmpDBInfo
	End Function

	''' <summary>
	''' Rough byte estimate: a fixed base of 80, each string as (length + 1) * 2 with Len giving 0
	''' for Nothing, 8 per group slot and 4 per granted flag. Example: JetPath "C:\a.mdb" adds (8 +
	''' 1) &lt;&lt; 1 = 18.
	''' </summary>
	Public ReadOnly Property ClassSize() As Integer
		Get
			Dim lSize As Integer = 0
			lSize += 64
			lSize += 16

			lSize += (Len(JetPath) + 1) << 1
			lSize += (Len(SQLServerName) + 1) << 1
			lSize += (Len(SQLDBName) + 1) << 1
			lSize += (Len(Register1) + 1) << 1
			lSize += (Len(Register2) + 1) << 1
			lSize += (Len(SQLFailServer) + 1) << 1

			If PermissionsGroups IsNot Nothing Then
				lSize += 8 * PermissionsGroups.Length
				For indx As Integer = 0 To UBound(PermissionsGroups)
					lSize += (Len(PermissionsGroups(indx)) + 1) << 1
				Next
			End If
			If PermissionsGranted IsNot Nothing Then lSize += 4 * PermissionsGranted.Length

			Return lSize
		End Get
	End Property
End Class
