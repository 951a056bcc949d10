''' <summary>Used to periodically request progress reports from the staging folder's IoControlProcessor
''' during the <reference name="ZendaTec.MELRADEXProgress_Range_Start">copy to staging phase</reference>
''' of an <see cref="MELRADEXClientInfo.JobTypes">Archive or Restore Job</see>.</summary>
''' <remarks>A DataContract made of all primitive DataTypes so suitable for sending across a wire.</remarks>
<Runtime.Serialization.DataContractAttribute()> Public Class CopyProgressRequest

    '1 Guid JobId
    Private _JobId As System.Guid
    ''' <summary>
    ''' The Order values fix each member's position on the wire. Renumbering or reusing one breaks
    ''' peers still built against the earlier numbering.
    ''' </summary>
    <Runtime.Serialization.DataMember(Order:=1)> _
    Public Property JobId As System.Guid
        Get
            Return _JobId
        End Get
        Set(value As System.Guid)
            _JobId = value
        End Set
    End Property
    '2 Guid ComServiceId
    Private _ComServiceId As System.Guid
    <Runtime.Serialization.DataMember(Order:=2)> _
    Public Property ComServiceId As System.Guid
        Get
            Return _ComServiceId
        End Get
        Set(value As System.Guid)
            _ComServiceId = value
        End Set
    End Property
    '3 Boolean ViaServiceBus
    Private _ViaServiceBus As Boolean
    <Runtime.Serialization.DataMember(Order:=3)> _
    Public Property ViaServiceBus As Boolean
        Get
            Return _ViaServiceBus
        End Get
        Set(value As Boolean)
            _ViaServiceBus = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' 512 is only a starting capacity; the builder grows if the text runs longer.
        Dim SB As New System.Text.StringBuilder(512)
        With SB
            .Append("CopyProgressRequest ")
            ' Guids print in the default hyphenated "D" format, and ViaServiceBus prints as True
            ' or False.
            .AppendFormat("JobId={0}, ComServiceId={1}, ViaServiceBus={2}", _
                          JobId.ToString(), ComServiceId.ToString(), ViaServiceBus)
        End With
        Return SB.ToString()
    End Function
End Class
