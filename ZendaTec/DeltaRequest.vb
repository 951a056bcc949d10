' Carries one request in a delta exchange: its kind, option flags, signature level, and a needs
' byte payload with its count, serialized as a data contract. Requests can be copied, logged and
' sorted, ordering by level, then activity counter, then the leading needs bytes.
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports DorleTra
<DataContract()> Public Class DeltaRequest
	Implements IComparable(Of DeltaRequest)

	''' <summary>
	''' Each flag is a single bit, so several can be combined in one Flags value.
	''' </summary>
	<Flags()> Public Enum DeltaRequestFlags As Integer
		notset = 0
		ForceEOFFlag = 1
		ReadFromSource = 2
		ReadFromSeed = 4
		ReadingHeaderOnly = 8
		SQLVerifyStatus = 16
		SQLRestoreStatus = 32
	End Enum

	Public Enum RequestTypes As Integer
		NotSet = 0
		SignatureRequest
		FileDataRequest
		StatusUpdate
	End Enum

	<DataMember(Order:=1)>
	Public Property RequestType() As RequestTypes
	<DataMember(Order:=2)>
	Public Property Flags As DeltaRequestFlags
	<DataMember(Order:=3)>
	Public Property SignatureLevel() As Integer
	<DataMember(Order:=4)>
	Public Property NeedsCount() As Integer
	<DataMember(Order:=5)>
	Public Property Needs() As Byte()
	<DataMember(Order:=6)>
	Public Property BytesCopied() As Long

	<DataMember(Order:=7)>
	Public Property ActivityCounter As Long

	<DataMember(Order:=8)>
	Public Property StartDeltaReqId As Guid

	Public Function Clone() As DeltaRequest

		Dim tmp As DeltaRequest = MemberwiseClone()
		With tmp
			' Only a non-empty Needs gets a fresh buffer; Nothing or an empty array stays shared
			' with the copy.
			If Me.Needs IsNot Nothing AndAlso Me.Needs.Length > 0 Then
				.Needs = BufferManager.GetBuffer(Me.Needs.Length, False)
				Array.Copy(Me.Needs, 0, .Needs, 0, Me.Needs.Length)
			End If
		End With
		Return tmp
	End Function

	Public Overrides Function ToString() As String

		Dim sBuf As New Text.StringBuilder(512)
		With sBuf
			.AppendFormat("DeltaRequest: RequestType={0}", RequestType.ToString)
			.AppendFormat(", SignatureLevel={0:n0}", SignatureLevel)
			.AppendFormat(", NeedsCount={0:n0}", NeedsCount)
			.AppendFormat(", BytesCopied={0:n0}", BytesCopied)
			.Append(vbCrLf)
			.AppendFormat("ActivityCounter={0:n0}", ActivityCounter)
			.AppendFormat(", StartDeltaReqId={0}", StartDeltaReqId)
			.AppendFormat(", Flags={0}", Flags)
			' Needs length is shown only when NeedsCount is positive and the array exists.
			If NeedsCount > 0 Then
				If Needs IsNot Nothing Then .AppendFormat(", Needs.Length={0:n0}", Needs.Length)
			End If
		End With
		Return sBuf.ToString

	End Function
	Public Function CompareTo(ByVal other As DeltaRequest) As Integer Implements IComparable(Of DeltaRequest).CompareTo
		Dim returnVal As Integer
		returnVal = SignatureLevel.CompareTo(other.SignatureLevel)
		If returnVal = 0 Then
			returnVal = ActivityCounter.CompareTo(other.ActivityCounter)
			If returnVal = 0 Then
				' Example: two requests both at level 2 with counter 5 reach this point, and their
				' first 8 needs bytes are read as Int64 values and compared. If either count is
				' zero or the other array is shorter than 8 bytes, they compare equal.
				If Me.NeedsCount > 0 AndAlso other.NeedsCount > 0 Then
					If other.Needs IsNot Nothing AndAlso other.Needs.Length >= 8 Then
						returnVal = BitConverter.ToInt64(Needs, 0).CompareTo(BitConverter.ToInt64(other.Needs, 0))
					End If
				End If
			End If
		End If
		Return returnVal
	End Function


End Class
