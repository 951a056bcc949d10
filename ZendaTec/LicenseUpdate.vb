' Carries a product's license state to clients as a DataContract: the product id, flags, counts of
' available server and workstation seats, and a list of activated machines. The Activations list
' is stored and returned as the same reference the caller gives. ToString puts the scalar fields
' on one line, then each activation after a blank line. It writes no activation lines when the
' list is Nothing or empty.
Imports DalvaTix

''' <summary>Intended to be used to notify end-users whether their license is OK or about to go inactive.</summary>
<Runtime.Serialization.DataContractAttribute()> Public Class LicenseUpdate

    '1 ProductIds ProductIntId
    Private _ProductIntId As DorleTra.MELRADEXCommon.ProductIds
    <Runtime.Serialization.DataMember(Order:=1)> _
    Public Property ProductIntId As DorleTra.MELRADEXCommon.ProductIds
        Get
            Return _ProductIntId
        End Get
        Set(value As DorleTra.MELRADEXCommon.ProductIds)
            _ProductIntId = value
        End Set
    End Property
    '2 LicenseUpdate_Flags Flags
    Private _Flags As LicenseUpdate.LicenseUpdate_Flags
    <Runtime.Serialization.DataMember(Order:=2)> _
    Public Property Flags As LicenseUpdate.LicenseUpdate_Flags
        Get
            Return _Flags
        End Get
        Set(value As LicenseUpdate.LicenseUpdate_Flags)
            _Flags = value
        End Set
    End Property
    ''' <summary>
    ''' Only None (0) is defined, so ToString of the default value prints "None". The Flags
    ''' attribute makes combinations of any values added later print as names joined by commas.
    ''' </summary>
    <System.Flags()> Public Enum LicenseUpdate_Flags
        None = 0
    End Enum
    '3 Int32 ServersAvailable
    Private _ServersAvailable As System.Int32
    <Runtime.Serialization.DataMember(Order:=3)> _
    Public Property ServersAvailable As System.Int32
        Get
            Return _ServersAvailable
        End Get
        Set(value As System.Int32)
            _ServersAvailable = value
        End Set
    End Property
    '4 Int32 WorkstationsAvailable
    Private _WorkstationsAvailable As System.Int32
    <Runtime.Serialization.DataMember(Order:=4)> _
    Public Property WorkstationsAvailable As System.Int32
        Get
            Return _WorkstationsAvailable
        End Get
        Set(value As System.Int32)
            _WorkstationsAvailable = value
        End Set
    End Property
    '5 List<MELRADEX_ActiveMachine> Activations
    Private _Activations As System.Collections.Generic.List(Of DalvaTix.MELRADEXLicense.MELRADEX_ActiveMachine)
    ''' <summary>
    ''' There is no constructor, so Activations stays Nothing unless it is set or deserialized.
    ''' ToString allows for that case.
    ''' </summary>
    <Runtime.Serialization.DataMember(Order:=5)> _
    Public Property Activations As System.Collections.Generic.List(Of DalvaTix.MELRADEXLicense.MELRADEX_ActiveMachine)
        Get
            Return _Activations
        End Get
        Set(value As System.Collections.Generic.List(Of DalvaTix.MELRADEXLicense.MELRADEX_ActiveMachine))
            _Activations = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim SB As New System.Text.StringBuilder(2048)
        With SB
            .Append("LicenseUpdate ")
            .AppendFormat("ProductIntId={0}", Me.ProductIntId.ToString())
            .AppendFormat(", Flags={0}", Me.Flags.ToString())
            .AppendFormat(", ServersAvailable={0:n0}", Me.ServersAvailable)
            .AppendFormat(", WorkstationsAvailable={0:n0}", Me.WorkstationsAvailable)
            ' Without this check, a message sent with no activations would throw when logged.
            If Me.Activations IsNot Nothing Then
                For Each ActMachine As DalvaTix.MELRADEXLicense.MELRADEX_ActiveMachine In Me.Activations
                    ' Two line breaks leave a blank line before each machine's own text, which
                    ' keeps entries that span several lines apart.
                    .Append(vbCrLf)
                    .Append(vbCrLf)
                    .Append(ActMachine.ToString())
                Next
            End If
        End With
        Return SB.ToString()
    End Function
End Class 'LicenseUpdate
