Option Strict Off
Option Explicit On

'The members of the typed DataSet DBLicense that its other pieces (DBLicense.Designer.vb, .2-.5) leave out.
<Global.System.Serializable(),  _
 Global.System.Xml.Serialization.XmlRootAttribute("DBLicense")>  _
Partial Public Class DBLicense
    Inherits Global.System.Data.DataSet

    Private tableProducts As ProductsDataTable

    Private tableLicensePackages As LicensePackagesDataTable

    Private tableLicenseGroups As LicenseGroupsDataTable

    Private tableProducts_SummaryForOrgId As Products_SummaryForOrgIdDataTable

    Private tableLicenseRequest As LicenseRequestDataTable

    Private tableLicenses As LicensesDataTable

    Private tableActivations As ActivationsDataTable

    Private tableLicensePackageContents As LicensePackageContentsDataTable

    Private relationFK_Licenses_Products As Global.System.Data.DataRelation

    Private relationFK_Activations_Licenses As Global.System.Data.DataRelation

    Private relationFK_LicenseGroups_Products_SummaryForOrgId As Global.System.Data.DataRelation

    Private relationFK_LicensePackages_LicenseGroups As Global.System.Data.DataRelation

    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        AddHandler MyBase.Tables.CollectionChanged, AddressOf Me.SchemaChanged
        AddHandler MyBase.Relations.CollectionChanged, AddressOf Me.SchemaChanged
        Me.EndInit
    End Sub

    Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context, false)
        If (Me.IsBinarySerialized(info, context) = true) Then
            Me.InitVars(false)
            AddHandler MyBase.Tables.CollectionChanged, AddressOf Me.SchemaChanged
            AddHandler MyBase.Relations.CollectionChanged, AddressOf Me.SchemaChanged
            Return
        End If
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)),String)
        If (Me.DetermineSchemaSerializationMode(info, context) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("Products")) Is Nothing) Then
                MyBase.Tables.Add(New ProductsDataTable(ds.Tables("Products")))
            End If
            If (Not (ds.Tables("LicensePackages")) Is Nothing) Then
                MyBase.Tables.Add(New LicensePackagesDataTable(ds.Tables("LicensePackages")))
            End If
            If (Not (ds.Tables("LicenseGroups")) Is Nothing) Then
                MyBase.Tables.Add(New LicenseGroupsDataTable(ds.Tables("LicenseGroups")))
            End If
            If (Not (ds.Tables("Products_SummaryForOrgId")) Is Nothing) Then
                MyBase.Tables.Add(New Products_SummaryForOrgIdDataTable(ds.Tables("Products_SummaryForOrgId")))
            End If
            If (Not (ds.Tables("LicenseRequest")) Is Nothing) Then
                MyBase.Tables.Add(New LicenseRequestDataTable(ds.Tables("LicenseRequest")))
            End If
            If (Not (ds.Tables("Licenses")) Is Nothing) Then
                MyBase.Tables.Add(New LicensesDataTable(ds.Tables("Licenses")))
            End If
            If (Not (ds.Tables("Activations")) Is Nothing) Then
                MyBase.Tables.Add(New ActivationsDataTable(ds.Tables("Activations")))
            End If
            If (Not (ds.Tables("LicensePackageContents")) Is Nothing) Then
                MyBase.Tables.Add(New LicensePackageContentsDataTable(ds.Tables("LicensePackageContents")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
        End If
        Me.GetSerializationData(info, context)
        AddHandler MyBase.Tables.CollectionChanged, AddressOf Me.SchemaChanged
        AddHandler MyBase.Relations.CollectionChanged, AddressOf Me.SchemaChanged
    End Sub

    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Products() As ProductsDataTable
        Get
            Return Me.tableProducts
        End Get
    End Property

    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property LicensePackages() As LicensePackagesDataTable
        Get
            Return Me.tableLicensePackages
        End Get
    End Property

    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property LicenseGroups() As LicenseGroupsDataTable
        Get
            Return Me.tableLicenseGroups
        End Get
    End Property

    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Products_SummaryForOrgId() As Products_SummaryForOrgIdDataTable
        Get
            Return Me.tableProducts_SummaryForOrgId
        End Get
    End Property

    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property LicenseRequest() As LicenseRequestDataTable
        Get
            Return Me.tableLicenseRequest
        End Get
    End Property

    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Licenses() As LicensesDataTable
        Get
            Return Me.tableLicenses
        End Get
    End Property

    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Activations() As ActivationsDataTable
        Get
            Return Me.tableActivations
        End Get
    End Property

    <Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property LicensePackageContents() As LicensePackageContentsDataTable
        Get
            Return Me.tableLicensePackageContents
        End Get
    End Property

    Public Overrides Function Clone() As Global.System.Data.DataSet
        Dim cln As DBLicense = CType(MyBase.Clone,DBLicense)
        cln.InitVars
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function

    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function

    Friend Overloads Sub InitVars()
        Me.InitVars(true)
    End Sub

    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.tableProducts = CType(MyBase.Tables("Products"),ProductsDataTable)
        If (initTable = true) AndAlso (Not (Me.tableProducts) Is Nothing) Then
            Me.tableProducts.InitVars
        End If
        Me.tableLicensePackages = CType(MyBase.Tables("LicensePackages"),LicensePackagesDataTable)
        If (initTable = true) AndAlso (Not (Me.tableLicensePackages) Is Nothing) Then
            Me.tableLicensePackages.InitVars
        End If
        Me.tableLicenseGroups = CType(MyBase.Tables("LicenseGroups"),LicenseGroupsDataTable)
        If (initTable = true) AndAlso (Not (Me.tableLicenseGroups) Is Nothing) Then
            Me.tableLicenseGroups.InitVars
        End If
        Me.tableProducts_SummaryForOrgId = CType(MyBase.Tables("Products_SummaryForOrgId"),Products_SummaryForOrgIdDataTable)
        If (initTable = true) AndAlso (Not (Me.tableProducts_SummaryForOrgId) Is Nothing) Then
            Me.tableProducts_SummaryForOrgId.InitVars
        End If
        Me.tableLicenseRequest = CType(MyBase.Tables("LicenseRequest"),LicenseRequestDataTable)
        If (initTable = true) AndAlso (Not (Me.tableLicenseRequest) Is Nothing) Then
            Me.tableLicenseRequest.InitVars
        End If
        Me.tableLicenses = CType(MyBase.Tables("Licenses"),LicensesDataTable)
        If (initTable = true) AndAlso (Not (Me.tableLicenses) Is Nothing) Then
            Me.tableLicenses.InitVars
        End If
        Me.tableActivations = CType(MyBase.Tables("Activations"),ActivationsDataTable)
        If (initTable = true) AndAlso (Not (Me.tableActivations) Is Nothing) Then
            Me.tableActivations.InitVars
        End If
        Me.tableLicensePackageContents = CType(MyBase.Tables("LicensePackageContents"),LicensePackageContentsDataTable)
        If (initTable = true) AndAlso (Not (Me.tableLicensePackageContents) Is Nothing) Then
            Me.tableLicensePackageContents.InitVars
        End If
        Me.relationFK_Licenses_Products = Me.Relations("FK_Licenses_Products")
        Me.relationFK_Activations_Licenses = Me.Relations("FK_Activations_Licenses")
        Me.relationFK_LicenseGroups_Products_SummaryForOrgId = Me.Relations("FK_LicenseGroups_Products_SummaryForOrgId")
        Me.relationFK_LicensePackages_LicenseGroups = Me.Relations("FK_LicensePackages_LicenseGroups")
    End Sub

    Private Sub InitClass()
        Me.DataSetName = "DBLicense"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/DBLicense.xsd"
        Me.EnforceConstraints = true
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        Me.tableProducts = New ProductsDataTable()
        MyBase.Tables.Add(Me.tableProducts)
        Me.tableLicensePackages = New LicensePackagesDataTable()
        MyBase.Tables.Add(Me.tableLicensePackages)
        Me.tableLicenseGroups = New LicenseGroupsDataTable()
        MyBase.Tables.Add(Me.tableLicenseGroups)
        Me.tableProducts_SummaryForOrgId = New Products_SummaryForOrgIdDataTable()
        MyBase.Tables.Add(Me.tableProducts_SummaryForOrgId)
        Me.tableLicenseRequest = New LicenseRequestDataTable()
        MyBase.Tables.Add(Me.tableLicenseRequest)
        Me.tableLicenses = New LicensesDataTable()
        MyBase.Tables.Add(Me.tableLicenses)
        Me.tableActivations = New ActivationsDataTable()
        MyBase.Tables.Add(Me.tableActivations)
        Me.tableLicensePackageContents = New LicensePackageContentsDataTable()
        MyBase.Tables.Add(Me.tableLicensePackageContents)
        Me.relationFK_Licenses_Products = New Global.System.Data.DataRelation("FK_Licenses_Products", New Global.System.Data.DataColumn() {Me.tableProducts.ProductIdColumn}, New Global.System.Data.DataColumn() {Me.tableLicenses.ProductIdColumn}, false)
        Me.Relations.Add(Me.relationFK_Licenses_Products)
        Me.relationFK_Activations_Licenses = New Global.System.Data.DataRelation("FK_Activations_Licenses", New Global.System.Data.DataColumn() {Me.tableLicenses.LicenseIdColumn}, New Global.System.Data.DataColumn() {Me.tableActivations.LicenseIdColumn}, false)
        Me.Relations.Add(Me.relationFK_Activations_Licenses)
        Me.relationFK_LicenseGroups_Products_SummaryForOrgId = New Global.System.Data.DataRelation("FK_LicenseGroups_Products_SummaryForOrgId", New Global.System.Data.DataColumn() {Me.tableLicenseGroups.LicenseGroupIdColumn}, New Global.System.Data.DataColumn() {Me.tableProducts_SummaryForOrgId.LicenseGroupIdColumn}, false)
        Me.Relations.Add(Me.relationFK_LicenseGroups_Products_SummaryForOrgId)
        Me.relationFK_LicensePackages_LicenseGroups = New Global.System.Data.DataRelation("FK_LicensePackages_LicenseGroups", New Global.System.Data.DataColumn() {Me.tableLicenseGroups.LicenseGroupIdColumn}, New Global.System.Data.DataColumn() {Me.tableLicensePackages.LicenseGroupIdColumn}, false)
        Me.Relations.Add(Me.relationFK_LicensePackages_LicenseGroups)
    End Sub

    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As Global.System.ComponentModel.CollectionChangeEventArgs)
        If (e.Action = Global.System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars
        End If
    End Sub

    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class ProductsDataTable

        Public Sub New()
            MyBase.New
            Me.TableName = "Products"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub

        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub

        Public ReadOnly Property ProductIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProductId
            End Get
        End Property

        Public ReadOnly Property ProductIntIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProductIntId
            End Get
        End Property

        Public ReadOnly Property ProductNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProductName
            End Get
        End Property

        Public ReadOnly Property ProductFullNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProductFullName
            End Get
        End Property

        Public ReadOnly Property PartNumPrefixColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPartNumPrefix
            End Get
        End Property

        Public ReadOnly Property TempActivationDaysColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTempActivationDays
            End Get
        End Property

    End Class

    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class Products_SummaryForOrgIdDataTable

        Public Sub New()
            MyBase.New
            Me.TableName = "Products_SummaryForOrgId"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub

        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub

        Public ReadOnly Property GroupNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGroupName
            End Get
        End Property

        Public ReadOnly Property LicenseGroupIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLicenseGroupId
            End Get
        End Property

        Public ReadOnly Property ProductFullNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProductFullName
            End Get
        End Property

        Public ReadOnly Property PrimaryProductColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPrimaryProduct
            End Get
        End Property

        Public ReadOnly Property ProductIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProductId
            End Get
        End Property

        Public ReadOnly Property ProductIntIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProductIntId
            End Get
        End Property

        Public ReadOnly Property TotalServersColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTotalServers
            End Get
        End Property

        Public ReadOnly Property TotalWorkstationsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTotalWorkstations
            End Get
        End Property

        Public ReadOnly Property TotalTrialServersColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTotalTrialServers
            End Get
        End Property

        Public ReadOnly Property TotalTrialWorkstationsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTotalTrialWorkstations
            End Get
        End Property

        Public ReadOnly Property TotalServersToUpgradeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTotalServersToUpgrade
            End Get
        End Property

        Public ReadOnly Property TotalWorkstationsToUpgradeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTotalWorkstationsToUpgrade
            End Get
        End Property

        Public ReadOnly Property NextExpireColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNextExpire
            End Get
        End Property

        Public ReadOnly Property ServersActivatedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnServersActivated
            End Get
        End Property

        Public ReadOnly Property WorkstationsActivatedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWorkstationsActivated
            End Get
        End Property

        Public ReadOnly Property ServersUpgradedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnServersUpgraded
            End Get
        End Property

        Public ReadOnly Property WorkstationsUpgradedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWorkstationsUpgraded
            End Get
        End Property

        Public ReadOnly Property Limit1UsageColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLimit1Usage
            End Get
        End Property

        Public ReadOnly Property Limit2UsageColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLimit2Usage
            End Get
        End Property

        Public ReadOnly Property Limit3UsageColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLimit3Usage
            End Get
        End Property

        Public ReadOnly Property Limit4UsageColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLimit4Usage
            End Get
        End Property

        <Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        Public Default ReadOnly Property Item(ByVal index As Integer) As Products_SummaryForOrgIdRow
            Get
                Return CType(Me.Rows(index),Products_SummaryForOrgIdRow)
            End Get
        End Property

        Public Event Products_SummaryForOrgIdRowChanging As Products_SummaryForOrgIdRowChangeEventHandler

        Public Event Products_SummaryForOrgIdRowChanged As Products_SummaryForOrgIdRowChangeEventHandler

        Public Event Products_SummaryForOrgIdRowDeleting As Products_SummaryForOrgIdRowChangeEventHandler

    End Class

    Partial Public Class LicenseGroupsDataTable

        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub

        Public ReadOnly Property LicenseGroupIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLicenseGroupId
            End Get
        End Property

        Public ReadOnly Property ContactPersonIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnContactPersonId
            End Get
        End Property

        Public ReadOnly Property OrgIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnOrgId
            End Get
        End Property

        Public ReadOnly Property GroupNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGroupName
            End Get
        End Property

        Public ReadOnly Property PrimaryProductIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPrimaryProductId
            End Get
        End Property

        Public ReadOnly Property PrimaryProductIntIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPrimaryProductIntId
            End Get
        End Property

        Public ReadOnly Property FlagsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFlags
            End Get
        End Property

        Public ReadOnly Property CreatedByColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCreatedBy
            End Get
        End Property

        Public ReadOnly Property CreateDateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCreateDate
            End Get
        End Property

        Public ReadOnly Property AlteredByColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlteredBy
            End Get
        End Property

        Public ReadOnly Property AlterDateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlterDate
            End Get
        End Property

        <Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        Public Default ReadOnly Property Item(ByVal index As Integer) As LicenseGroupsRow
            Get
                Return CType(Me.Rows(index),LicenseGroupsRow)
            End Get
        End Property

        Public Event LicenseGroupsRowChanging As LicenseGroupsRowChangeEventHandler

        Public Event LicenseGroupsRowChanged As LicenseGroupsRowChangeEventHandler

        Public Event LicenseGroupsRowDeleting As LicenseGroupsRowChangeEventHandler

        Public Event LicenseGroupsRowDeleted As LicenseGroupsRowChangeEventHandler

        Public Overloads Sub AddLicenseGroupsRow(ByVal row As LicenseGroupsRow)
            Me.Rows.Add(row)
        End Sub

        Public Overloads Function AddLicenseGroupsRow(ByVal LicenseGroupId As System.Guid, ByVal ContactPersonId As String, ByVal OrgId As String, ByVal GroupName As String, ByVal PrimaryProductId As System.Guid, ByVal PrimaryProductIntId As Integer, ByVal Flags As Integer, ByVal CreatedBy As String, ByVal CreateDate As Date, ByVal AlteredBy As String, ByVal AlterDate As Date) As LicenseGroupsRow
            Dim rowLicenseGroupsRow As LicenseGroupsRow = CType(Me.NewRow,LicenseGroupsRow)
            Dim columnValuesArray() As Object = New Object() {LicenseGroupId, ContactPersonId, OrgId, GroupName, PrimaryProductId, PrimaryProductIntId, Flags, CreatedBy, CreateDate, AlteredBy, AlterDate}
            rowLicenseGroupsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowLicenseGroupsRow)
            Return rowLicenseGroupsRow
        End Function

        Public Function FindByLicenseGroupId(ByVal LicenseGroupId As System.Guid) As LicenseGroupsRow
            Return CType(Me.Rows.Find(New Object() {LicenseGroupId}),LicenseGroupsRow)
        End Function

        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As LicenseGroupsDataTable = CType(MyBase.Clone,LicenseGroupsDataTable)
            cln.InitVars
            Return cln
        End Function

        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New LicenseGroupsDataTable()
        End Function

        Friend Sub InitVars()
            Me.columnLicenseGroupId = MyBase.Columns("LicenseGroupId")
            Me.columnContactPersonId = MyBase.Columns("ContactPersonId")
            Me.columnOrgId = MyBase.Columns("OrgId")
            Me.columnGroupName = MyBase.Columns("GroupName")
            Me.columnPrimaryProductId = MyBase.Columns("PrimaryProductId")
            Me.columnPrimaryProductIntId = MyBase.Columns("PrimaryProductIntId")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnCreatedBy = MyBase.Columns("CreatedBy")
            Me.columnCreateDate = MyBase.Columns("CreateDate")
            Me.columnAlteredBy = MyBase.Columns("AlteredBy")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
        End Sub

        Private Sub InitClass()
            Me.columnLicenseGroupId = New Global.System.Data.DataColumn("LicenseGroupId", GetType(Global.System.Guid), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLicenseGroupId)
            Me.columnContactPersonId = New Global.System.Data.DataColumn("ContactPersonId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnContactPersonId)
            Me.columnOrgId = New Global.System.Data.DataColumn("OrgId", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOrgId)
            Me.columnGroupName = New Global.System.Data.DataColumn("GroupName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGroupName)
            Me.columnPrimaryProductId = New Global.System.Data.DataColumn("PrimaryProductId", GetType(Global.System.Guid), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPrimaryProductId)
            Me.columnPrimaryProductIntId = New Global.System.Data.DataColumn("PrimaryProductIntId", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPrimaryProductIntId)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnCreatedBy = New Global.System.Data.DataColumn("CreatedBy", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCreatedBy)
            Me.columnCreateDate = New Global.System.Data.DataColumn("CreateDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCreateDate)
            Me.columnAlteredBy = New Global.System.Data.DataColumn("AlteredBy", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlteredBy)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnLicenseGroupId}, true))
            Me.columnLicenseGroupId.AllowDBNull = false
            Me.columnLicenseGroupId.Unique = true
            Me.columnContactPersonId.AllowDBNull = false
            Me.columnOrgId.AllowDBNull = false
            Me.columnGroupName.AllowDBNull = false
            Me.columnPrimaryProductId.AllowDBNull = false
            Me.columnPrimaryProductIntId.AllowDBNull = false
            Me.columnFlags.AllowDBNull = false
            Me.columnCreatedBy.AllowDBNull = false
            Me.columnCreateDate.AllowDBNull = false
            Me.columnAlteredBy.AllowDBNull = false
            Me.columnAlterDate.AllowDBNull = false
        End Sub

        Public Function NewLicenseGroupsRow() As LicenseGroupsRow
            Return CType(Me.NewRow,LicenseGroupsRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New LicenseGroupsRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(LicenseGroupsRow)
        End Function

        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.LicenseGroupsRowChangedEvent) Is Nothing) Then
                RaiseEvent LicenseGroupsRowChanged(Me, New LicenseGroupsRowChangeEvent(CType(e.Row,LicenseGroupsRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.LicenseGroupsRowChangingEvent) Is Nothing) Then
                RaiseEvent LicenseGroupsRowChanging(Me, New LicenseGroupsRowChangeEvent(CType(e.Row,LicenseGroupsRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.LicenseGroupsRowDeletedEvent) Is Nothing) Then
                RaiseEvent LicenseGroupsRowDeleted(Me, New LicenseGroupsRowChangeEvent(CType(e.Row,LicenseGroupsRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.LicenseGroupsRowDeletingEvent) Is Nothing) Then
                RaiseEvent LicenseGroupsRowDeleting(Me, New LicenseGroupsRowChangeEvent(CType(e.Row,LicenseGroupsRow), e.Action))
            End If
        End Sub

        Public Sub RemoveLicenseGroupsRow(ByVal row As LicenseGroupsRow)
            Me.Rows.Remove(row)
        End Sub

        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DBLicense = New DBLicense()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "LicenseGroupsDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0

                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))


                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If

                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class

    <Global.System.Serializable()>  _
    Partial Public Class LicensesDataTable
        Inherits Global.System.Data.TypedTableBase(Of LicensesRow)

        Private columnLicenseId As Global.System.Data.DataColumn

        Private columnProductId As Global.System.Data.DataColumn

        Private columnServersUpgraded As Global.System.Data.DataColumn

        Private columnWorkstationsUpgraded As Global.System.Data.DataColumn

        Public Sub New()
            MyBase.New
            Me.TableName = "Licenses"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub

        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub

        Public ReadOnly Property LicenseIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLicenseId
            End Get
        End Property

        Public ReadOnly Property ProductIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProductId
            End Get
        End Property

        Public ReadOnly Property ServersUpgradedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnServersUpgraded
            End Get
        End Property

        Public ReadOnly Property WorkstationsUpgradedColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWorkstationsUpgraded
            End Get
        End Property

        <Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        Public Default ReadOnly Property Item(ByVal index As Integer) As LicensesRow
            Get
                Return CType(Me.Rows(index),LicensesRow)
            End Get
        End Property

        Public Event LicensesRowChanging As LicensesRowChangeEventHandler

        Public Event LicensesRowChanged As LicensesRowChangeEventHandler

        Public Event LicensesRowDeleting As LicensesRowChangeEventHandler

        Public Event LicensesRowDeleted As LicensesRowChangeEventHandler

        Public Overloads Sub AddLicensesRow(ByVal row As LicensesRow)
            Me.Rows.Add(row)
        End Sub

        Public Overloads Function AddLicensesRow(ByVal LicenseId As System.Guid, ByVal parentProductsRowByFK_Licenses_Products As ProductsRow, ByVal ServersUpgraded As Integer, ByVal WorkstationsUpgraded As Integer) As LicensesRow
            Dim rowLicensesRow As LicensesRow = CType(Me.NewRow,LicensesRow)
            Dim columnValuesArray() As Object = New Object() {LicenseId, Nothing, ServersUpgraded, WorkstationsUpgraded}
            If (Not (parentProductsRowByFK_Licenses_Products) Is Nothing) Then
                columnValuesArray(1) = parentProductsRowByFK_Licenses_Products(0)
            End If
            rowLicensesRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowLicensesRow)
            Return rowLicensesRow
        End Function

        Public Function FindByLicenseId(ByVal LicenseId As System.Guid) As LicensesRow
            Return CType(Me.Rows.Find(New Object() {LicenseId}),LicensesRow)
        End Function

        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As LicensesDataTable = CType(MyBase.Clone,LicensesDataTable)
            cln.InitVars
            Return cln
        End Function

        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New LicensesDataTable()
        End Function

        Friend Sub InitVars()
            Me.columnLicenseId = MyBase.Columns("LicenseId")
            Me.columnProductId = MyBase.Columns("ProductId")
            Me.columnServersUpgraded = MyBase.Columns("ServersUpgraded")
            Me.columnWorkstationsUpgraded = MyBase.Columns("WorkstationsUpgraded")
        End Sub

        Private Sub InitClass()
            Me.columnLicenseId = New Global.System.Data.DataColumn("LicenseId", GetType(Global.System.Guid), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLicenseId)
            Me.columnProductId = New Global.System.Data.DataColumn("ProductId", GetType(Global.System.Guid), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProductId)
            Me.columnServersUpgraded = New Global.System.Data.DataColumn("ServersUpgraded", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServersUpgraded)
            Me.columnWorkstationsUpgraded = New Global.System.Data.DataColumn("WorkstationsUpgraded", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWorkstationsUpgraded)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnLicenseId}, true))
            Me.columnLicenseId.AllowDBNull = false
            Me.columnLicenseId.Unique = true
            Me.columnProductId.AllowDBNull = false
        End Sub

        Public Function NewLicensesRow() As LicensesRow
            Return CType(Me.NewRow,LicensesRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New LicensesRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(LicensesRow)
        End Function

        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.LicensesRowChangedEvent) Is Nothing) Then
                RaiseEvent LicensesRowChanged(Me, New LicensesRowChangeEvent(CType(e.Row,LicensesRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.LicensesRowChangingEvent) Is Nothing) Then
                RaiseEvent LicensesRowChanging(Me, New LicensesRowChangeEvent(CType(e.Row,LicensesRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.LicensesRowDeletedEvent) Is Nothing) Then
                RaiseEvent LicensesRowDeleted(Me, New LicensesRowChangeEvent(CType(e.Row,LicensesRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.LicensesRowDeletingEvent) Is Nothing) Then
                RaiseEvent LicensesRowDeleting(Me, New LicensesRowChangeEvent(CType(e.Row,LicensesRow), e.Action))
            End If
        End Sub

        Public Sub RemoveLicensesRow(ByVal row As LicensesRow)
            Me.Rows.Remove(row)
        End Sub

    End Class

    <Global.System.Serializable()>  _
    Partial Public Class ActivationsDataTable
        Inherits Global.System.Data.TypedTableBase(Of ActivationsRow)

        Private columnActivationId As Global.System.Data.DataColumn

        Private columnLicenseId As Global.System.Data.DataColumn

        Private columnIsValid As Global.System.Data.DataColumn

        Private columnServerCount As Global.System.Data.DataColumn

        Private columnWorkstationCount As Global.System.Data.DataColumn

        Private columnSystemId1 As Global.System.Data.DataColumn

        Private columnSystemId2 As Global.System.Data.DataColumn

        Private columnSystemId3 As Global.System.Data.DataColumn

        Private columnSystemId4 As Global.System.Data.DataColumn

        Private columnSystemId5 As Global.System.Data.DataColumn

        Private columnSystemIdValue1 As Global.System.Data.DataColumn

        Private columnSystemIdValue2 As Global.System.Data.DataColumn

        Private columnSystemIdValue3 As Global.System.Data.DataColumn

        Private columnSystemIdValue4 As Global.System.Data.DataColumn

        Private columnSystemIdValue5 As Global.System.Data.DataColumn

        Private columnLimit1 As Global.System.Data.DataColumn

        Private columnLimit2 As Global.System.Data.DataColumn

        Private columnLimit3 As Global.System.Data.DataColumn

        Private columnActivationDate As Global.System.Data.DataColumn

        Private columnExpiration As Global.System.Data.DataColumn

        Private columnFlags As Global.System.Data.DataColumn

        Private columnCreatedBy As Global.System.Data.DataColumn

        Private columnAlteredBy As Global.System.Data.DataColumn

        Private columnAlterDate As Global.System.Data.DataColumn

        Public Sub New()
            MyBase.New
            Me.TableName = "Activations"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub

        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub

        Public ReadOnly Property ActivationIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnActivationId
            End Get
        End Property

        Public ReadOnly Property LicenseIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLicenseId
            End Get
        End Property

        Public ReadOnly Property IsValidColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIsValid
            End Get
        End Property

        Public ReadOnly Property ServerCountColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnServerCount
            End Get
        End Property

        Public ReadOnly Property WorkstationCountColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWorkstationCount
            End Get
        End Property

        Public ReadOnly Property SystemId1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemId1
            End Get
        End Property

        Public ReadOnly Property SystemId2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemId2
            End Get
        End Property

        Public ReadOnly Property SystemId3Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemId3
            End Get
        End Property

        Public ReadOnly Property SystemId4Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemId4
            End Get
        End Property

        Public ReadOnly Property SystemId5Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemId5
            End Get
        End Property

        Public ReadOnly Property SystemIdValue1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemIdValue1
            End Get
        End Property

        Public ReadOnly Property SystemIdValue2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemIdValue2
            End Get
        End Property

        Public ReadOnly Property SystemIdValue3Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemIdValue3
            End Get
        End Property

        Public ReadOnly Property SystemIdValue4Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemIdValue4
            End Get
        End Property

        Public ReadOnly Property SystemIdValue5Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSystemIdValue5
            End Get
        End Property

        Public ReadOnly Property Limit1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnLimit1
            End Get
        End Property

        Public ReadOnly Property Limit2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnLimit2
            End Get
        End Property

        Public ReadOnly Property Limit3Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnLimit3
            End Get
        End Property

        Public ReadOnly Property ActivationDateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnActivationDate
            End Get
        End Property

        Public ReadOnly Property ExpirationColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnExpiration
            End Get
        End Property

        Public ReadOnly Property FlagsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFlags
            End Get
        End Property

        Public ReadOnly Property CreatedByColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCreatedBy
            End Get
        End Property

        Public ReadOnly Property AlteredByColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlteredBy
            End Get
        End Property

        Public ReadOnly Property AlterDateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAlterDate
            End Get
        End Property

        <Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        Public Default ReadOnly Property Item(ByVal index As Integer) As ActivationsRow
            Get
                Return CType(Me.Rows(index),ActivationsRow)
            End Get
        End Property

        Public Event ActivationsRowChanging As ActivationsRowChangeEventHandler

        Public Event ActivationsRowChanged As ActivationsRowChangeEventHandler

        Public Event ActivationsRowDeleting As ActivationsRowChangeEventHandler

        Public Event ActivationsRowDeleted As ActivationsRowChangeEventHandler

        Public Overloads Sub AddActivationsRow(ByVal row As ActivationsRow)
            Me.Rows.Add(row)
        End Sub

        Public Overloads Function AddActivationsRow(ByVal ActivationId As System.Guid, ByVal parentLicensesRowByFK_Activations_Licenses As LicensesRow, ByVal IsValid As Boolean, ByVal ServerCount As Short, ByVal WorkstationCount As Short, ByVal SystemId1 As Short, ByVal SystemId2 As Short, ByVal SystemId3 As Short, ByVal SystemId4 As Short, ByVal SystemId5 As Short, ByVal SystemIdValue1 As String, ByVal SystemIdValue2 As String, ByVal SystemIdValue3 As String, ByVal SystemIdValue4 As String, ByVal SystemIdValue5 As String, ByVal Limit1 As Decimal, ByVal Limit2 As Decimal, ByVal Limit3 As Decimal, ByVal ActivationDate As Date, ByVal Expiration As Date, ByVal Flags As Integer, ByVal CreatedBy As String, ByVal AlteredBy As String, ByVal AlterDate As Date) As ActivationsRow
            Dim rowActivationsRow As ActivationsRow = CType(Me.NewRow,ActivationsRow)
            Dim columnValuesArray() As Object = New Object() {ActivationId, Nothing, IsValid, ServerCount, WorkstationCount, SystemId1, SystemId2, SystemId3, SystemId4, SystemId5, SystemIdValue1, SystemIdValue2, SystemIdValue3, SystemIdValue4, SystemIdValue5, Limit1, Limit2, Limit3, ActivationDate, Expiration, Flags, CreatedBy, AlteredBy, AlterDate}
            If (Not (parentLicensesRowByFK_Activations_Licenses) Is Nothing) Then
                columnValuesArray(1) = parentLicensesRowByFK_Activations_Licenses(0)
            End If
            rowActivationsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowActivationsRow)
            Return rowActivationsRow
        End Function

        Public Function FindByActivationId(ByVal ActivationId As System.Guid) As ActivationsRow
            Return CType(Me.Rows.Find(New Object() {ActivationId}),ActivationsRow)
        End Function

        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As ActivationsDataTable = CType(MyBase.Clone,ActivationsDataTable)
            cln.InitVars
            Return cln
        End Function

        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New ActivationsDataTable()
        End Function

        Friend Sub InitVars()
            Me.columnActivationId = MyBase.Columns("ActivationId")
            Me.columnLicenseId = MyBase.Columns("LicenseId")
            Me.columnIsValid = MyBase.Columns("IsValid")
            Me.columnServerCount = MyBase.Columns("ServerCount")
            Me.columnWorkstationCount = MyBase.Columns("WorkstationCount")
            Me.columnSystemId1 = MyBase.Columns("SystemId1")
            Me.columnSystemId2 = MyBase.Columns("SystemId2")
            Me.columnSystemId3 = MyBase.Columns("SystemId3")
            Me.columnSystemId4 = MyBase.Columns("SystemId4")
            Me.columnSystemId5 = MyBase.Columns("SystemId5")
            Me.columnSystemIdValue1 = MyBase.Columns("SystemIdValue1")
            Me.columnSystemIdValue2 = MyBase.Columns("SystemIdValue2")
            Me.columnSystemIdValue3 = MyBase.Columns("SystemIdValue3")
            Me.columnSystemIdValue4 = MyBase.Columns("SystemIdValue4")
            Me.columnSystemIdValue5 = MyBase.Columns("SystemIdValue5")
            Me.columnLimit1 = MyBase.Columns("Limit1")
            Me.columnLimit2 = MyBase.Columns("Limit2")
            Me.columnLimit3 = MyBase.Columns("Limit3")
            Me.columnActivationDate = MyBase.Columns("ActivationDate")
            Me.columnExpiration = MyBase.Columns("Expiration")
            Me.columnFlags = MyBase.Columns("Flags")
            Me.columnCreatedBy = MyBase.Columns("CreatedBy")
            Me.columnAlteredBy = MyBase.Columns("AlteredBy")
            Me.columnAlterDate = MyBase.Columns("AlterDate")
        End Sub

        Private Sub InitClass()
            Me.columnActivationId = New Global.System.Data.DataColumn("ActivationId", GetType(Global.System.Guid), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnActivationId)
            Me.columnLicenseId = New Global.System.Data.DataColumn("LicenseId", GetType(Global.System.Guid), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLicenseId)
            Me.columnIsValid = New Global.System.Data.DataColumn("IsValid", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsValid)
            Me.columnServerCount = New Global.System.Data.DataColumn("ServerCount", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnServerCount)
            Me.columnWorkstationCount = New Global.System.Data.DataColumn("WorkstationCount", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWorkstationCount)
            Me.columnSystemId1 = New Global.System.Data.DataColumn("SystemId1", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemId1)
            Me.columnSystemId2 = New Global.System.Data.DataColumn("SystemId2", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemId2)
            Me.columnSystemId3 = New Global.System.Data.DataColumn("SystemId3", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemId3)
            Me.columnSystemId4 = New Global.System.Data.DataColumn("SystemId4", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemId4)
            Me.columnSystemId5 = New Global.System.Data.DataColumn("SystemId5", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemId5)
            Me.columnSystemIdValue1 = New Global.System.Data.DataColumn("SystemIdValue1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemIdValue1)
            Me.columnSystemIdValue2 = New Global.System.Data.DataColumn("SystemIdValue2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemIdValue2)
            Me.columnSystemIdValue3 = New Global.System.Data.DataColumn("SystemIdValue3", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemIdValue3)
            Me.columnSystemIdValue4 = New Global.System.Data.DataColumn("SystemIdValue4", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemIdValue4)
            Me.columnSystemIdValue5 = New Global.System.Data.DataColumn("SystemIdValue5", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSystemIdValue5)
            Me.columnLimit1 = New Global.System.Data.DataColumn("Limit1", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLimit1)
            Me.columnLimit2 = New Global.System.Data.DataColumn("Limit2", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLimit2)
            Me.columnLimit3 = New Global.System.Data.DataColumn("Limit3", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLimit3)
            Me.columnActivationDate = New Global.System.Data.DataColumn("ActivationDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnActivationDate)
            Me.columnExpiration = New Global.System.Data.DataColumn("Expiration", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnExpiration)
            Me.columnFlags = New Global.System.Data.DataColumn("Flags", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFlags)
            Me.columnCreatedBy = New Global.System.Data.DataColumn("CreatedBy", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCreatedBy)
            Me.columnAlteredBy = New Global.System.Data.DataColumn("AlteredBy", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlteredBy)
            Me.columnAlterDate = New Global.System.Data.DataColumn("AlterDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAlterDate)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnActivationId}, true))
            Me.columnActivationId.AllowDBNull = false
            Me.columnActivationId.Unique = true
            Me.columnLicenseId.AllowDBNull = false
            Me.columnIsValid.AllowDBNull = false
            Me.columnServerCount.AllowDBNull = false
            Me.columnWorkstationCount.AllowDBNull = false
            Me.columnSystemId1.AllowDBNull = false
            Me.columnSystemId2.AllowDBNull = false
            Me.columnSystemId3.AllowDBNull = false
            Me.columnSystemId4.AllowDBNull = false
            Me.columnSystemId5.AllowDBNull = false
            Me.columnSystemIdValue1.AllowDBNull = false
            Me.columnSystemIdValue2.AllowDBNull = false
            Me.columnSystemIdValue3.AllowDBNull = false
            Me.columnSystemIdValue4.AllowDBNull = false
            Me.columnSystemIdValue5.AllowDBNull = false
            Me.columnLimit1.AllowDBNull = false
            Me.columnLimit2.AllowDBNull = false
            Me.columnLimit3.AllowDBNull = false
            Me.columnActivationDate.AllowDBNull = false
            Me.columnExpiration.AllowDBNull = false
            Me.columnFlags.AllowDBNull = false
            Me.columnCreatedBy.AllowDBNull = false
            Me.columnAlteredBy.AllowDBNull = false
            Me.columnAlterDate.AllowDBNull = false
        End Sub

        Public Function NewActivationsRow() As ActivationsRow
            Return CType(Me.NewRow,ActivationsRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New ActivationsRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(ActivationsRow)
        End Function

        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.ActivationsRowChangedEvent) Is Nothing) Then
                RaiseEvent ActivationsRowChanged(Me, New ActivationsRowChangeEvent(CType(e.Row,ActivationsRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.ActivationsRowChangingEvent) Is Nothing) Then
                RaiseEvent ActivationsRowChanging(Me, New ActivationsRowChangeEvent(CType(e.Row,ActivationsRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.ActivationsRowDeletedEvent) Is Nothing) Then
                RaiseEvent ActivationsRowDeleted(Me, New ActivationsRowChangeEvent(CType(e.Row,ActivationsRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.ActivationsRowDeletingEvent) Is Nothing) Then
                RaiseEvent ActivationsRowDeleting(Me, New ActivationsRowChangeEvent(CType(e.Row,ActivationsRow), e.Action))
            End If
        End Sub

        Public Sub RemoveActivationsRow(ByVal row As ActivationsRow)
            Me.Rows.Remove(row)
        End Sub

    End Class

    <Global.System.Serializable()>  _
    Partial Public Class LicensePackageContentsDataTable
        Inherits Global.System.Data.TypedTableBase(Of LicensePackageContentsRow)

        Private columnPackageId As Global.System.Data.DataColumn

        Private columnPackageContents As Global.System.Data.DataColumn

        Public Sub New()
            MyBase.New
            Me.TableName = "LicensePackageContents"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub

        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub

        Public ReadOnly Property PackageIdColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPackageId
            End Get
        End Property

        Public ReadOnly Property PackageContentsColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPackageContents
            End Get
        End Property

        <Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        Public Default ReadOnly Property Item(ByVal index As Integer) As LicensePackageContentsRow
            Get
                Return CType(Me.Rows(index),LicensePackageContentsRow)
            End Get
        End Property

        Public Event LicensePackageContentsRowChanging As LicensePackageContentsRowChangeEventHandler

        Public Event LicensePackageContentsRowChanged As LicensePackageContentsRowChangeEventHandler

        Public Event LicensePackageContentsRowDeleting As LicensePackageContentsRowChangeEventHandler

        Public Event LicensePackageContentsRowDeleted As LicensePackageContentsRowChangeEventHandler

        Public Overloads Sub AddLicensePackageContentsRow(ByVal row As LicensePackageContentsRow)
            Me.Rows.Add(row)
        End Sub

        Public Overloads Function AddLicensePackageContentsRow(ByVal PackageId As System.Guid, ByVal PackageContents As String) As LicensePackageContentsRow
            Dim rowLicensePackageContentsRow As LicensePackageContentsRow = CType(Me.NewRow,LicensePackageContentsRow)
            Dim columnValuesArray() As Object = New Object() {PackageId, PackageContents}
            rowLicensePackageContentsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowLicensePackageContentsRow)
            Return rowLicensePackageContentsRow
        End Function

        Public Function FindByPackageId(ByVal PackageId As System.Guid) As LicensePackageContentsRow
            Return CType(Me.Rows.Find(New Object() {PackageId}),LicensePackageContentsRow)
        End Function

        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As LicensePackageContentsDataTable = CType(MyBase.Clone,LicensePackageContentsDataTable)
            cln.InitVars
            Return cln
        End Function

        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New LicensePackageContentsDataTable()
        End Function

        Friend Sub InitVars()
            Me.columnPackageId = MyBase.Columns("PackageId")
            Me.columnPackageContents = MyBase.Columns("PackageContents")
        End Sub

        Private Sub InitClass()
            Me.columnPackageId = New Global.System.Data.DataColumn("PackageId", GetType(Global.System.Guid), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPackageId)
            Me.columnPackageContents = New Global.System.Data.DataColumn("PackageContents", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPackageContents)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnPackageId}, true))
            Me.columnPackageId.AllowDBNull = false
            Me.columnPackageId.Unique = true
        End Sub

        Public Function NewLicensePackageContentsRow() As LicensePackageContentsRow
            Return CType(Me.NewRow,LicensePackageContentsRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New LicensePackageContentsRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(LicensePackageContentsRow)
        End Function

        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.LicensePackageContentsRowChangedEvent) Is Nothing) Then
                RaiseEvent LicensePackageContentsRowChanged(Me, New LicensePackageContentsRowChangeEvent(CType(e.Row,LicensePackageContentsRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.LicensePackageContentsRowChangingEvent) Is Nothing) Then
                RaiseEvent LicensePackageContentsRowChanging(Me, New LicensePackageContentsRowChangeEvent(CType(e.Row,LicensePackageContentsRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.LicensePackageContentsRowDeletedEvent) Is Nothing) Then
                RaiseEvent LicensePackageContentsRowDeleted(Me, New LicensePackageContentsRowChangeEvent(CType(e.Row,LicensePackageContentsRow), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.LicensePackageContentsRowDeletingEvent) Is Nothing) Then
                RaiseEvent LicensePackageContentsRowDeleting(Me, New LicensePackageContentsRowChangeEvent(CType(e.Row,LicensePackageContentsRow), e.Action))
            End If
        End Sub

        Public Sub RemoveLicensePackageContentsRow(ByVal row As LicensePackageContentsRow)
            Me.Rows.Remove(row)
        End Sub

    End Class

    Partial Public Class LicenseGroupsRow
        Inherits Global.System.Data.DataRow

        Private tableLicenseGroups As LicenseGroupsDataTable

        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableLicenseGroups = CType(Me.Table,LicenseGroupsDataTable)
        End Sub

        Public Property LicenseGroupId() As System.Guid
            Get
                Dim ret As Object = Me(Me.tableLicenseGroups.LicenseGroupIdColumn)
                If (ret Is Nothing) Then
                    Return New System.Guid()
                Else
                    Return DirectCast(ret,System.Guid)
                End If
            End Get
            Set
                Me(Me.tableLicenseGroups.LicenseGroupIdColumn) = value
            End Set
        End Property

        Public Property ContactPersonId() As String
            Get
                Return CType(Me(Me.tableLicenseGroups.ContactPersonIdColumn),String)
            End Get
            Set
                Me(Me.tableLicenseGroups.ContactPersonIdColumn) = value
            End Set
        End Property

        Public Property OrgId() As String
            Get
                Return CType(Me(Me.tableLicenseGroups.OrgIdColumn),String)
            End Get
            Set
                Me(Me.tableLicenseGroups.OrgIdColumn) = value
            End Set
        End Property

        Public Property GroupName() As String
            Get
                Return CType(Me(Me.tableLicenseGroups.GroupNameColumn),String)
            End Get
            Set
                Me(Me.tableLicenseGroups.GroupNameColumn) = value
            End Set
        End Property

        Public Property PrimaryProductId() As System.Guid
            Get
                Dim ret As Object = Me(Me.tableLicenseGroups.PrimaryProductIdColumn)
                If (ret Is Nothing) Then
                    Return New System.Guid()
                Else
                    Return DirectCast(ret,System.Guid)
                End If
            End Get
            Set
                Me(Me.tableLicenseGroups.PrimaryProductIdColumn) = value
            End Set
        End Property

        Public Property PrimaryProductIntId() As Integer
            Get
                Return CType(Me(Me.tableLicenseGroups.PrimaryProductIntIdColumn),Integer)
            End Get
            Set
                Me(Me.tableLicenseGroups.PrimaryProductIntIdColumn) = value
            End Set
        End Property

        Public Property Flags() As Integer
            Get
                Return CType(Me(Me.tableLicenseGroups.FlagsColumn),Integer)
            End Get
            Set
                Me(Me.tableLicenseGroups.FlagsColumn) = value
            End Set
        End Property

        Public Property CreatedBy() As String
            Get
                Return CType(Me(Me.tableLicenseGroups.CreatedByColumn),String)
            End Get
            Set
                Me(Me.tableLicenseGroups.CreatedByColumn) = value
            End Set
        End Property

        Public Property CreateDate() As Date
            Get
                Return CType(Me(Me.tableLicenseGroups.CreateDateColumn),Date)
            End Get
            Set
                Me(Me.tableLicenseGroups.CreateDateColumn) = value
            End Set
        End Property

        Public Property AlteredBy() As String
            Get
                Return CType(Me(Me.tableLicenseGroups.AlteredByColumn),String)
            End Get
            Set
                Me(Me.tableLicenseGroups.AlteredByColumn) = value
            End Set
        End Property

        Public Property AlterDate() As Date
            Get
                Return CType(Me(Me.tableLicenseGroups.AlterDateColumn),Date)
            End Get
            Set
                Me(Me.tableLicenseGroups.AlterDateColumn) = value
            End Set
        End Property

        Public Function GetProducts_SummaryForOrgIdRows() As Products_SummaryForOrgIdRow()
            If (Me.Table.ChildRelations("FK_LicenseGroups_Products_SummaryForOrgId") Is Nothing) Then
                Return New Products_SummaryForOrgIdRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("FK_LicenseGroups_Products_SummaryForOrgId")),Products_SummaryForOrgIdRow())
            End If
        End Function

        Public Function GetLicensePackagesRows() As LicensePackagesRow()
            If (Me.Table.ChildRelations("FK_LicensePackages_LicenseGroups") Is Nothing) Then
                Return New LicensePackagesRow(-1) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("FK_LicensePackages_LicenseGroups")),LicensePackagesRow())
            End If
        End Function

    End Class

    Partial Public Class LicenseRequestRow
        Inherits Global.System.Data.DataRow

        Private tableLicenseRequest As LicenseRequestDataTable

        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableLicenseRequest = CType(Me.Table,LicenseRequestDataTable)
        End Sub

        Public Property RequestType() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.RequestTypeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'RequestType' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.RequestTypeColumn) = value
            End Set
        End Property

        Public Property CultureName() As String
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.CultureNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'CultureName' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.CultureNameColumn) = value
            End Set
        End Property

        Public Property LoginName() As String
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.LoginNameColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LoginName' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.LoginNameColumn) = value
            End Set
        End Property

        Public Property LoginPswd() As String
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.LoginPswdColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'LoginPswd' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.LoginPswdColumn) = value
            End Set
        End Property

        Public Property RequestIP() As String
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.RequestIPColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'RequestIP' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.RequestIPColumn) = value
            End Set
        End Property

        Public Property Comment() As String
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.CommentColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Comment' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.CommentColumn) = value
            End Set
        End Property

        Public Property Flags() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.FlagsColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Flags' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.FlagsColumn) = value
            End Set
        End Property

        Public Property ResultCode() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.ResultCodeColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ResultCode' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.ResultCodeColumn) = value
            End Set
        End Property

        Public Property ResultMessage() As String
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.ResultMessageColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ResultMessage' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.ResultMessageColumn) = value
            End Set
        End Property

        Public Property DBDateZero() As Date
            Get
                Try 
                    Return CType(Me(Me.tableLicenseRequest.DBDateZeroColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DBDateZero' in table 'LicenseRequest' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenseRequest.DBDateZeroColumn) = value
            End Set
        End Property

        Public Function IsRequestTypeNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.RequestTypeColumn)
        End Function

        Public Sub SetRequestTypeNull()
            Me(Me.tableLicenseRequest.RequestTypeColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsCultureNameNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.CultureNameColumn)
        End Function

        Public Sub SetCultureNameNull()
            Me(Me.tableLicenseRequest.CultureNameColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsLoginNameNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.LoginNameColumn)
        End Function

        Public Sub SetLoginNameNull()
            Me(Me.tableLicenseRequest.LoginNameColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsLoginPswdNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.LoginPswdColumn)
        End Function

        Public Sub SetLoginPswdNull()
            Me(Me.tableLicenseRequest.LoginPswdColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsRequestIPNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.RequestIPColumn)
        End Function

        Public Sub SetRequestIPNull()
            Me(Me.tableLicenseRequest.RequestIPColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsCommentNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.CommentColumn)
        End Function

        Public Sub SetCommentNull()
            Me(Me.tableLicenseRequest.CommentColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsFlagsNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.FlagsColumn)
        End Function

        Public Sub SetFlagsNull()
            Me(Me.tableLicenseRequest.FlagsColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsResultCodeNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.ResultCodeColumn)
        End Function

        Public Sub SetResultCodeNull()
            Me(Me.tableLicenseRequest.ResultCodeColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsResultMessageNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.ResultMessageColumn)
        End Function

        Public Sub SetResultMessageNull()
            Me(Me.tableLicenseRequest.ResultMessageColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsDBDateZeroNull() As Boolean
            Return Me.IsNull(Me.tableLicenseRequest.DBDateZeroColumn)
        End Function

        Public Sub SetDBDateZeroNull()
            Me(Me.tableLicenseRequest.DBDateZeroColumn) = Global.System.Convert.DBNull
        End Sub

    End Class

    Partial Public Class LicensePackagesRow
        Inherits Global.System.Data.DataRow

        Public Property CreatedByOrgId() As String
            Get
                Return CType(Me(Me.tableLicensePackages.CreatedByOrgIdColumn),String)
            End Get
            Set
                Me(Me.tableLicensePackages.CreatedByOrgIdColumn) = value
            End Set
        End Property

        Public Property CreatedBy() As String
            Get
                Return CType(Me(Me.tableLicensePackages.CreatedByColumn),String)
            End Get
            Set
                Me(Me.tableLicensePackages.CreatedByColumn) = value
            End Set
        End Property

        Public Property CreateDate() As Date
            Get
                Return CType(Me(Me.tableLicensePackages.CreateDateColumn),Date)
            End Get
            Set
                Me(Me.tableLicensePackages.CreateDateColumn) = value
            End Set
        End Property

        Public Property PublicKey() As String
            Get
                Return CType(Me(Me.tableLicensePackages.PublicKeyColumn),String)
            End Get
            Set
                Me(Me.tableLicensePackages.PublicKeyColumn) = value
            End Set
        End Property

        Public Property Flags() As Integer
            Get
                Return CType(Me(Me.tableLicensePackages.FlagsColumn),Integer)
            End Get
            Set
                Me(Me.tableLicensePackages.FlagsColumn) = value
            End Set
        End Property

        Public Property DBDateZero() As Date
            Get
                Try 
                    Return CType(Me(Me.tableLicensePackages.DBDateZeroColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'DBDateZero' in table 'LicensePackages' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicensePackages.DBDateZeroColumn) = value
            End Set
        End Property

        Public Property LicenseGroupsRow() As LicenseGroupsRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("FK_LicensePackages_LicenseGroups")),LicenseGroupsRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("FK_LicensePackages_LicenseGroups"))
            End Set
        End Property

        Public Function IsDBDateZeroNull() As Boolean
            Return Me.IsNull(Me.tableLicensePackages.DBDateZeroColumn)
        End Function

        Public Sub SetDBDateZeroNull()
            Me(Me.tableLicensePackages.DBDateZeroColumn) = Global.System.Convert.DBNull
        End Sub

    End Class

    Partial Public Class LicensesRow
        Inherits Global.System.Data.DataRow

        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableLicenses = CType(Me.Table,LicensesDataTable)
        End Sub

        Public Property LicenseId() As System.Guid
            Get
                Dim ret As Object = Me(Me.tableLicenses.LicenseIdColumn)
                If (ret Is Nothing) Then
                    Return New System.Guid()
                Else
                    Return DirectCast(ret,System.Guid)
                End If
            End Get
            Set
                Me(Me.tableLicenses.LicenseIdColumn) = value
            End Set
        End Property

        Public Property ProductId() As System.Guid
            Get
                Dim ret As Object = Me(Me.tableLicenses.ProductIdColumn)
                If (ret Is Nothing) Then
                    Return New System.Guid()
                Else
                    Return DirectCast(ret,System.Guid)
                End If
            End Get
            Set
                Me(Me.tableLicenses.ProductIdColumn) = value
            End Set
        End Property

        Public Property ServersUpgraded() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableLicenses.ServersUpgradedColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'ServersUpgraded' in table 'Licenses' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenses.ServersUpgradedColumn) = value
            End Set
        End Property

        Public Property WorkstationsUpgraded() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableLicenses.WorkstationsUpgradedColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'WorkstationsUpgraded' in table 'Licenses' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableLicenses.WorkstationsUpgradedColumn) = value
            End Set
        End Property

    End Class

    Partial Public Class Products_SummaryForOrgIdRow
        Inherits Global.System.Data.DataRow

        Public Property Limit1Usage() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.Limit1UsageColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Limit1Usage' in table 'Products_SummaryForOrgId' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.Limit1UsageColumn) = value
            End Set
        End Property

        Public Property Limit2Usage() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.Limit2UsageColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Limit2Usage' in table 'Products_SummaryForOrgId' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.Limit2UsageColumn) = value
            End Set
        End Property

        Public Property Limit3Usage() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.Limit3UsageColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Limit3Usage' in table 'Products_SummaryForOrgId' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.Limit3UsageColumn) = value
            End Set
        End Property

        Public Property Limit4Usage() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableProducts_SummaryForOrgId.Limit4UsageColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("The value for column 'Limit4Usage' in table 'Products_SummaryForOrgId' is DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableProducts_SummaryForOrgId.Limit4UsageColumn) = value
            End Set
        End Property

        Public Property LicenseGroupsRow() As LicenseGroupsRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("FK_LicenseGroups_Products_SummaryForOrgId")),LicenseGroupsRow)
            End Get
            Set
                Me.SetParentRow(value, Me.Table.ParentRelations("FK_LicenseGroups_Products_SummaryForOrgId"))
            End Set
        End Property

        Public Function IsGroupNameNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.GroupNameColumn)
        End Function

        Public Sub SetGroupNameNull()
            Me(Me.tableProducts_SummaryForOrgId.GroupNameColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsTotalServersNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.TotalServersColumn)
        End Function

        Public Sub SetTotalServersNull()
            Me(Me.tableProducts_SummaryForOrgId.TotalServersColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsTotalWorkstationsNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.TotalWorkstationsColumn)
        End Function

        Public Sub SetTotalWorkstationsNull()
            Me(Me.tableProducts_SummaryForOrgId.TotalWorkstationsColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsTotalTrialServersNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.TotalTrialServersColumn)
        End Function

        Public Sub SetTotalTrialServersNull()
            Me(Me.tableProducts_SummaryForOrgId.TotalTrialServersColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsTotalTrialWorkstationsNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.TotalTrialWorkstationsColumn)
        End Function

        Public Sub SetTotalTrialWorkstationsNull()
            Me(Me.tableProducts_SummaryForOrgId.TotalTrialWorkstationsColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsTotalServersToUpgradeNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.TotalServersToUpgradeColumn)
        End Function

        Public Sub SetTotalServersToUpgradeNull()
            Me(Me.tableProducts_SummaryForOrgId.TotalServersToUpgradeColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsTotalWorkstationsToUpgradeNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.TotalWorkstationsToUpgradeColumn)
        End Function

        Public Sub SetTotalWorkstationsToUpgradeNull()
            Me(Me.tableProducts_SummaryForOrgId.TotalWorkstationsToUpgradeColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsNextExpireNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.NextExpireColumn)
        End Function

        Public Sub SetNextExpireNull()
            Me(Me.tableProducts_SummaryForOrgId.NextExpireColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsServersActivatedNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.ServersActivatedColumn)
        End Function

        Public Sub SetServersActivatedNull()
            Me(Me.tableProducts_SummaryForOrgId.ServersActivatedColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsWorkstationsActivatedNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.WorkstationsActivatedColumn)
        End Function

        Public Sub SetWorkstationsActivatedNull()
            Me(Me.tableProducts_SummaryForOrgId.WorkstationsActivatedColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsServersUpgradedNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.ServersUpgradedColumn)
        End Function

        Public Sub SetServersUpgradedNull()
            Me(Me.tableProducts_SummaryForOrgId.ServersUpgradedColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsWorkstationsUpgradedNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.WorkstationsUpgradedColumn)
        End Function

        Public Sub SetWorkstationsUpgradedNull()
            Me(Me.tableProducts_SummaryForOrgId.WorkstationsUpgradedColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsLimit1UsageNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.Limit1UsageColumn)
        End Function

        Public Sub SetLimit1UsageNull()
            Me(Me.tableProducts_SummaryForOrgId.Limit1UsageColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsLimit2UsageNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.Limit2UsageColumn)
        End Function

        Public Sub SetLimit2UsageNull()
            Me(Me.tableProducts_SummaryForOrgId.Limit2UsageColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsLimit3UsageNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.Limit3UsageColumn)
        End Function

        Public Sub SetLimit3UsageNull()
            Me(Me.tableProducts_SummaryForOrgId.Limit3UsageColumn) = Global.System.Convert.DBNull
        End Sub

        Public Function IsLimit4UsageNull() As Boolean
            Return Me.IsNull(Me.tableProducts_SummaryForOrgId.Limit4UsageColumn)
        End Function

        Public Sub SetLimit4UsageNull()
            Me(Me.tableProducts_SummaryForOrgId.Limit4UsageColumn) = Global.System.Convert.DBNull
        End Sub

    End Class

    Public Delegate Sub ProductsRowChangeEventHandler(ByVal sender As Object, ByVal e As ProductsRowChangeEvent)

    Public Class ProductsRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As ProductsRow

        Private eventAction As Global.System.Data.DataRowAction

        Public Sub New(ByVal row As ProductsRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As ProductsRow
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    Public Delegate Sub LicensePackagesRowChangeEventHandler(ByVal sender As Object, ByVal e As LicensePackagesRowChangeEvent)

    Public Class LicensePackagesRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As LicensePackagesRow

        Private eventAction As Global.System.Data.DataRowAction

        Public Sub New(ByVal row As LicensePackagesRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As LicensePackagesRow
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    Public Delegate Sub LicenseGroupsRowChangeEventHandler(ByVal sender As Object, ByVal e As LicenseGroupsRowChangeEvent)

    Public Class LicenseGroupsRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As LicenseGroupsRow

        Private eventAction As Global.System.Data.DataRowAction

        Public Sub New(ByVal row As LicenseGroupsRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As LicenseGroupsRow
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    Public Delegate Sub Products_SummaryForOrgIdRowChangeEventHandler(ByVal sender As Object, ByVal e As Products_SummaryForOrgIdRowChangeEvent)

    Public Class Products_SummaryForOrgIdRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As Products_SummaryForOrgIdRow

        Private eventAction As Global.System.Data.DataRowAction

        Public Sub New(ByVal row As Products_SummaryForOrgIdRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As Products_SummaryForOrgIdRow
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    Public Delegate Sub LicenseRequestRowChangeEventHandler(ByVal sender As Object, ByVal e As LicenseRequestRowChangeEvent)

    Public Class LicenseRequestRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As LicenseRequestRow

        Private eventAction As Global.System.Data.DataRowAction

        Public Sub New(ByVal row As LicenseRequestRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As LicenseRequestRow
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    Public Delegate Sub LicensesRowChangeEventHandler(ByVal sender As Object, ByVal e As LicensesRowChangeEvent)

    Public Class LicensesRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As LicensesRow

        Private eventAction As Global.System.Data.DataRowAction

        Public Sub New(ByVal row As LicensesRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As LicensesRow
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    Public Delegate Sub ActivationsRowChangeEventHandler(ByVal sender As Object, ByVal e As ActivationsRowChangeEvent)

    Public Class ActivationsRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As ActivationsRow

        Private eventAction As Global.System.Data.DataRowAction

        Public Sub New(ByVal row As ActivationsRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As ActivationsRow
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    Public Delegate Sub LicensePackageContentsRowChangeEventHandler(ByVal sender As Object, ByVal e As LicensePackageContentsRowChangeEvent)

    Public Class LicensePackageContentsRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As LicensePackageContentsRow

        Private eventAction As Global.System.Data.DataRowAction

        Public Sub New(ByVal row As LicensePackageContentsRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As LicensePackageContentsRow
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
