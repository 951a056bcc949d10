' Describes one block of a file stream: type flags, sequence number, offsets, byte counts, stream
' id and name, and the byte buffer, serialized as a data contract. Copying takes two calls in
' order. Clone duplicates the scalar fields without a buffer. CloneReferences on the source then
' gives that copy its own buffer holding the data.
Imports System.Runtime.Serialization
Imports PelneVex
Imports DorleTra

<DataContract()> Public Class FileBuffer

	''' <summary>
	''' Each value is a single bit, so a block's kind and marks such as compression, encryption or
	''' reply combine in BlockType.
	''' </summary>
	<Flags()> Public Enum sectDescFlags As Integer
		NotSet = 0

		FileData = 1
		DeltaSignatures = 4
		DeltaHeaders = 8
		StreamHdr = 16
		Compressed = &H100
		UdpTransmission = &H200
		ResendBlock = &H400
		BackupRead = &H800
		ResendAllBlocks = &H1000 '4096
		StreamEOF = &H20000 '131072
		LastOfSequence = 262144
		ReplyNeeded = &H80000
		IsReply = 1048576
		Encrypted = 2097152
	End Enum

	<DataMember(Order:=1)>
	Public Property BlockType As FileBuffer.sectDescFlags

	<DataMember(Order:=2)>
	Public Property SequenceNumber As Integer

	<DataMember(Order:=3)>
	Public Property SignatureRecursionLevel As Integer

	<DataMember(Order:=4)>
	Public Property BlockOffset As Long

	<DataMember(Order:=5)>
	Public Property BufferOffset As Integer

	<DataMember(Order:=6)>
	Public Property DataInBuffer As Integer

	<DataMember(Order:=7)>
	Public Property BytesProcessed As Integer

	<DataMember(Order:=8)>
	Public Property HeaderBytesInBuffer As Integer

	<DataMember(Order:=9)>
	Public Property StreamId As WinAPIs.StreamIds

	<DataMember(Order:=10)>
	Public Property StreamName As String

	<DataMember(Order:=11)>
	Public Property Buffer() As Byte()


	Public Overrides Function ToString() As String

		Dim Buf As New System.Text.StringBuilder(1024)
		With Buf
			.AppendFormat("FileBuffer: BlockType={0}", BlockType.ToString)
			.AppendFormat(", BlockOffset={0:n0}", BlockOffset)
			If Buffer Is Nothing Then
				.Append(", Buffer is Nothing")
			Else
				.AppendFormat(", Buffer.Length={0:n0}", Buffer.Length)
			End If
			.Append(vbCrLf)
			.AppendFormat("DataInBuffer={0:n0}", DataInBuffer)
			.AppendFormat(", BufferOffset={0:n0}", BufferOffset)
			.AppendFormat(", BytesProcessed={0:n0}", BytesProcessed)
			.AppendFormat(", SequenceNumber={0:n0}", SequenceNumber)
			.AppendFormat(", SignatureRecursionLevel={0}", SignatureRecursionLevel)
			.Append(vbCrLf)
			.AppendFormat("HeaderBytesInBuffer={0:n0}", HeaderBytesInBuffer)
			.AppendFormat(", StreamId={0}", StreamId)
			.AppendFormat(", StreamName={0}", StreamName)
		End With
		Return Buf.ToString

	End Function

	Public Function Clone() As FileBuffer
		Dim locFileBuffer As FileBuffer = MemberwiseClone()
		' Clearing Buffer keeps the copy from sharing the source array; BufferOffset goes to 0 to
		' match the buffer CloneReferences fills from index 0.
		locFileBuffer.Buffer = Nothing
		locFileBuffer.BufferOffset = 0
		Return locFileBuffer
	End Function
	Public Sub CloneReferences(ByVal Destination As FileBuffer)
		With Destination
			' With no buffer or no data, Destination keeps whatever Buffer it had, which is
			' Nothing right after Clone.
			If Me.Buffer IsNot Nothing AndAlso Me.DataInBuffer > 0 Then
				.Buffer = BufferManager.GetBuffer(Me.DataInBuffer, False)
				' Copies the first DataInBuffer bytes from index 0 of the source, e.g.
				' DataInBuffer 500 copies bytes 0 to 499.
				Array.Copy(Me.Buffer, 0, .Buffer, 0, Me.DataInBuffer)
			End If
		End With
	End Sub

End Class
