' Holds copy counters and a hash as a serializable data contract, renders them as text, and makes
' independent copies. ToString() calls ToString(Indent) with zero indent, which writes three
' lines, each prefixed by the indent. Clone makes a field-by-field copy, then gives the copy its
' own hash array so the two objects never share one.
Imports System.Text
Imports System.Runtime.Serialization

''' <summary>
''' The Order values fix the order of members in the serialized form, so renumbering or reordering
''' them changes that form.
''' </summary>
<DataContract()> _
   Public Class CopyStats
        ' basic counters 
        <DataMember(Order:=1)> _
        Public Property BytesCopied As Long
        <DataMember(Order:=2)> _
        Public Property BlocksCopied As Integer
        <DataMember(Order:=3)> _
        Public Property DeltaBlocks As Integer
        <DataMember(Order:=4)> _
        Public Property DataBlocks As Integer
        <DataMember(Order:=5)> _
        Public Property DeltaBytes As Long
        <DataMember(Order:=6)> _
        Public Property DataBytes As Long
        <DataMember(Order:=7)> _
        Public Property BytesFromLocal As Long
        <DataMember(Order:=8)> _
        Public Property HashValue As Byte()
        <DataMember(Order:=9)> _
        Public Property BytesProcessedAllStreams As Long
        <DataMember(Order:=10)> _
        Public Property BytesProcessedDataStream As Long
        <DataMember(Order:=11)> _
        Public Property NumFolders As Integer
        <DataMember(Order:=12)> _
        Public Property NumFiles As Integer
        <DataMember(Order:=13)> _
        Public Property HashProvider As Integer

        Public Overrides Function ToString() As String
            ' An indent of zero means no leading spaces.
            Return ToString(0)
        End Function

        Public Overloads Function ToString(ByVal Indent As Integer) As String
            Dim sIndent As String = ""
            ' A zero or negative indent leaves the prefix empty; an indent of 4 puts four spaces
            ' before each of the three lines.
            If Indent > 0 Then
                sIndent = New String(" "c, Indent)
            End If

            Dim sb As StringBuilder = New StringBuilder(512)

            With sb
                .Append(sIndent)
                .AppendFormat("CopyStats: BytesCopied={0:n0}", BytesCopied)
                .AppendFormat(", BlocksCopied={0:n0}", BlocksCopied)
                .AppendFormat(", DeltaBlocks={0:n0}", DeltaBlocks)
                .AppendFormat(", DataBlocks={0:n0}", DataBlocks)
                ' The format string here holds no placeholders, so this call only appends the line
                ' break.
                .AppendFormat(vbCrLf)

                .Append(sIndent)
                .AppendFormat("DeltaBytes={0:n0}", DeltaBytes)
                .AppendFormat(", DataBytes={0:n0}", DataBytes)
                .AppendFormat(", BytesFromLocal={0:n0}", BytesFromLocal)
                .AppendFormat(", NumFolders={0:n0}, NumFiles={1:n0}", NumFolders, NumFiles)
                .AppendFormat(vbCrLf)

                .Append(sIndent)
                .AppendFormat("BytesProcessedAllStreams={0:n0}", BytesProcessedAllStreams)
                .AppendFormat(", BytesProcssedDataStream={0:n0}", BytesProcessedDataStream)
                If HashValue IsNot Nothing Then
                    ' BitConverter writes hex pairs joined by hyphens, such as "0A-FF"; Replace
                    ' removes spaces only, so the hyphens stay.
                    .AppendFormat(", HashValue={0}", Replace(BitConverter.ToString(HashValue), " ", ""))
                Else
                    .Append(", HashValue=Nothing")
                End If
                .AppendFormat(", HashProvider={0}", HashProvider)

            End With

            Return sb.ToString

        End Function

        Public Function Clone() As CopyStats
            ' MemberwiseClone copies each field as is, so on its own the clone would point at the
            ' same HashValue array.
            Dim cs As CopyStats = Me.MemberwiseClone
            If Me.HashValue IsNot Nothing Then
                ' The new array matches the source length before the bytes are copied in; a
                ' Nothing hash stays Nothing in the clone.
                ReDim cs.HashValue(0 To Me.HashValue.Length - 1)
                System.Array.Copy(Me.HashValue, cs.HashValue, Me.HashValue.Length)
            End If
            Return cs
        End Function

    End Class
