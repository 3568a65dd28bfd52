Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Admin

Namespace Inventory

    ''' <summary>
    ''' Editable product ([ic].[Product]). Its child lists (locations, prices, suppliers, units of
    ''' measure, customers, associates, alternates and barcodes) load on first access and are saved
    ''' with the product, each child receiving the product's Id.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Product
        Inherits CalvefenBusinessBase(Of Product)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.Code)
        <Validation.Required()>
        <Validation.StringLength(25)>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.Description)
        <Validation.Required()>
        <Validation.StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.ExtendedDescription)
        <Validation.StringLength(100)>
        Public Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ExtendedDescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.IsActive)
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.SortCodeId)
        Public Property SortCodeId() As Integer
            Get
                Return GetProperty(_SortCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortCodeIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.Group)
        <Validation.Required()>
        Public Property Group() As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_GroupProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PostingMethodProperty As PropertyInfo(Of InventoryPostByMethod) = RegisterProperty(Of InventoryPostByMethod)(Function(f) f.PostingMethod)
        Public Property PostingMethod() As InventoryPostByMethod
            Get
                Return GetProperty(_PostingMethodProperty)
            End Get
            Set(ByVal value As InventoryPostByMethod)
                SetProperty(_PostingMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostingMethodProperty As PropertyInfo(Of InventoryCostingMethod) = RegisterProperty(Of InventoryCostingMethod)(Function(f) f.CostingMethod)
        Public Property CostingMethod() As InventoryCostingMethod
            Get
                Return GetProperty(_CostingMethodProperty)
            End Get
            Set(ByVal value As InventoryCostingMethod)
                SetProperty(_CostingMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IsDiminishingStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.IsDiminishingStock)
        Public Property IsDiminishingStock() As Boolean
            Get
                Return GetProperty(_IsDiminishingStockProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsDiminishingStockProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IsSerialTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.IsSerialTracked)
        Public Property IsSerialTracked() As Boolean
            Get
                Return GetProperty(_IsSerialTrackedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsSerialTrackedProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IsLotTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.IsLotTracked)
        Public Property IsLotTracked() As Boolean
            Get
                Return GetProperty(_IsLotTrackedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsLotTrackedProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowTrackingOnStockInProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowTrackingOnStockIn)
        Public Property AllowTrackingOnStockIn() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockInProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowTrackingOnStockInProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowTrackingOnStockOutProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowTrackingOnStockOut)
        Public Property AllowTrackingOnStockOut() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockOutProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowTrackingOnStockOutProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowNegativeStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowNegativeStock)
        Public Property AllowNegativeStock() As Boolean
            Get
                Return GetProperty(_AllowNegativeStockProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowNegativeStockProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LastCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.LastCost)
        <Validation.PositiveRange()>
        Public Property LastCost() As Decimal
            Get
                Return GetProperty(_LastCostProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_LastCostProperty, Decimal.Round(value, Defaults.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _StandardCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.StandardCost)
        <Validation.PositiveRange()>
        Public Property StandardCost() As Decimal
            Get
                Return GetProperty(_StandardCostProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_StandardCostProperty, Decimal.Round(value, Defaults.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _SalesTaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.SalesTaxCodeId)
        Public Property SalesTaxCodeId() As Integer
            Get
                Return GetProperty(_SalesTaxCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesTaxCodeIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PurchasesTaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.PurchasesTaxCodeId)
        Public Property PurchasesTaxCodeId() As Integer
            Get
                Return GetProperty(_PurchasesTaxCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PurchasesTaxCodeIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _MinimumMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.MinimumMarkup)
        Public Property MinimumMarkup() As Decimal
            Get
                Return GetProperty(_MinimumMarkupProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Kept to 4 decimal places, rounded away from zero.
                SetProperty(_MinimumMarkupProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _MinimumMarkupMethodProperty As PropertyInfo(Of MinimumInventoryMarkupMethod) = RegisterProperty(Of MinimumInventoryMarkupMethod)(Function(f) f.MinimumMarkupMethod)
        Public Property MinimumMarkupMethod() As MinimumInventoryMarkupMethod
            Get
                Return GetProperty(_MinimumMarkupMethodProperty)
            End Get
            Set(ByVal value As MinimumInventoryMarkupMethod)
                SetProperty(_MinimumMarkupMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StructuredProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.StructuredProductId)
        ''' <summary>
        ''' The structured product this product was generated from; 0 when none.
        ''' </summary>
        Public ReadOnly Property StructuredProductId() As Integer
            Get
                Return GetProperty(_StructuredProductIdProperty)
            End Get
        End Property

#End Region

#Region " Child lists "

        Private Shared ReadOnly _ProductLocationsProperty As PropertyInfo(Of ProductLocationList) = RegisterProperty(Of ProductLocationList)(Function(f) f.ProductLocations)
        Public ReadOnly Property ProductLocations() As ProductLocationList
            Get
                If Not FieldManager.FieldExists(_ProductLocationsProperty) Then LoadProperty(_ProductLocationsProperty, ProductLocationList.GetList(Id))
                Return GetProperty(_ProductLocationsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductPricesProperty As PropertyInfo(Of ProductPriceList) = RegisterProperty(Of ProductPriceList)(Function(f) f.ProductPrices)
        Public ReadOnly Property ProductPrices() As ProductPriceList
            Get
                If Not FieldManager.FieldExists(_ProductPricesProperty) Then LoadProperty(_ProductPricesProperty, ProductPriceList.GetList(Id))
                Return GetProperty(_ProductPricesProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductSuppliersProperty As PropertyInfo(Of ProductSupplierList) = RegisterProperty(Of ProductSupplierList)(Function(f) f.ProductSuppliers)
        Public ReadOnly Property ProductSuppliers() As ProductSupplierList
            Get
                If Not FieldManager.FieldExists(_ProductSuppliersProperty) Then LoadProperty(_ProductSuppliersProperty, ProductSupplierList.GetList(Id))
                Return GetProperty(_ProductSuppliersProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductUnitsOfMeasureProperty As PropertyInfo(Of ProductUnitOfMeasureList) = RegisterProperty(Of ProductUnitOfMeasureList)(Function(f) f.ProductUnitsOfMeasure)
        Public ReadOnly Property ProductUnitsOfMeasure() As ProductUnitOfMeasureList
            Get
                If Not FieldManager.FieldExists(_ProductUnitsOfMeasureProperty) Then LoadProperty(_ProductUnitsOfMeasureProperty, ProductUnitOfMeasureList.GetList(Id))
                Return GetProperty(_ProductUnitsOfMeasureProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductCustomersProperty As PropertyInfo(Of ProductCustomerList) = RegisterProperty(Of ProductCustomerList)(Function(f) f.ProductCustomers)
        Public ReadOnly Property ProductCustomers() As ProductCustomerList
            Get
                If Not FieldManager.FieldExists(_ProductCustomersProperty) Then LoadProperty(_ProductCustomersProperty, ProductCustomerList.GetList(Id))
                Return GetProperty(_ProductCustomersProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductAssociatesProperty As PropertyInfo(Of ProductAssociateList) = RegisterProperty(Of ProductAssociateList)(Function(f) f.ProductAssociates)
        Public ReadOnly Property ProductAssociates() As ProductAssociateList
            Get
                If Not FieldManager.FieldExists(_ProductAssociatesProperty) Then LoadProperty(_ProductAssociatesProperty, ProductAssociateList.GetList(Id))
                Return GetProperty(_ProductAssociatesProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductAlternatesProperty As PropertyInfo(Of ProductAlternateList) = RegisterProperty(Of ProductAlternateList)(Function(f) f.ProductAlternates)
        Public ReadOnly Property ProductAlternates() As ProductAlternateList
            Get
                If Not FieldManager.FieldExists(_ProductAlternatesProperty) Then LoadProperty(_ProductAlternatesProperty, ProductAlternateList.GetList(Id))
                Return GetProperty(_ProductAlternatesProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductBarcodesProperty As PropertyInfo(Of ProductBarcodeList) = RegisterProperty(Of ProductBarcodeList)(Function(f) f.ProductBarcodes)
        Public ReadOnly Property ProductBarcodes() As ProductBarcodeList
            Get
                If Not FieldManager.FieldExists(_ProductBarcodesProperty) Then LoadProperty(_ProductBarcodesProperty, ProductBarcodeList.GetList(Id))
                Return GetProperty(_ProductBarcodesProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of Product)(AddressOf ValidCostingMethod, _CostingMethodProperty)
            ValidationRules.AddDependentProperty(_IsDiminishingStockProperty, _CostingMethodProperty)
            ValidationRules.AddDependentProperty(_IsSerialTrackedProperty, _CostingMethodProperty)
            ValidationRules.AddDependentProperty(_AllowNegativeStockProperty, _CostingMethodProperty)
            ValidationRules.AddRule(Of Product)(AddressOf UpdateAllowNegativeStock, _CostingMethodProperty)
            ValidationRules.AddRule(Of Product)(AddressOf UpdateAllowNegativeStock, _IsDiminishingStockProperty)
        End Sub

        ''' <summary>
        ''' Serial costing needs a licensed, serial tracked, diminishing product tracked both in and
        ''' out without negative stock; non diminishing stock must be standard costed.
        ''' </summary>
        Private Shared Function ValidCostingMethod(target As Product, e As RuleArgs) As Boolean
            If e.PropertyName = _CostingMethodProperty.Name AndAlso
               target.CostingMethod = InventoryCostingMethod.Serial AndAlso
               Not LicenseRights.ModuleRights.HasSerialTracked Then
                e.Description = "Not licensed for serial tracking and therefore cannot use serial costing"
                Return False
            ElseIf target.CostingMethod = InventoryCostingMethod.Serial AndAlso
                (Not target.IsSerialTracked OrElse Not target.AllowTrackingOnStockIn OrElse
                 Not target.AllowTrackingOnStockOut OrElse Not target.IsDiminishingStock OrElse
                 target.AllowNegativeStock) Then
                e.Description = "Serial costing is allowed only for serial tracked products " _
                              & "allowing tracking both in and out. It must be diminishing " _
                              & "stock and not allow negative stock."
                Return False
            ElseIf target.CostingMethod <> InventoryCostingMethod.Standard AndAlso
                Not target.IsDiminishingStock Then
                e.Description = "Non diminishing stock must be standard costed"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' FIFO, LIFO and Serial costing, and non diminishing stock, never allow negative stock.
        ''' </summary>
        Private Shared Function UpdateAllowNegativeStock(target As Product, e As RuleArgs) As Boolean
            If target.CostingMethod = InventoryCostingMethod.FIFO OrElse
               target.CostingMethod = InventoryCostingMethod.LIFO OrElse
               target.CostingMethod = InventoryCostingMethod.Serial OrElse
               Not target.IsDiminishingStock Then
                target.LoadProperty(_AllowNegativeStockProperty, False)
            End If
            Return True
        End Function

#End Region

#Region " Constructors "

        Private Sub New()
            ' force use of factory method
        End Sub

#End Region

#Region " Data Access "

        Protected Overrides Sub DataPortal_Create()
            ' The temporary Id is replaced by the one the merge procedure returns on insert.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_IsDiminishingStockProperty, True)
            LoadProperty(_CostingMethodProperty, InventoryCostingMethod.Average)
            LoadProperty(_MinimumMarkupMethodProperty, MinimumInventoryMarkupMethod.NeverEnforce)
            ' Any company default other than ProductGroup starts the product as Location.
            If Defaults.IC.PostByMethod = InventoryPostByMethod.ProductGroup Then
                LoadProperty(_PostingMethodProperty, InventoryPostByMethod.ProductGroup)
            Else
                LoadProperty(_PostingMethodProperty, InventoryPostByMethod.Location)
            End If
            MyBase.DataPortal_Create()
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of Product, Integer))
            Fetch(criteria.Value)
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As ReadObjectViewCriteria)
            Fetch(criteria.Value)
        End Sub

        Private Sub Fetch(productId As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [ic].[Product] WHERE ProductId = @ProductId"
                    cmd.Parameters.AddWithValue("@ProductId", productId)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read = False Then Throw New DoesNotExistException(GetType(Product))
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("ProductId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_SortCodeIdProperty, .GetInteger("SortCodeId"))
                            LoadProperty(_GroupProperty, .GetInteger("ProductGroupId"))
                            LoadProperty(_CostingMethodProperty, .GetEnum(Of InventoryCostingMethod)("CostingMethodId"))
                            LoadProperty(_PostingMethodProperty, .GetEnum(Of InventoryPostByMethod)("InventoryPostByMethodId"))
                            LoadProperty(_IsDiminishingStockProperty, .GetBoolean("IsDiminishingStock"))
                            LoadProperty(_IsSerialTrackedProperty, .GetBoolean("IsSerialTracked"))
                            LoadProperty(_IsLotTrackedProperty, .GetBoolean("IsLotTracked"))
                            LoadProperty(_AllowTrackingOnStockInProperty, .GetBoolean("AllowTrackingOnStockIn"))
                            LoadProperty(_AllowTrackingOnStockOutProperty, .GetBoolean("AllowTrackingOnStockOut"))
                            LoadProperty(_AllowNegativeStockProperty, .GetBoolean("AllowNegativeStock"))
                            LoadProperty(_LastCostProperty, Decimal.Round(.GetDecimal("LastCost"), Defaults.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
                            LoadProperty(_StandardCostProperty, Decimal.Round(.GetDecimal("StandardCost"), Defaults.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
                            LoadProperty(_SalesTaxCodeIdProperty, .GetInteger("SalesTaxCodeId"))
                            LoadProperty(_PurchasesTaxCodeIdProperty, .GetInteger("PurchasesTaxCodeId"))
                            LoadProperty(_MinimumMarkupProperty, .GetDecimal("MinimumMarkup"))
                            LoadProperty(_MinimumMarkupMethodProperty, .GetEnum(Of MinimumInventoryMarkupMethod)("MinimumInventoryMarkupMethodId"))
                            LoadProperty(_StructuredProductIdProperty, .GetInteger("StructuredProductId"))
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With
                    End Using
                End Using
            End Using
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of Product, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandTimeout = 550
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteProduct]"
                    cmd.Parameters.AddWithValue("@ProductId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                If Not IsNew AndAlso Not IsActive Then
                    Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(Product), Me.Id, True)
                End If

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeProduct]"
                    Dim returnValue As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@ProductId", Me.Id)
                    returnValue.Direction = ParameterDirection.InputOutput
                    Dim returnValueModified As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    returnValueModified.Direction = ParameterDirection.InputOutput

                    With cmd.Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@ExtendedDescription", ExtendedDescription)
                        .AddWithValue("@IsActive", IsActive)
                        .AddWithValue("@SortCodeId", SortCodeId)
                        .AddWithValue("@ProductGroupId", Group)
                        .AddWithValue("@CostingMethod", CostingMethod)
                        .AddWithValue("@InventoryPostByMethodId", PostingMethod)
                        .AddWithValue("@IsDiminishingStock", IsDiminishingStock)
                        .AddWithValue("@IsSerialTracked", IsSerialTracked)
                        .AddWithValue("@IsLotTracked", IsLotTracked)
                        .AddWithValue("@AllowTrackingOnStockIn", AllowTrackingOnStockIn)
                        .AddWithValue("@AllowTrackingOnStockOut", AllowTrackingOnStockOut)
                        .AddWithValue("@AllowNegativeStock", AllowNegativeStock)
                        .AddWithValue("@SalesTaxCodeId", SalesTaxCodeId)
                        .AddWithValue("@PurchasesTaxCodeId", PurchasesTaxCodeId)
                        .AddWithValue("@MinimumMarkup", MinimumMarkup)
                        .AddWithValue("@MinimumInventoryMarkupMethodId", MinimumMarkupMethod)
                        ' As for generated products, LastCost and StandardCost are sent only when
                        ' new or edited, so posted costs are not overwritten.
                        If IsNew OrElse FieldManager.IsFieldDirty(_LastCostProperty) Then .AddWithValue("@LastCost", LastCost)
                        If IsNew OrElse FieldManager.IsFieldDirty(_StandardCostProperty) Then .AddWithValue("@StandardCost", StandardCost)
                        ' Settings this class does not hold go as DBNull, which the procedure keeps
                        ' as stored; a new product gets the usual defaults.
                        .AddWithValue("@AllowSales", If(IsNew, CObj(True), DBNull.Value))
                        .AddWithValue("@AllowPurchases", If(IsNew, CObj(True), DBNull.Value))
                        .AddWithValue("@AllowJobs", If(IsNew, CObj(True), DBNull.Value))
                        .AddWithValue("@AllowService", If(IsNew, CObj(True), DBNull.Value))
                        .AddWithValue("@AllowInventory", If(IsNew, CObj(True), DBNull.Value))
                        .AddWithValue("@ReplacementProductId", DBNull.Value)
                        .AddWithValue("@ReplacementProductPrompt", If(IsNew, CObj(False), DBNull.Value))
                        .AddWithValue("@SourceFromProductId", DBNull.Value)
                        .AddWithValue("@SourceFromProductRatio", DBNull.Value)
                        .AddWithValue("@StructuredProductId", If(StructuredProductId > 0, CObj(StructuredProductId), DBNull.Value))
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "Vision453609U")
                    End With
                    cmd.ExecuteNonQuery()

                    LoadProperty(_IdProperty, DirectCast(returnValue.Value, Integer))
                    _LastModifiedDateTime = DirectCast(returnValueModified.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    If Me.IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                End Using

                ' Each child list receives this product, whose Id its rows take as parent id.
                FieldManager.UpdateChildren(Me)
                ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))
            End Using
        End Sub

#End Region

    End Class

End Namespace
