' Defines four sealed sales line kinds: structured product and service request lines for quotes,
' and inventory item and meter billing lines for returns. Each one ties its base line to one
' SalesLineType code. The factory methods call the CSLA data portal. Its Child_ methods set the
' line type, load any fields specific to that type, and then defer to the base class for creation,
' fetch and persistence, passing the owning quote or return through. Detail properties turn the
' line's Account, Account2, Location and UnitOfMeasure ids into cached info objects, which the
' registered rules and overridden totals read. CanWriteProperty then locks or opens fields per
' type.
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction


    ''' <summary>
    ''' Represents a Structured Product sales quote line
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SPSalesQuoteLine
        Inherits SalesQuoteLine
        Implements IProductDetail, IStructuredProductDetail

#Region " Business & Validation Rules "

        ''' <summary>
        ''' Add business/validation rules here.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            ' CSLA runs the rules on one property in ascending priority. The -1 required check on
            ' Account2 therefore comes before the updates at priorities 1, 2 and 3 that read the
            ' chosen product.
            MyBase.AddBusinessRules()
            'Account2 (Structured Product) is required
            ValidationRules.AddRule(Of ISalesTransactionLine)(AddressOf Account2Required, _Account2Property, -1)

            'Structured Product
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            ' Registered without a priority, so it runs at the default priority 0: after the
            ' required check at -1 and before UpdateProductRelatedProperties at 1.
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf CommonRules.ValidSaleProduct, _Account2Property)
            ' The stop check on the ordered quantity runs at priority 5, after the price and cost
            ' updates registered on the same property at priority 1.
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf CheckStopSalesOrder, _QuantityOrderProperty, 5)
            ' On this line type Account holds the structured product, so its check runs against
            ' Account, while the sale-product check above runs against Account2.
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf CommonRules.ValidStructuredProduct, _AccountProperty)

            '--Location/UOM
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf ValidateLocation, _LocationProperty)

            '--Supplier Or Location, Quantity, Unit Of Measure, Pricing, GP and Unit Charge Changes
            'Price
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf UpdateProductPrice, _Account2Property, 2)
            ' Price is recalculated when the product, the ordered quantity or the unit of measure
            ' changes. On Account2 it runs at priority 2, after UpdateProductRelatedProperties at
            ' 1 has processed the new product.
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf UpdateProductPrice, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 1)

            'Unit Cost
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf UpdateUnitCost, _QuantityOrderProperty, 1)
            ' Unit cost is recalculated at priority 1 for quantity and location changes. For
            ' product and assembly changes it runs at priority 3, after the price update at 2.
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf UpdateUnitCost, _LocationProperty, 1)
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf UpdateUnitCost, _Account2Property, 3)
            ValidationRules.AddRule(Of SPSalesQuoteLine)(AddressOf UpdateUnitCost, _AssemblyProperty, 3)

            ' Changing Account2 also re-runs the rules on Location and UnitOfMeasure, so both
            ' values are rechecked each time the product changes.
            ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
        End Sub

#End Region

#Region " Commands "

        ''' <summary>
        ''' Non-public; instances are made through the shared factory methods and the data portal.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Passes SalesLineType.SP with the reader and currency, so Child_Fetch receives the type
        ''' code and forwards it to the base OnFetch.
        ''' </summary>
        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SPSalesQuoteLine
            Return DataPortal.FetchChild(Of SPSalesQuoteLine)(edr, SalesLineType.SP, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SPSalesQuoteLine
            Return DataPortal.CreateChild(Of SPSalesQuoteLine)()
        End Function

        ''' <summary>
        ''' The data portal routes this call to the Child_Create overload that takes the source
        ''' line.
        ''' </summary>
        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As SPSalesQuoteLine
            Return DataPortal.CreateChild(Of SPSalesQuoteLine)(source)
        End Function

        Private Sub Child_Create()
            ' The type is set before MyBase.Child_Create runs, so the base creation already sees
            ' an SP line. LoadProperty stores it without running rules.
            LoadProperty(_AccountTypeProperty, SalesLineType.SP)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.SP)
            ' The quantity is copied from every source, with or without a product. LoadProperty
            ' stores it without firing the price and cost rules registered on QuantityOrder.
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            ' TryCast gives Nothing for sources without product detail, such as service or meter
            ' billing lines. For those, only the type and quantity are copied before the base
            ' takes over.
            Dim detail As IProductDetail = TryCast(source, IProductDetail)
            If detail IsNot Nothing Then
                ' On this line type Account holds the structured product and Account2 the product.
                ' A source product that belongs to a structured product (id above zero) fills
                ' both; otherwise only the source product is loaded, into Account2.
                Dim structuredProduct As Integer = detail.ProductDetails.StructuredProduct
                If structuredProduct > 0 Then LoadProperty(_AccountProperty, structuredProduct)
                LoadProperty(_Account2Property, source.Account)
                ' Description, location, unit and tax code are loaded directly, so the Location
                ' and UOM rules attached to them do not run at this point.
                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If
            ' Base creation runs last, after the values specific to this line type are in place.
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            ' The base OnFetch reads the row; AccountType is the SP code supplied by GetObject.
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Sub Child_Insert(parent As SalesQuote)
            ' Insert and update share one base routine, and the parent quote is passed through to
            ' it.
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As SalesQuote)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(parent As SalesQuote)
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Here Account is read as a structured product id, while ProductDetails reads Account2.
        ''' Both come from the shared detail cache.
        ''' </summary>
        Public ReadOnly Property StructuredProductDetails() As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of StructuredProductDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property LocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Get the unit of measure factor
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' The factor is looked up for the line's unit among the units of the product on
                ' Account2. Changing either the product or the unit therefore changes the factor.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Overridden. Allow to override negative values for Sales Product Groups
        ''' </summary>
        ''' <value>Returns true if the product is not an assembly, serial tracked or lot tracked.</value>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' Negative lines are allowed only when the product is neither an assembly nor
                ' serial tracked nor lot tracked. For example, a lot-tracked product returns
                ' False.
                Return (Not ProductDetails.IsAssembly AndAlso _
                        Not ProductDetails.IsSerialTracked AndAlso _
                        Not ProductDetails.IsLotTracked)
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                ' If the product has no per-unit volume, the base total is used. Otherwise the
                ' volume scales with BaseQuantity in the product's measure: 12 base units at 0.5
                ' each give 6.
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New Volume() With {.Value = BaseQuantity * ProductDetails.Volume.Value, .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                ' Same scaling as TotalVolume: 4 base units of a product with mass 2.5 give 10 in
                ' the product's measure. The base total is used when the product has no mass.
                If ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New Mass() With {.Value = BaseQuantity * ProductDetails.Mass.Value, .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                ' Taken from the product on Account2, not from the structured product on Account.
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' While LineUsed is False the product on Account2 stays writable even if the base would
        ''' refuse it. Once LineUsed is True the base decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_Account2Property.Name) AndAlso Not LineUsed Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Represents a Service sales quote line
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SVSalesQuoteLine
        Inherits SalesQuoteLine
        Implements IServiceRequestDetail

#Region " Business & Validation Rules "

        ''' <summary>
        ''' Add business/validation rules here.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            ' The service request check runs at priority 0 and the copy of its related properties
            ' at priority 1. The quantity rule has no priority, so it runs at the default 0.
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of SVSalesQuoteLine)(AddressOf ValidateServiceRequest, _AccountProperty, 0)
            ValidationRules.AddRule(Of SVSalesQuoteLine)(AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of SVSalesQuoteLine)(AddressOf QuantityCannotExceedOne, _QuantityOrderProperty)
        End Sub

#End Region

#Region " Commands "

        Protected Sub New()
        End Sub

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SVSalesQuoteLine
            ' The SV code is what Child_Fetch hands to the shared OnFetch for this line.
            Return DataPortal.FetchChild(Of SVSalesQuoteLine)(edr, SalesLineType.SV, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SVSalesQuoteLine
            Return DataPortal.CreateChild(Of SVSalesQuoteLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As SVSalesQuoteLine
            Return DataPortal.CreateChild(Of SVSalesQuoteLine)(source)
        End Function

        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, SalesLineType.SV)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.SV)
            ' Unlike the SP overload, only the type and the ordered quantity come from the source
            ' here. Everything else is left to the base creation.
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Sub Child_Insert(parent As SalesQuote)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As SalesQuote)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(parent As SalesQuote)
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property ServiceRequestDetails() As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                ' On this line type Account holds the service request id.
                Return DetailInfoCache.GetCache().GetObject(Of ServiceRequestDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Overridden with an empty body, so calls to RefreshCharge leave a service line's charge
        ''' unchanged.
        ''' </summary>
        Protected Overrides Sub RefreshCharge()
        End Sub

#End Region

#Region " Methods "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location and unit of measure are always reported read-only on service lines. Every
            ' other property follows the base rules.
            If propertyName.Equals(_LocationProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Represents a Sales Return Line for an Inventory Item
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class IRSalesReturnLine
        Inherits SalesReturnLine
        Implements IProductDetail

#Region " Business & Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Inventory return lines keep the product on Account, not on Account2 as SP quote
            ' lines do, so the product update and the sale-product check are attached to Account.
            ValidationRules.AddRule(Of IRSalesReturnLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of IRSalesReturnLine)(AddressOf CommonRules.ValidSaleProduct, _AccountProperty)
            ' On returns the stop check watches the back-order quantity rather than the ordered
            ' quantity, and runs at priority 5.
            ValidationRules.AddRule(Of IRSalesReturnLine)(AddressOf CheckStopSalesOrder, _QuantityBackOrderProperty, 5)

            'Validate Location and UOM
            ValidationRules.AddRule(Of IRSalesReturnLine)(AddressOf ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of IRSalesReturnLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)

            ' Changing the product re-runs the Location and UOM rules registered just above.
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)

            ' Unit cost is recalculated when the returned quantity or either form of the unit
            ' charge changes, all at priority 1.
            ValidationRules.AddRule(Of IRSalesReturnLine)(AddressOf UpdateUnitCost, _QuantityReturnProperty, 1)
            ValidationRules.AddRule(Of IRSalesReturnLine)(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of IRSalesReturnLine)(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
        End Sub

#End Region

#Region " Commands "

        Protected Sub New()
        End Sub

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As IRSalesReturnLine
            ' The IR code tells the shared OnFetch to read the row as an inventory return line.
            Return DataPortal.FetchChild(Of IRSalesReturnLine)(edr, SalesLineType.IR, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As IRSalesReturnLine
            Return DataPortal.CreateChild(Of IRSalesReturnLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As IRSalesReturnLine
            Return DataPortal.CreateChild(Of IRSalesReturnLine)(source)
        End Function

        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, SalesLineType.IR)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.IR)

            ' Both return quantities are copied from every source, whether or not it carries a
            ' product.
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)

            ' Product fields are copied only from sources that carry product detail. No detail
            ' value is read here, so a type test is enough and no cast is needed.
            If TypeOf source Is IProductDetail Then
                LoadProperty(_AccountProperty, source.Account)
                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Sub Child_Insert(parent As SalesReturn, ByVal isPosted As Boolean)
            ' The isPosted flag supplied with the parent return is passed on to the base insert or
            ' update.
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_Update(parent As SalesReturn, ByVal isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_DeleteSelf(parent As SalesReturn, ByVal isPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' On return lines the product is keyed by Account.
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Get the unit of measure factor
        ''' </summary>
        ''' <remarks>
        ''' Immutable object. Calculated during data portal call
        ''' </remarks>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' The same lookup as on the SP line, but with the product taken from Account.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' Inventory returns always allow negative lines, whatever the product's tracking,
                ' unlike SP quote lines.
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Represents Service Bureau Sales Return line
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SBSalesReturnLine
        Inherits SalesReturnLine
        Implements IMeterBillingDetail

#Region " Business & Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Account holds the meter billing line and Account2 the service item, and each has its
            ' own check. The related properties are copied at priority 1, before the meter billing
            ' check at priority 2.
            ValidationRules.AddRule(Of SBSalesReturnLine)(AddressOf ValidateServiceItem, _Account2Property)
            ValidationRules.AddRule(Of SBSalesReturnLine)(AddressOf ValidateMeterBilling, _AccountProperty, 2)
            ValidationRules.AddRule(Of SBSalesReturnLine)(AddressOf UpdateMeterBillingRelatedProperties, _AccountProperty, 1)
        End Sub

#End Region

#Region " Commands "

        Protected Sub New()
        End Sub

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SBSalesReturnLine
            Return DataPortal.FetchChild(Of SBSalesReturnLine)(edr, SalesLineType.SB, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SBSalesReturnLine
            Return DataPortal.CreateChild(Of SBSalesReturnLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As SBSalesReturnLine
            Return DataPortal.CreateChild(Of SBSalesReturnLine)(source)
        End Function

        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, SalesLineType.SB)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.SB)
            ' Every SB line built from a source starts with invoice, delivery and order quantities
            ' of 1, whatever quantities the source holds.
            LoadProperty(_QuantityInvoiceProperty, 1D)
            LoadProperty(_QuantityDeliverProperty, 1D)
            LoadProperty(_QuantityOrderProperty, 1D)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
            ' Account2 is set after OnFetch has loaded Account, because MeterBillingDetails is
            ' looked up by Account. Running this before OnFetch would read the service item of the
            ' wrong id.
            LoadProperty(_Account2Property, MeterBillingDetails.ServiceItem.Id)
        End Sub

        Private Sub Child_Insert(parent As SalesReturn, ByVal isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_Update(parent As SalesReturn, ByVal isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_DeleteSelf(parent As SalesReturn, ByVal isPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property ServiceItemDetails() As ServiceItemDetailInfo
            Get
                ' Keyed by Account2, which Child_Fetch fills from the meter billing line's service
                ' item.
                Return DetailInfoCache.GetCache().GetObject(Of ServiceItemDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property MeterBillingDetails() As MeterBillingLineDetailInfo Implements IMeterBillingDetail.MeterBillingDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of MeterBillingLineDetailInfo)(Account)
            End Get
        End Property

        Protected Overrides Sub RefreshCharge()

            ' Only a valid meter billing line sets the charge; otherwise the charge is left
            ' unchanged. The actual charge is multiplied by the customer group's currency buy
            ' rate, for example 200 at a rate of 0.75 gives 150.
            If MeterBillingDetails.IsValid Then
                ChargeExclusive = MeterBillingDetails.ActualCharge * CustomerDetails.Group.Currency.BuyRate
            End If
        End Sub

#End Region

#Region " Methods "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Select Case propertyName
                ' Location and unit of measure are always read-only on meter billing returns, as
                ' on service quote lines. Every other property follows the base rules.
                Case _LocationProperty.Name, _UnitOfMeasureProperty.Name

                    Return False
                Case Else

                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

#End Region

    End Class

End Namespace
