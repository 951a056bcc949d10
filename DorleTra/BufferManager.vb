''' <summary>Hands out byte buffers for copies of file data.</summary>
Public NotInheritable Class BufferManager
    ''' <summary>A new array of Size bytes; it always starts zeroed, so Clear needs no extra work.</summary>
    Public Shared Function GetBuffer(ByVal Size As Integer, ByVal Clear As Boolean) As Byte()
        Return New Byte(Size - 1) {}
    End Function
End Class
