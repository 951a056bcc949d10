Imports PelneVex.MFTEnums

''' <summary>
''' The connection configuration as a typed DataSet, and its schema: ServiceConfigs (one row per
''' computer) and AgentConfigs (that computer's connections). Deleting a service config deletes
''' its connections. Rows are the ServiceConfig and ConnectionConfig objects themselves.
''' </summary>
Public Class DBAgentConfig
    Inherits DataSet

    ''' <summary>
    ''' ServiceConfig uses this name to reach its connections (GetChildRows), and a connection uses
    ''' it to reach its computer (GetParentRow).
    ''' </summary>
    Friend Const RelationName As String = "ServiceConfigs_AgentConfigs"
    ''' <summary>
    ''' Both tables are created with the dataset, and the constructor adds them to Tables.
    ''' </summary>
    Public ReadOnly Property ServiceConfigs As New ServiceConfigsDataTable
    Public ReadOnly Property AgentConfigs As New AgentConfigsDataTable

    Public Sub New()
        DataSetName = "DBAgentConfig"
        Tables.Add(ServiceConfigs)
        Tables.Add(AgentConfigs)
        ' Adding a relation this way also creates a foreign key constraint, so a connection row
        ' can only be added while a ServiceConfigs row with its ServiceConfigId exists.
        Relations.Add(RelationName, ServiceConfigs.Columns("ServiceConfigId"), AgentConfigs.Columns("ServiceConfigId"))
    End Sub

    ''' <summary>Rows that are neither deleted nor detached.</summary>
    Friend Shared Function Live(Of T As DataRow)(Rows As IEnumerable(Of T)) As IEnumerable(Of T)
        ' Reading a column of a deleted row throws, so any code that reads columns from every row
        ' filters through this first.
        Return Rows.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Detached)
    End Function

    Public Class ServiceConfigsDataTable
        Inherits TypedTableBase(Of ServiceConfig)
        Public Sub New()
            TableName = "ServiceConfigs"
            ' Columns.Add returns the new column, so it is created and made the key in one step;
            ' the key rejects duplicate ids and lets Rows.Find look a row up by its Guid.
            PrimaryKey = {Columns.Add("ServiceConfigId", GetType(Guid))}
            Columns.Add("ComputerName", GetType(String))
            ' Enum values are kept as Integer, and the row properties cast them.
            Columns.Add("Flags", GetType(Integer))
        End Sub
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            ' This override makes NewRow create ServiceConfig rows, and GetRowType reports the
            ' same type.
            Return New ServiceConfig(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(ServiceConfig)
        End Function
    End Class

    Public Class AgentConfigsDataTable
        Inherits TypedTableBase(Of ConnectionConfig)
        Public Sub New()
            TableName = "AgentConfigs"
            PrimaryKey = {Columns.Add("AgentConfigId", GetType(Guid))}
            ' This is the child column of the relation, linking each connection to its computer's
            ' row.
            Columns.Add("ServiceConfigId", GetType(Guid))
            Columns.Add("AccessName", GetType(String))
            Columns.Add("Port", GetType(Integer))
            Columns.Add("BindingType", GetType(Integer))
            Columns.Add("EncryptionType", GetType(Integer))
            ' Flags, binding and encryption are Integer columns; the ConnectionConfig properties
            ' convert them to and from their enums.
            Columns.Add("Flags", GetType(Integer))
        End Sub
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            ' This makes NewRow on this table return ConnectionConfig rows.
            Return New ConnectionConfig(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(ConnectionConfig)
        End Function
    End Class
End Class
