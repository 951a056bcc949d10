' Reports the progress of one file action: the action, source and destination roots, file name,
' sizes, byte counters, flags and owning request, serialized as a data contract. The two time
' stamps are normalised in their setters and the constructor gives both a fixed default. ToString
' and ClassSize read the fields for logging and memory estimates.
Imports System.Runtime.Serialization
Imports System.Text
<DataContract()> Public Class FileActionStatus

	''' <summary>
	''' Values are distinct bits, so replace, add, SQL and progress markers combine in one Flags
	''' value.
	''' </summary>
	<Flags()> Public Enum FileActionFlags As Integer

		None = 0

		'if doing a Finish Pidrive Replacement or a copy if file does not already exist
		AllDestsReplaces = 1

		'if doing a add
		AllDestsAdds = 2

		SQLBackupDb = 4
		SQLBackupCopy = 8
		SQLRestore = 16
		SQLVerifyBackup = 32

		DeltaStatus = 64
		IncompleteCopyProgress = 128
	End Enum

	Private _StartTime As Date
	Private _LastActionActivityCheck As Date

	<DataMember(Order:=1)>
	Public Property FileAction As FileTaskRequest.ActionRequests

	<DataMember(Order:=2)>
	Public Property SubFolder As String

	<DataMember(Order:=3)>
	Public Property SourceRoot As String

	<DataMember(Order:=4)>
	Public Property DestRoots() As String()

	<DataMember(Order:=5)>
	Public Property FileName As String

	<DataMember(Order:=6)>
	Public Property StartTime As Date
		Get
			Return _StartTime
		End Get
		Set(ByVal value As Date)
			' Dropping the Kind stores a Local or Utc value with no time-zone marker, so
			' serialization writes it without an offset.
			_StartTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
		End Set
	End Property

	<DataMember(Order:=7)>
	Public Property FileSize As Long

	<DataMember(Order:=8)>
	Public Property BytesCopied As Long

	<DataMember(Order:=9)>
	Public Property BytesTransmitted As Long

	<DataMember(Order:=10)>
	Public Property Flags As FileActionFlags

	<DataMember(Order:=11)>
	Public Property RequestId As Guid

	<DataMember(Order:=12)>
	Public Property LastActionActivityCheck As Date
		Get
			Return _LastActionActivityCheck
		End Get
		Set(ByVal value As Date)
			_LastActionActivityCheck = Date.SpecifyKind(value, DateTimeKind.Unspecified)
		End Set
	End Property

	Public Function Clone() As FileActionStatus
		' Shallow copy: the DestRoots array is shared, so changing an element through either
		' object changes both.
		Dim tmp As FileActionStatus = MemberwiseClone()
		Return tmp
	End Function
	Public Overrides Function ToString() As String

		Dim sBuf As New StringBuilder(1024)
		With sBuf
			.Append("FileActionStatus ")
			.AppendFormat("FileAction={0}, SourceRoot={1}, SubFolder={2}, FileName={3}", _
				FileAction.ToString, SourceRoot, SubFolder, FileName)
			.AppendFormat(", RequestId={0}", RequestId.ToString)
			.AppendFormat(", ClassSize={0:n0}", ClassSize)
			.Append(vbCrLf)
			.AppendFormat("StartTime={0}, FileSize={1:n0}, BytesCopied={2:n0}, BytesTransmitted={3:n0}, Flags={4}",
				StartTime, FileSize, BytesCopied, BytesTransmitted, Flags.ToString)
			.Append(vbCrLf)
			' Reads the backing field directly; it holds the same value the property returns.
			.AppendFormat("LastActionActivityCheck={0}", _LastActionActivityCheck)
			If DestRoots IsNot Nothing Then
				For Each DestRoot As String In DestRoots
					.Append(vbCrLf)
					.Append("DestRoot=")
					.Append(DestRoot)
				Next
			End If
		End With

		Return sBuf.ToString
	End Function

	Public ReadOnly Property ClassSize() As Integer
		Get
			' Fixed base of 8 + 16 + 32 + 24 + 16 = 96 before strings. Each string then adds
			' (length + 1) * 2, e.g. FileName "a.txt" adds 12, and Nothing counts as length 0.
			Dim lSize As Integer = 8 '8 for class variables in object
			lSize = lSize + 16
			lSize = lSize + 32
			lSize = lSize + 8 * 3 'long

			lSize = lSize + 16 'guid
			lSize = lSize + ((Len(SubFolder) + 1) << 1)
			lSize = lSize + ((Len(SourceRoot) + 1) << 1)
			lSize = lSize + ((Len(FileName) + 1) << 1)
			If DestRoots IsNot Nothing Then
				' Adds 8 per array slot plus the text of each root.
				lSize = lSize + 8 * DestRoots.Length
				For indx As Integer = 0 To UBound(DestRoots)
					lSize = lSize + ((Len(DestRoots(indx)) + 1) << 1)
				Next
			End If
			Return lSize
		End Get
	End Property

	Public Sub New()
		MyBase.New()
		' Assigning through the setters makes both defaults carry the Unspecified kind as well.
		StartTime = #1/1/1900#
		LastActionActivityCheck = #1/1/1900#
	End Sub

End Class
