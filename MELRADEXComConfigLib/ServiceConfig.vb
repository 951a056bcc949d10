Imports System.Collections.ObjectModel
Imports PelneVex.MFTEnums

''' <summary>
''' One computer's service configuration (a ServiceConfigs row) with its connections.
''' </summary>
Public Class ServiceConfig
    Inherits DataRow

    Private m_DestinationConfigs As ObservableCollection(Of ConnectionConfig)
    Private m_CurConnAgentConfigId As Guid

    Protected Friend Sub New(builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    Public Property ServiceConfigId As Guid
        Get
            Return CType(Me("ServiceConfigId"), Guid)
        End Get
        Set(value As Guid)
            Me("ServiceConfigId") = value
        End Set
    End Property

    Public Property ComputerName As String
        Get
            Return CStr(Me("ComputerName"))
        End Get
        Set(value As String)
            Me("ComputerName") = value
        End Set
    End Property

    Public Property Flags As Server_ServiceConfigsFlags
        Get
            Return CType(Me("Flags"), Server_ServiceConfigsFlags)
        End Get
        Set(value As Server_ServiceConfigsFlags)
            Me("Flags") = CInt(value)
        End Set
    End Property

    Public Property DiscoverOtherServices As Boolean
        Get
            Return (Flags And Server_ServiceConfigsFlags.DiscoverOtherServices) <> 0
        End Get
        Set(value As Boolean)
            Flags = If(value, Flags Or Server_ServiceConfigsFlags.DiscoverOtherServices, Flags And Not Server_ServiceConfigsFlags.DiscoverOtherServices)
        End Set
    End Property

    Public ReadOnly Property HasScheduler As Boolean
        Get
            Return (Flags And (Server_ServiceConfigsFlags.Scheduler Or Server_ServiceConfigsFlags.UsesCOM)) <> 0
        End Get
    End Property

    ''' <summary>
    ''' This computer's connections. The same collection is kept for the row's life, so a list
    ''' bound to it shows connections as they are added and deleted.
    ''' </summary>
    Public ReadOnly Property DestinationConfigs As ObservableCollection(Of ConnectionConfig)
        Get
            If m_DestinationConfigs Is Nothing Then
                m_DestinationConfigs = New ObservableCollection(Of ConnectionConfig)
                ReloadConnections()
            End If
            Return m_DestinationConfigs
        End Get
    End Property

    Friend Sub ReloadConnections()
        If m_DestinationConfigs Is Nothing Then Return
        m_DestinationConfigs.Clear()
        If RowState = DataRowState.Deleted OrElse RowState = DataRowState.Detached Then Return
        For Each Conn As ConnectionConfig In GetChildRows(DBAgentConfig.RelationName)
            m_DestinationConfigs.Add(Conn)
        Next
    End Sub

    ''' <summary>
    ''' The connection last used to reach this computer; before any, the first connection.
    ''' </summary>
    Public Property CurConnAgentConfigId As Guid
        Get
            If m_CurConnAgentConfigId = Guid.Empty AndAlso DestinationConfigs.Count > 0 Then Return DestinationConfigs(0).AgentConfigId
            Return m_CurConnAgentConfigId
        End Get
        Set(value As Guid)
            m_CurConnAgentConfigId = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a connection to this computer. With no arguments it is a net.tcp connection by the
    ''' computer's name on the default port, marked IsUnsaved until the user saves it.
    ''' </summary>
    Public Function AddConnection(Optional AccessName As String = "", Optional Flags As AgentConfig_Flags = AgentConfig_Flags.IsUnsaved,
                                  Optional BindingType As BindingTypes = BindingTypes.GUI_SERVICE, Optional EncryptionType As EncryptionTypes = EncryptionTypes.UseDefault,
                                  Optional Port As Integer = 0) As ConnectionConfig
        Dim Conn As ConnectionConfig = CType(Table.DataSet, DBAgentConfig).AgentConfigs.NewRow()
        Conn("AgentConfigId") = Guid.NewGuid
        Conn("ServiceConfigId") = ServiceConfigId
        Conn("AccessName") = If(Len(AccessName) = 0, ComputerName, AccessName)
        Conn("Port") = Port
        Conn("BindingType") = CInt(BindingType)
        Conn("EncryptionType") = CInt(EncryptionType)
        Conn("Flags") = CInt(Flags)
        Conn.Table.Rows.Add(Conn)
        ' A list not read yet takes the new row from the table when it is read.
        If m_DestinationConfigs IsNot Nothing Then m_DestinationConfigs.Add(Conn)
        Return Conn
    End Function

    Public Sub DeleteConnection(AgentConfigId As Guid)
        Dim Conn As ConnectionConfig = DestinationConfigs.FirstOrDefault(Function(c) c.AgentConfigId = AgentConfigId)
        If Conn Is Nothing Then Return
        DestinationConfigs.Remove(Conn)
        Conn.Delete()
    End Sub

    ''' <summary>
    ''' The other computers that already have a connection by this access name (case ignored),
    ''' joined by ", "; empty when none.
    ''' </summary>
    Public Function DuplicateAccessNameUse(AccessName As String) As String
        Dim Users = From c In DBAgentConfig.Live(CType(Table.DataSet, DBAgentConfig).AgentConfigs)
                    Where c.ServiceConfigId <> ServiceConfigId AndAlso String.Equals(c.AccessName, AccessName, StringComparison.OrdinalIgnoreCase)
                    Select CType(c.GetParentRow(DBAgentConfig.RelationName), ServiceConfig).ComputerName Distinct
        Return String.Join(", ", Users)
    End Function
End Class
