''' <summary>
''' Holds a 128-bit value as two signed 64-bit halves, serialized by DataContract in order FRN1 then
''' FRN2. CompareTo orders by FRN1 first and uses FRN2 only to break ties; both comparisons are
''' signed, so negative halves sort first. ToString prints hex. When FRN2 is zero it prints only
''' FRN1, so FRN1=0x1A gives "FRN=0x1a". Otherwise FRN2 is padded to 16 digits, so FRN1=1 and
''' FRN2=0xA give "FRN=0x1000000000000000a".
''' </summary>
<Runtime.Serialization.DataContractAttribute()> Public Structure FRN
    Implements System.IComparable(Of FRN)
    '1 Int64 FRN1
    Private _FRN1 As System.Int64
    <Runtime.Serialization.DataMember(Order:=1)> _
    Public Property FRN1 As System.Int64
        Get
            Return _FRN1
        End Get
        Set(value As System.Int64)
            _FRN1 = value
        End Set
    End Property
    '2 Int64 FRN2
    Private _FRN2 As System.Int64
    <Runtime.Serialization.DataMember(Order:=2)> _
    Public Property FRN2 As System.Int64
        Get
            Return _FRN2
        End Get
        Set(value As System.Int64)
            _FRN2 = value
        End Set
    End Property

    Public Function CompareTo(ByVal other As FRN) As Integer Implements IComparable(Of FRN).CompareTo
        Dim rslt As Integer = Me.FRN1.CompareTo(other.FRN1)
        If rslt = 0 Then rslt = Me.FRN2.CompareTo(other.FRN2)
        Return rslt
    End Function

    Public Overrides Function ToString() As String
        If Me.FRN2 = 0 Then
            Return String.Format("FRN=0x{0:x}", Me.FRN1)
        Else
            Return String.Format("FRN=0x{0:x}{1:x16}", Me.FRN1, Me.FRN2)
        End If
    End Function
End Structure
