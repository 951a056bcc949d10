Imports PelneVex.MFTEnums

''' <summary>
''' One connection to a computer's services (an AgentConfigs row).
''' </summary>
Public Class ConnectionConfig
    Inherits DataRow

    ''' <summary>
    ''' Called by the AgentConfigs table's NewRowFromBuilder, so NewRow on that table returns a
    ''' ConnectionConfig rather than a plain DataRow.
    ''' </summary>
    Protected Friend Sub New(builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    ''' <summary>The encryption choices, by name, for a selection list.</summary>
    Public Shared ReadOnly Property DisplayEncryptionTypes As String() = [Enum].GetNames(GetType(EncryptionTypes))

    Public ReadOnly Property AgentConfigId As Guid
        Get
            ' CType fails on a DBNull column, so a row must have its columns filled (as
            ' AddConnection does) before these properties are read.
            Return CType(Me("AgentConfigId"), Guid)
        End Get
    End Property

    Public ReadOnly Property ServiceConfigId As Guid
        Get
            Return CType(Me("ServiceConfigId"), Guid)
        End Get
    End Property

    Public Property AccessName As String
        Get
            Return CStr(Me("AccessName"))
        End Get
        Set(value As String)
            Me("AccessName") = value
        End Set
    End Property

    ''' <summary>0 means the service's default port.</summary>
    Public Property Port As Integer
        Get
            ' Zero is stored as is; the status client replaces a port of 0 with
            ' ComServiceSet.DefaultStatusPort when it builds the address.
            Return CInt(Me("Port"))
        End Get
        Set(value As Integer)
            Me("Port") = value
        End Set
    End Property

    Public Property BindingType As BindingTypes
        Get
            ' The column is Integer, so the stored number is cast back to the enum on read.
            Return CType(Me("BindingType"), BindingTypes)
        End Get
        Set(value As BindingTypes)
            ' CInt keeps the stored value an Integer, matching the column type declared in
            ' AgentConfigsDataTable.
            Me("BindingType") = CInt(value)
        End Set
    End Property

    Public Property Flags As AgentConfig_Flags
        Get
            Return CType(Me("Flags"), AgentConfig_Flags)
        End Get
        Set(value As AgentConfig_Flags)
            Me("Flags") = CInt(value)
        End Set
    End Property

    ''' <summary>A client program's connections (GUI_SERVICE) go over net.tcp.</summary>
    Public ReadOnly Property IsNetTcp As Boolean
        Get
            ' Three binding types count as net.tcp, and only these connections are considered when
            ' ComServiceItem opens its status channel.
            Return BindingType = BindingTypes.NetTcp OrElse BindingType = BindingTypes.GUI_SERVICE OrElse BindingType = BindingTypes.GUI_SERVICE_AUTO
        End Get
    End Property

    Public ReadOnly Property IsWSDualHttp As Boolean
        Get
            Return BindingType = BindingTypes.WSDualHttp
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' EncryptionType has no property, so it is read and cast here; for example, AccessName
        ' "PC1", Port 0, GUI_SERVICE and UseDefault give "PC1:0 GUI_SERVICE UseDefault".
        Return String.Format("{0}:{1} {2} {3}", AccessName, Port, BindingType, CType(Me("EncryptionType"), EncryptionTypes))
    End Function
End Class
