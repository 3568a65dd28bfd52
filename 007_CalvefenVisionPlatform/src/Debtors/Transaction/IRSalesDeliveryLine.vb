' Models an IR-type line on a sales delivery as a CSLA child object whose product, location and
' unit-of-measure details are read from a shared cache, keyed by the line's own property values.
' The data portal routes create, fetch, insert, update and delete calls into the Child_* handlers.
' These set the line type to IR and then hand off to the base class's shared routines. Business
' rules keep product-derived fields, the stop-order check and the unit cost in step as the user
' edits the line.
Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Inventory.Transaction

Namespace Debtors.Transaction

    <Serializable()>
    Public NotInheritable Class IRSalesDeliveryLine
        Inherits SalesDeliveryLine
        Implements IProductDetail


#Region " Business Properties & Methods "

#Region " Account - Product Details "

        ''' <summary>
        ''' Product details specific for selected account
        ''' </summary>
        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' The lookup runs on every read rather than being stored, so the result follows
                ' the current Account value. The cache key is Account itself.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Preferred Location Details details specific for selected account
        ''' </summary>
        Public ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        ''' <summary>
        ''' Preferred Unit Of Measure Details details specific for selected account
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Preferred Unit Of Measure factor specific for selected account
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' The factor comes from the product's own unit-of-measure list for the selected
                ' UnitOfMeasure, so changing either Account or UnitOfMeasure changes it without
                ' any stored state.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Extended description of the selected product
        ''' </summary>
        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#End Region

#Region " Validation "

        ''' <summary>
        ''' The base validation reads this flag; returning True lets this line carry negative
        ''' quantities.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Common "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' CSLA runs lower priority numbers first, so this priority-1 refresh of
            ' product-related properties runs after the priority-0 ValidSaleProduct rule on
            ' Account.
            ValidationRules.AddRule(Of IRSalesDeliveryLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of IRSalesDeliveryLine)(AddressOf Validation.CommonRules.ValidSaleProduct, _AccountProperty)
            ' Priority 5 defers the stop-order check on QuantityOrder until lower-priority rules
            ' on that property have run.
            ValidationRules.AddRule(Of IRSalesDeliveryLine)(AddressOf CheckStopSalesOrder, _QuantityOrderProperty, 5)
            ValidationRules.AddRule(Of IRSalesDeliveryLine)(AddressOf ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of IRSalesDeliveryLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
            ' Location and UnitOfMeasure are registered as dependents of Account, so their rules
            ' run again whenever the product changes. A location or unit that suited the old
            ' product is then checked against the new one.
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
            ' Unit cost is recalculated when the delivered quantity, the exclusive unit charge or
            ' the inclusive unit charge changes.
            ValidationRules.AddRule(Of IRSalesDeliveryLine)(AddressOf UpdateUnitCost, _QuantityDeliverProperty, 1)
            ValidationRules.AddRule(Of IRSalesDeliveryLine)(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of IRSalesDeliveryLine)(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
        End Sub

#End Region

#Region " Common "

#Region " Constructors "

        Protected Sub New()
            ' required by MobileFormatter
        End Sub

#End Region

#Region " Data Access "

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As IRSalesDeliveryLine
            ' Passing SalesLineType.IR tells the shared fetch which line kind it is loading, along
            ' with the reader and currency details.
            Return DataPortal.FetchChild(Of IRSalesDeliveryLine)(edr, SalesLineType.IR, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As IRSalesDeliveryLine
            Return DataPortal.CreateChild(Of IRSalesDeliveryLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As IRSalesDeliveryLine
            Return DataPortal.CreateChild(Of IRSalesDeliveryLine)(source)
        End Function

        Private Overloads Sub Child_Create()
            ' LoadProperty sets the line type without running rules, and it runs before the base
            ' create so that the base sees an IR line.
            LoadProperty(_AccountTypeProperty, SalesLineType.IR)

            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.IR)
            ' Quantities are always copied. Product fields are copied only when the source also
            ' implements IProductDetail, so a non-product source leaves them at their defaults.
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            If TypeOf source Is IProductDetail Then
                LoadProperty(_AccountProperty, source.Account)
                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If

            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(parent As SalesDelivery, isPosted As Boolean)
            ' Insert and update both go to OnInsertUpdate with the parent delivery and the posted
            ' flag.
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As SalesDelivery, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As SalesDelivery, isPosted As Boolean)
            ' The isPosted argument matches the data portal's call but is not passed on; only the
            ' parent reaches OnDeleteSelf.
            OnDeleteSelf(parent)
        End Sub

#End Region

#End Region

    End Class

End Namespace
