' Sales order line of the IR line type, which stamps SalesLineType.IR onto every line it creates
' or fetches and leaves persistence to the SalesOrderLine base through OnFetch, OnInsertUpdate and
' OnDeleteSelf. Product, location and unit-of-measure details are looked up on demand in the
' shared DetailInfoCache, keyed by the line's current Account, Location and UnitOfMeasure, so they
' follow those properties without being stored on the line. Extra validation rules are layered on
' top of the base rules, and changing the account re-runs the location and unit-of-measure checks.
' Lines are built through the Friend factories, which go through the CSLA child data portal.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Sales
Imports Calvefen.Vision.Platform.Sales.Transaction

Namespace Debtors.Transaction

    <Serializable()> _
    Public NotInheritable Class IRSalesOrderLine : Inherits SalesOrderLine : Implements IProductDetail

#Region " Properties "

#Region "Product Details"

    Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
        Get
            ' Resolved on every call, so a changed Account yields the matching product at once;
            ' the same cache also serves LocationDetails and UnitOfMeasureDetails.
            Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account)
        End Get
    End Property

    Public ReadOnly Property LocationDetails() As LocationDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
        End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
        End Get
    End Property

#End Region

    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
        Get
            ' The factor comes from the product's own unit list for the chosen unit, so it depends
            ' on both Account and UnitOfMeasure being set.
            Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
        End Get
    End Property

    Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
        Get
            ' Overrides the base setting to True, so lines of this type are allowed to be
            ' negative.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ExtendedDescription As String
        Get
            Return Me.ProductDetails.ExtendedDescription
        End Get
    End Property

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        ' Base rules are registered first, and the rules below add to them rather than replace
        ' them.
        MyBase.AddBusinessRules()

        '-- Account
        ValidationRules.AddRule(Of IRSalesOrderLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, RuleSeverity.Error + 1)
        ValidationRules.AddRule(Of IRSalesOrderLine)(AddressOf Platform.Validation.CommonRules.ValidSaleProduct, _AccountProperty)
        ' Registered on the quantity rather than the account, so it is evaluated whenever the
        ' ordered quantity changes.
        ValidationRules.AddRule(Of IRSalesOrderLine)(AddressOf CheckStopSalesOrder, _QuantityOrderProperty, RuleSeverity.Error + 5)

        '-- Location related
        ValidationRules.AddRule(Of IRSalesOrderLine)(AddressOf ValidateLocation, _LocationProperty)

        '-- UOM related
        ValidationRules.AddRule(Of IRSalesOrderLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)

        '-- Dependent properties
        ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
        ' With these dependencies, a new account re-runs ValidateLocation and ValidateUOM, because
        ' a location or unit that suited the old product may not suit the new one.
        ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)

        '-- Unit cost
        ValidationRules.AddRule(Of IRSalesOrderLine)(AddressOf UpdateUnitCost, _QuantityOrderProperty, RuleSeverity.Error + 1)
        ' UpdateUnitCost hangs off the quantity and both charge properties, so an edit to any of
        ' them, whether inclusive or exclusive, re-evaluates it.
        ValidationRules.AddRule(Of IRSalesOrderLine)(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, RuleSeverity.Error + 1)
        ValidationRules.AddRule(Of IRSalesOrderLine)(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, RuleSeverity.Error + 1)

    End Sub

#End Region

#Region " Core "

    Protected Sub New()
    End Sub

    Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader,
                                                currencyDetails As CurrencyDetailInfo) As IRSalesOrderLine
        ' The line type is fixed to IR here and passed through to Child_Fetch together with the
        ' currency details.
        Return DataPortal.FetchChild(Of IRSalesOrderLine)(edr, SalesLineType.IR, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As IRSalesOrderLine
        Return DataPortal.CreateChild(Of IRSalesOrderLine)()
    End Function

    Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As IRSalesOrderLine
        ' Builds a new line seeded from another transaction line; Child_Create(source) decides
        ' which values carry over.
        Return DataPortal.CreateChild(Of IRSalesOrderLine)(source)
    End Function

    Private Sub Child_Create()
        ' LoadProperty sets the line type without firing rules, before the base initialisation
        ' runs.
        LoadProperty(Of SalesLineType)(_AccountTypeProperty, SalesLineType.IR)
        MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(source As ISalesTransactionLine)
        LoadProperty(Of SalesLineType)(_AccountTypeProperty, SalesLineType.IR)
        ' Quantity is always copied, but product fields are copied only when the source is itself
        ' a product line. A non-product source therefore gives an IR line with no account,
        ' description, location, unit or tax code set here.
        LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
        If TypeOf source Is IProductDetail Then
            LoadProperty(_AccountProperty, source.Account)
            LoadProperty(_DescriptionProperty, source.Description)
            LoadProperty(_LocationProperty, source.Location)
            LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
            LoadProperty(_TaxCodeProperty, source.TaxCode)
        End If
        ' Base creation runs after the IR-specific values are loaded, so it sees the account type
        ' and the copied fields.
        MyBase.Child_Create(source)
    End Sub
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader,
                            AccountType As SalesLineType,
                            currencyDetails As CurrencyDetailInfo)
        OnFetch(edr, AccountType, currencyDetails)
    End Sub
    Private Sub Child_Insert(parent As SalesOrder)
        ' Insert and update share one path in the base class, with the parent order passed along.
        OnInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(parent As SalesOrder)
        OnInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf(parent As SalesOrder)
        OnDeleteSelf(parent)
    End Sub

#End Region

End Class

End Namespace
