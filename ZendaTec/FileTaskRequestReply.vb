''' <summary>
''' A serializable reply that carries one string, Message, as data member 1. Message is Nothing
''' until it is set.
''' </summary>
<Runtime.Serialization.DataContractAttribute()> Public Class FileTaskRequestReply
    '1 String Message
    Private _Message As System.String
    <Runtime.Serialization.DataMember(Order:=1)> _
    Public Property Message As System.String
        Get
            Return _Message
        End Get
        Set(value As System.String)
            _Message = value
        End Set
    End Property
End Class
