Option Strict Off
Option Explicit On

Partial Public Class DBLicense
    Inherits Global.System.Data.DataSet
    
    Partial Public Class LicensesRow
        Inherits Global.System.Data.DataRow
        
        Private tableLicenses As LicensesDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ProductsRow() As ProductsRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("FK_Licenses_Products")),ProductsRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("FK_Licenses_Products"))
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsServersUpgradedNull() As Boolean
            Return Me.IsNull(Me.tableLicenses.ServersUpgradedColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetServersUpgradedNull()
            Me(Me.tableLicenses.ServersUpgradedColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsWorkstationsUpgradedNull() As Boolean
            Return Me.IsNull(Me.tableLicenses.WorkstationsUpgradedColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetWorkstationsUpgradedNull()
            Me(Me.tableLicenses.WorkstationsUpgradedColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function GetActivationsRows() As ActivationsRow()
            If (Me.Table.ChildRelations("FK_Activations_Licenses") Is Nothing) Then
                Return New ActivationsRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("FK_Activations_Licenses")),ActivationsRow())
            End If
        End Function
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class ActivationsRow
        Inherits Global.System.Data.DataRow
        
        Private tableActivations As ActivationsDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableActivations = CType(Me.Table,ActivationsDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ActivationId() As System.Guid
            Get
                Dim ret As Object = Me(Me.tableActivations.ActivationIdColumn)
                If (ret Is Nothing) Then
                    Return New System.Guid()
                Else
                    Return DirectCast(ret,System.Guid)
                End If
            End Get
            Set
                Me(Me.tableActivations.ActivationIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LicenseId() As System.Guid
            Get
                Dim ret As Object = Me(Me.tableActivations.LicenseIdColumn)
                If (ret Is Nothing) Then
                    Return New System.Guid()
                Else
                    Return DirectCast(ret,System.Guid)
                End If
            End Get
            Set
                Me(Me.tableActivations.LicenseIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property [IsValid]() As Boolean
            Get
                Return CType(Me(Me.tableActivations.IsValidColumn),Boolean)
            End Get
            Set
                Me(Me.tableActivations.IsValidColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ServerCount() As Short
            Get
                Return CType(Me(Me.tableActivations.ServerCountColumn),Short)
            End Get
            Set
                Me(Me.tableActivations.ServerCountColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property WorkstationCount() As Short
            Get
                Return CType(Me(Me.tableActivations.WorkstationCountColumn),Short)
            End Get
            Set
                Me(Me.tableActivations.WorkstationCountColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemId1() As Short
            Get
                Return CType(Me(Me.tableActivations.SystemId1Column),Short)
            End Get
            Set
                Me(Me.tableActivations.SystemId1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemId2() As Short
            Get
                Return CType(Me(Me.tableActivations.SystemId2Column),Short)
            End Get
            Set
                Me(Me.tableActivations.SystemId2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemId3() As Short
            Get
                Return CType(Me(Me.tableActivations.SystemId3Column),Short)
            End Get
            Set
                Me(Me.tableActivations.SystemId3Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemId4() As Short
            Get
                Return CType(Me(Me.tableActivations.SystemId4Column),Short)
            End Get
            Set
                Me(Me.tableActivations.SystemId4Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemId5() As Short
            Get
                Return CType(Me(Me.tableActivations.SystemId5Column),Short)
            End Get
            Set
                Me(Me.tableActivations.SystemId5Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemIdValue1() As String
            Get
                Return CType(Me(Me.tableActivations.SystemIdValue1Column),String)
            End Get
            Set
                Me(Me.tableActivations.SystemIdValue1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemIdValue2() As String
            Get
                Return CType(Me(Me.tableActivations.SystemIdValue2Column),String)
            End Get
            Set
                Me(Me.tableActivations.SystemIdValue2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemIdValue3() As String
            Get
                Return CType(Me(Me.tableActivations.SystemIdValue3Column),String)
            End Get
            Set
                Me(Me.tableActivations.SystemIdValue3Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemIdValue4() As String
            Get
                Return CType(Me(Me.tableActivations.SystemIdValue4Column),String)
            End Get
            Set
                Me(Me.tableActivations.SystemIdValue4Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SystemIdValue5() As String
            Get
                Return CType(Me(Me.tableActivations.SystemIdValue5Column),String)
            End Get
            Set
                Me(Me.tableActivations.SystemIdValue5Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Limit1() As Decimal
            Get
                Return CType(Me(Me.tableActivations.Limit1Column),Decimal)
            End Get
            Set
                Me(Me.tableActivations.Limit1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Limit2() As Decimal
            Get
                Return CType(Me(Me.tableActivations.Limit2Column),Decimal)
            End Get
            Set
                Me(Me.tableActivations.Limit2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Limit3() As Decimal
            Get
                Return CType(Me(Me.tableActivations.Limit3Column),Decimal)
            End Get
            Set
                Me(Me.tableActivations.Limit3Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ActivationDate() As Date
            Get
                Return CType(Me(Me.tableActivations.ActivationDateColumn),Date)
            End Get
            Set
                Me(Me.tableActivations.ActivationDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Expiration() As Date
            Get
                Return CType(Me(Me.tableActivations.ExpirationColumn),Date)
            End Get
            Set
                Me(Me.tableActivations.ExpirationColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property Flags() As Integer
            Get
                Return CType(Me(Me.tableActivations.FlagsColumn),Integer)
            End Get
            Set
                Me(Me.tableActivations.FlagsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CreatedBy() As String
            Get
                Return CType(Me(Me.tableActivations.CreatedByColumn),String)
            End Get
            Set
                Me(Me.tableActivations.CreatedByColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlteredBy() As String
            Get
                Return CType(Me(Me.tableActivations.AlteredByColumn),String)
            End Get
            Set
                Me(Me.tableActivations.AlteredByColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AlterDate() As Date
            Get
                Return CType(Me(Me.tableActivations.AlterDateColumn),Date)
            End Get
            Set
                Me(Me.tableActivations.AlterDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LicensesRow() As LicensesRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("FK_Activations_Licenses")),LicensesRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("FK_Activations_Licenses"))
            End Set
        End Property
        
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class LicensePackageContentsRow
        Inherits Global.System.Data.DataRow
        
        Private tableLicensePackageContents As LicensePackageContentsDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableLicensePackageContents = CType(Me.Table,LicensePackageContentsDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PackageId() As System.Guid
            Get
                Dim ret As Object = Me(Me.tableLicensePackageContents.PackageIdColumn)
                If (ret Is Nothing) Then
                    Return New System.Guid()
                Else
                    Return DirectCast(ret,System.Guid)
                End If
            End Get
            Set
                Me(Me.tableLicensePackageContents.PackageIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PackageContents() As String
            Get
                Try 
                    Return CType(Me(Me.tableLicensePackageContents.PackageContentsColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'PackageContents' in table 'LicensePackageContents' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicensePackageContents.PackageContentsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsPackageContentsNull() As Boolean
            Return Me.IsNull(Me.tableLicensePackageContents.PackageContentsColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetPackageContentsNull()
            Me(Me.tableLicensePackageContents.PackageContentsColumn) = Global.System.Convert.DBNull
        End Sub
        
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Public Class Products_SummaryForOrgIdRow
        Inherits Global.System.Data.DataRow
        
        Private tableProducts_SummaryForOrgId As Products_SummaryForOrgIdDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableProducts_SummaryForOrgId = CType(Me.Table,Products_SummaryForOrgIdDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property GroupName() As String
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.GroupNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'GroupName' in table 'Products_SummaryForOrgId' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.GroupNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LicenseGroupId() As System.Guid
            Get
                Dim ret As Object = Me(Me.tableProducts_SummaryForOrgId.LicenseGroupIdColumn)
                If (ret Is Nothing) Then
                    Return New System.Guid()
                Else
                    Return DirectCast(ret,System.Guid)
                End If
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.LicenseGroupIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ProductFullName() As String
            Get
                Return CType(Me(Me.tableProducts_SummaryForOrgId.ProductFullNameColumn),String)
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.ProductFullNameColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PrimaryProduct() As Boolean
            Get
                Return CType(Me(Me.tableProducts_SummaryForOrgId.PrimaryProductColumn),Boolean)
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.PrimaryProductColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ProductId() As System.Guid
            Get
                Dim ret As Object = Me(Me.tableProducts_SummaryForOrgId.ProductIdColumn)
                If (ret Is Nothing) Then
                    Return New System.Guid()
                Else
                    Return DirectCast(ret,System.Guid)
                End If
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.ProductIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ProductIntId() As Integer
            Get
                Return CType(Me(Me.tableProducts_SummaryForOrgId.ProductIntIdColumn),Integer)
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.ProductIntIdColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TotalServers() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.TotalServersColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'TotalServers' in table 'Products_SummaryForOrgId' is DBNull." & _ 
                            "", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.TotalServersColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TotalWorkstations() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.TotalWorkstationsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'TotalWorkstations' in table 'Products_SummaryForOrgId' is DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.TotalWorkstationsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TotalTrialServers() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.TotalTrialServersColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'TotalTrialServers' in table 'Products_SummaryForOrgId' is DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.TotalTrialServersColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TotalTrialWorkstations() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.TotalTrialWorkstationsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'TotalTrialWorkstations' in table 'Products_SummaryForOrgId' i"& _ 
                            "s DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.TotalTrialWorkstationsColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TotalServersToUpgrade() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.TotalServersToUpgradeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'TotalServersToUpgrade' in table 'Products_SummaryForOrgId' is "& _ 
                            "DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.TotalServersToUpgradeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TotalWorkstationsToUpgrade() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.TotalWorkstationsToUpgradeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'TotalWorkstationsToUpgrade' in table 'Products_SummaryForOrgId"& _ 
                            "' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.TotalWorkstationsToUpgradeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NextExpire() As Date
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.NextExpireColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'NextExpire' in table 'Products_SummaryForOrgId' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.NextExpireColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ServersActivated() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.ServersActivatedColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ServersActivated' in table 'Products_SummaryForOrgId' is DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.ServersActivatedColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property WorkstationsActivated() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.WorkstationsActivatedColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WorkstationsActivated' in table 'Products_SummaryForOrgId' i"& _ 
                            "s DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.WorkstationsActivatedColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ServersUpgraded() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.ServersUpgradedColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ServersUpgraded' in table 'Products_SummaryForOrgId' is DBNul"& _ 
                            "l.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.ServersUpgradedColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property WorkstationsUpgraded() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.WorkstationsUpgradedColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WorkstationsUpgraded' in table 'Products_SummaryForOrgId' is DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.WorkstationsUpgradedColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
