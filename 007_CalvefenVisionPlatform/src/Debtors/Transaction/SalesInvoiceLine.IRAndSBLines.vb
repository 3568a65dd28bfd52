' Defines two sealed invoice line kinds, IR and SB, that specialise SalesInvoiceLine by fixing the
' line type when a line is created or fetched and by adding their own lookups and rules. Both read
' related detail records from DetailInfoCache, keyed by ids held on the line such as Account,
' Account2, Location or UnitOfMeasure, so those ids must be loaded before the detail properties
' are read. Callers build lines through the shared GetObject and NewObject factories, and the CSLA
' data portal then runs the private Child_Create and Child_Fetch overloads. Saving and deleting
' are passed to the base OnInsertUpdate and OnDeleteSelf with the parent SalesInvoice. After a
' fetch, the SB line derives Account2 from its meter billing detail, and it recalculates its
' charge from that detail.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

    ''' <summary>
    ''' On this invoice line, Account holds a product id. The line exposes product, location and
    ''' unit-of-measure details and accepts negative quantities.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class IRSalesInvoiceLine
        Inherits SalesInvoiceLine
        Implements IProductDetail

#Region " Business Properties and Methods "

        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' The detail is looked up again on every read and is not stored on the line, so a
                ' change to Account changes the result on the next read.
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' The factor is taken from the selected product's own unit-of-measure list. The
                ' same UnitOfMeasure id can therefore give different factors on different
                ' products, and the factor changes whenever Account changes.
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' A value of True lets this line kind keep quantities below zero, which base rules
                ' that consult AllowNegativeLines would otherwise reject.
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return Me.ProductDetails.ExtendedDescription
            End Get
        End Property

        ''' <summary>
        ''' Rule priorities set the order of checks on a property: lower numbers run first, so
        ''' default-priority checks such as ValidSaleProduct run before the priority 1 update on
        ''' Account.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of IRSalesInvoiceLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of IRSalesInvoiceLine)(AddressOf CommonRules.ValidSaleProduct, _AccountProperty)

            ' Priority 5 places the stop-order check after the base class's order-quantity rules
            ' at priorities 1 to 3.
            ValidationRules.AddRule(Of IRSalesInvoiceLine)(AddressOf CheckStopSalesOrder, _QuantityOrderProperty, 5)

            ValidationRules.AddRule(Of IRSalesInvoiceLine)(AddressOf ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of IRSalesInvoiceLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)

            ' A change of product re-runs the Location and UnitOfMeasure rules, so a location or
            ' unit that suited the old product is checked again against the new one.
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)

            ' UpdateUnitCost is tied to both quantities and both unit charges, so the cost is
            ' refreshed whenever any of them is edited. On QuantityDeliver it runs at priority 2,
            ' after that property's priority 1 validation.
            ValidationRules.AddRule(Of IRSalesInvoiceLine)(AddressOf UpdateUnitCost, _QuantityInvoiceProperty, 1)
            ValidationRules.AddRule(Of IRSalesInvoiceLine)(AddressOf UpdateUnitCost, _QuantityDeliverProperty, 2)

            ValidationRules.AddRule(Of IRSalesInvoiceLine)(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of IRSalesInvoiceLine)(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
        End Sub

#End Region

#Region " Factory Methods "

        Protected Sub New()
            'require use of factory method
        End Sub

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As IRSalesInvoiceLine
            ' Passing SalesLineType.IR makes OnFetch read ProductId, LocationId and the other
            ' product columns into this line.
            Return DataPortal.FetchChild(Of IRSalesInvoiceLine)(edr, SalesLineType.IR, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As IRSalesInvoiceLine
            Return DataPortal.CreateChild(Of IRSalesInvoiceLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As IRSalesInvoiceLine
            Return DataPortal.CreateChild(Of IRSalesInvoiceLine)(source)
        End Function

        Private Overloads Sub Child_Create()

            ' LoadProperty sets the type without running rules or marking the line dirty, and it
            ' is set before the base class fills in its defaults.
            LoadProperty(_AccountTypeProperty, SalesLineType.IR)

            MyBase.Child_Create()

        End Sub

        Private Overloads Sub Child_Create(source As ISalesTransactionLine)

            LoadProperty(_AccountTypeProperty, SalesLineType.IR)
            ' All three quantities are copied from any source line. The product, description,
            ' location, unit and tax code are copied only when the source also implements
            ' IProductDetail, so a source of another kind passes on its quantities alone.
            LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            If TypeOf source Is IProductDetail Then
                LoadProperty(_AccountProperty, source.Account)
                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If

            MyBase.Child_Create(source)

        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            ' Fetch, insert and update all go through the shared base routines; only the line type
            ' passed here differs between line kinds.
            Me.OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As SalesInvoice, ByVal isPosted As Boolean)
            Me.OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As SalesInvoice, ByVal isPosted As Boolean)
            Me.OnInsertUpdate(parent, isPosted)
        End Sub

        ''' <summary>
        ''' isPosted is not used on delete; the row is removed by Id alone.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesInvoice, ByVal isPosted As Boolean)
            Me.OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' On this invoice line, Account holds a meter billing line id and Account2 holds the id of
    ''' that billing line's service item.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SBSalesInvoiceLine
        Inherits SalesInvoiceLine
        Implements IMeterBillingDetail

#Region " Business Properties and Methods "

        Public ReadOnly Property ServiceItemDetails() As ServiceItemDetailInfo
            Get
                ' The service item detail is keyed by Account2, which Child_Fetch derives from the
                ' meter billing detail.
                Return DetailInfoCache.GetCache().GetObject(Of ServiceItemDetailInfo)(Me.Account2)
            End Get
        End Property

        Public ReadOnly Property MeterBillingDetails() As MeterBillingLineDetailInfo Implements IMeterBillingDetail.MeterBillingDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of MeterBillingLineDetailInfo)(Me.Account)
            End Get
        End Property

        Protected Overrides Sub RefreshCharge()
            ' The charge is refreshed only when the meter billing detail is valid; otherwise the
            ' existing ChargeExclusive is kept. The actual charge is multiplied by the customer
            ' group's currency buy rate, for example 100 × 1.5 gives 150.
            If Me.MeterBillingDetails.IsValid Then
                Me.ChargeExclusive = (Me.MeterBillingDetails.ActualCharge * Me.CustomerDetails.Group.Currency.BuyRate)
            End If
        End Sub

        ''' <summary>
        '''   Location and unit of measure are read-only on this line.</summary>
        ''' <param name="propertyName">The Property to check.</param>
        ''' <returns>True if editible, false if ReadOnly.</returns>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location and unit of measure are matched by the registered names on SalesLine(Of
            ' SalesInvoiceLine). Every other property falls through to SalesInvoiceLine, which
            ' applies its own locks on quantities and account.
            Select Case propertyName
                Case SalesLine(Of SalesInvoiceLine)._LocationProperty.Name,
                    SalesLine(Of SalesInvoiceLine)._UnitOfMeasureProperty.Name
                    Return False
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' On Account, UpdateMeterBillingRelatedProperties runs at priority 1 before
            ' ValidateMeterBilling at priority 2, so related values are filled in before the
            ' billing line is validated. The service item rule checks Account2 separately.
            ValidationRules.AddRule(Of SBSalesInvoiceLine)(AddressOf ValidateServiceItem, _Account2Property)
            ValidationRules.AddRule(Of SBSalesInvoiceLine)(AddressOf ValidateMeterBilling, _AccountProperty, 2)
            ValidationRules.AddRule(Of SBSalesInvoiceLine)(AddressOf UpdateMeterBillingRelatedProperties, _AccountProperty, 1)
        End Sub

#End Region

#Region " Factory Methods "

        Protected Sub New()
            'require use of factory method
        End Sub

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SBSalesInvoiceLine
            Return DataPortal.FetchChild(Of SBSalesInvoiceLine)(edr, SalesLineType.SB, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SBSalesInvoiceLine
            Return DataPortal.CreateChild(Of SBSalesInvoiceLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As SBSalesInvoiceLine
            Return DataPortal.CreateChild(Of SBSalesInvoiceLine)(source)
        End Function

        Private Overloads Sub Child_Create()

            LoadProperty(_AccountTypeProperty, SalesLineType.SB)

            MyBase.Child_Create()

        End Sub

        Private Overloads Sub Child_Create(source As ISalesTransactionLine)

            LoadProperty(_AccountTypeProperty, SalesLineType.SB)
            ' Quantities from the source are ignored: a copied SB line always starts with order,
            ' deliver and invoice quantities of 1.
            LoadProperty(_QuantityInvoiceProperty, 1D)
            LoadProperty(_QuantityDeliverProperty, 1D)
            LoadProperty(_QuantityOrderProperty, 1D)

            MyBase.Child_Create(source)

        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            ' OnFetch must run first, because it loads MeterBillingLineId into Account and
            ' MeterBillingDetails is keyed by Account. Account2 is not read from the row for SB
            ' lines, so it is derived here from the billing line's service item.
            Me.OnFetch(edr, AccountType, currencyDetails)
            LoadProperty(_Account2Property, Me.MeterBillingDetails.ServiceItem.Id)
        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As SalesInvoice, ByVal isPosted As Boolean)
            Me.OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As SalesInvoice, ByVal isPosted As Boolean)
            Me.OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesInvoice, ByVal isPosted As Boolean)
            Me.OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
