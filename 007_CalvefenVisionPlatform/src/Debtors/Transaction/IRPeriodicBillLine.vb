' Represents an inventory product line on a periodic bill, stamped with the IR sales line type so
' the shared base class knows which kind of line it holds. Product, location and unit-of-measure
' details are looked up in the detail cache by the ids the line stores. The unit-of-measure factor
' comes from the product's own unit list. The validation rules registered here refresh
' product-related values and unit cost when the product, quantity or unit charges change.
' Factories hand creation and fetch to the data portal, whose child handlers set the IR type and
' then pass the work to the base class.
Imports Csla

Namespace Debtors.Transaction
  <Serializable()> _
  Public NotInheritable Class IRPeriodicBillLine
    Inherits PeriodicBillLine
    Implements Inventory.Transaction.IProductDetail

#Region " Details "

    ''' <summary>
    ''' Looked up in the cache on every read using the current Account id, so changing Account
    ''' changes what the next access returns.
    ''' </summary>
    Public ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
      Get
        Return Core.DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Account)
      End Get
    End Property

    Public ReadOnly Property LocationDetails() As Inventory.LocationDetailInfo
      Get
        Return Core.DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(Location)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails() As Inventory.UnitOfMeasureDetailInfo
      Get
        Return Core.DetailInfoCache.GetCache.GetObject(Of Inventory.UnitOfMeasureDetailInfo)(UnitOfMeasure)
      End Get
    End Property

    ''' <summary>
    ''' Resolved against the current product's unit list, so the factor follows both Account and
    ''' UnitOfMeasure.
    ''' </summary>
    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
      Get
        Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
      End Get
    End Property

    ''' <summary>
    ''' Read by the base class; returning True allows negative lines for this line type.
    ''' </summary>
    Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
      Get
        Return True
      End Get
    End Property

#End Region

    Public Overrides ReadOnly Property ExtendedDescription As String
      Get
        Return ProductDetails.ExtendedDescription
      End Get
    End Property

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()
      ' Priority 1 orders this rule after the default-priority ValidSaleProduct rule on Account,
      ' since CSLA runs rules in ascending priority.
      ValidationRules.AddRule(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
      ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidSaleProduct, _AccountProperty)
      ValidationRules.AddRule(AddressOf CheckStopSalesOrder, _QuantityBackOrderProperty, 5)
      ValidationRules.AddRule(AddressOf ValidateLocation, _LocationProperty)
      ValidationRules.AddRule(AddressOf ValidateUOM, _UnitOfMeasureProperty)
      ' Changing the product re-runs the Location and UnitOfMeasure rules, because a location or
      ' unit that suited the old product is checked again against the new one.
      ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
      ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)

      'Cost Update rules
      ValidationRules.AddRule(AddressOf UpdateUnitCost, _QuantityOrderProperty, 1)
      ' A change to quantity, the exclusive charge or the inclusive charge recalculates unit cost,
      ' at priority 1 after each property's default-priority rules.
      ValidationRules.AddRule(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
      ValidationRules.AddRule(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)

    End Sub

#Region " Factories "

    Protected Sub New()
      ' require use of factory methods
    End Sub

    Protected Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As IRPeriodicBillLine
      ' Passes the IR line type through to Child_Fetch, which hands it on to the base OnFetch
      ' together with the currency details.
      Return DataPortal.FetchChild(Of IRPeriodicBillLine)(edr, Core.Enumerations.SalesLineType.IR, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As IRPeriodicBillLine
      Return DataPortal.CreateChild(Of IRPeriodicBillLine)()
    End Function

    Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As IRPeriodicBillLine
      Return DataPortal.CreateChild(Of IRPeriodicBillLine)(source)
    End Function

#End Region

#Region " Data Access "

    Private Overloads Sub Child_Create()
      ' The type is loaded before the base Child_Create is called, so it is already set while the
      ' base initialises the line.
      LoadProperty(Of Core.Enumerations.SalesLineType)(_AccountTypeProperty, Core.Enumerations.SalesLineType.IR)
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)

      LoadProperty(Of Core.Enumerations.SalesLineType)(_AccountTypeProperty, Core.Enumerations.SalesLineType.IR)
      ' Quantity is copied from the source whatever kind of line it is.
      LoadProperty(Of Decimal)(_QuantityOrderProperty, source.QuantityOrder)
      ' Product, description, location, unit of measure and tax code are copied only from another
      ' product line. Any other source leaves them unset, apart from the tax code, which falls
      ' back to the debtors taxable default.
      If TypeOf source Is Inventory.Transaction.IProductDetail Then
        LoadProperty(Of Integer)(_AccountProperty, source.Account)
        LoadProperty(Of String)(_DescriptionProperty, source.Description)
        LoadProperty(Of Integer)(_LocationProperty, source.Location)
        LoadProperty(Of Integer)(_UnitOfMeasureProperty, source.UnitOfMeasure)
        LoadProperty(Of Integer)(_TaxCodeProperty, source.TaxCode)
      Else : LoadProperty(Of Integer)(_TaxCodeProperty, Common.DefaultManager.GetManager.DR.TaxableTaxCode)
      End If
      ' Base creation runs last, after the IR-specific values have been loaded.
      MyBase.Child_Create(source)
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal AccountType As Core.Enumerations.SalesLineType, ByVal currencyDetails As Common.CurrencyDetailInfo)
      MyBase.OnFetch(edr, AccountType, currencyDetails)
    End Sub

    Private Overloads Sub Child_Insert(ByVal parent As PeriodicBill)
      ' Insert and update share one base routine; Child_Update below calls the same method.
      MyBase.OnInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As PeriodicBill)
      MyBase.OnInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal parent As PeriodicBill)
      MyBase.OnDeleteSelf(parent)
    End Sub

#End Region

  End Class
End Namespace
