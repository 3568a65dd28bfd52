' Represents an inventory product line on a purchase requisition, derived from the shared
' requisition line class. Product, location and unit-of-measure details are read from a shared
' cache keyed by the line's own values. The unit factor, totals and extended description are
' worked out from the product. Rules validate product, location and unit, and recalculate product
' values and costs when Account, quantity, unit or location change. Factory methods go through the
' CSLA data portal to Child_ methods that set the line type to IC and delegate persistence to the
' base class.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction

Namespace Creditors.Transaction
    <Serializable()>
    Public NotInheritable Class ICPurchaseRequisitionLine : Inherits PurchaseRequisitionLine : Implements IProductDetail
        '================================================================================
        ' Properties
        '================================================================================
        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' The factor is looked up in the product's own unit-of-measure list for the line's
                ' current unit.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume As Volume
            Get
                ' With no product volume the base value is used. Otherwise the result is the base
                ' quantity times the volume of one unit, in the product's measure. For example, 12
                ' × 0.25 gives 3.
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value, .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight As Mass
            Get
                ' Mass follows the same pattern as volume: a base quantity of 4 with 2.5 per unit
                ' gives 10.
                If ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value, .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

        '================================================================================
        ' Csla Virtual Overrides
        '================================================================================
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Unit of measure is writable while the line is unused, without consulting the base
            ' class; once LineUsed is set, the base class decides.
            If propertyName.Equals(_UnitOfMeasureProperty.Name) AndAlso Not LineUsed Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
        '================================================================================
        ' Csla Virtual Overrides
        '================================================================================
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Product validation has the default priority 0, so it runs before the Account update
            ' rules at priorities 1 and 2.
            ValidationRules.AddRule(Of ICPurchaseRequisitionLine)(AddressOf CommonRules.ValidPurchaseProduct, _AccountProperty)

            ' Do Calculations AFTER validation
            ValidationRules.AddRule(Of ICPurchaseRequisitionLine)(AddressOf CheckStopPurchaseOrder, _QuantityOrderProperty, 5) ' After main set properties rule
            ' Product values are refreshed at priority 1, before costs at priority 2, so costs use
            ' the newly loaded product data.
            ValidationRules.AddRule(Of ICPurchaseRequisitionLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1) ' Before any calculations
            ValidationRules.AddRule(Of ICPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, _AccountProperty, 2) ' After main set properties rule

            ' Cost also follows quantity changes, and the stop-purchase check at priority 5 runs
            ' after this update.
            ValidationRules.AddRule(Of ICPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, _QuantityOrderProperty, 1) ' After main set properties rule
            ValidationRules.AddRule(Of ICPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2) ' After main set properties rule
            ValidationRules.AddRule(Of ICPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, _LocationProperty, 2)
            ' Location and unit checks use the default priority, so they run ahead of the cost
            ' updates on those properties.
            ValidationRules.AddRule(Of ICPurchaseRequisitionLine)(AddressOf ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of ICPurchaseRequisitionLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)

            ' An Account change also re-runs the quantity rules, including the stop-purchase
            ' check.
            ValidationRules.AddDependentProperty(_AccountProperty, _QuantityOrderProperty)
        End Sub
        '================================================================================
        ' Csla Overrides
        '================================================================================
#Region " Data Access "
        Protected Sub New() ' Required by MobileFormatter
        End Sub

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As ICPurchaseRequisitionLine
            ' The fixed IC value reaches Child_Fetch as AccountType.
            Return DataPortal.FetchChild(Of ICPurchaseRequisitionLine)(edr, PurchaseLineType.IC, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As ICPurchaseRequisitionLine
            Return DataPortal.CreateChild(Of ICPurchaseRequisitionLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As ICPurchaseRequisitionLine
            Return DataPortal.CreateChild(Of ICPurchaseRequisitionLine)(source)
        End Function

        Private Sub Child_Create()
            ' Set defaults
            LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)

            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As IPurchaseTransactionLine)
            ' These values are loaded from the source before the base create, so the rules above
            ' and the write check do not run for them.
            LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            LoadProperty(_LocationProperty, source.Location)
            LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader,
                                AccountType As PurchaseLineType,
                                currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Sub Child_Insert(parent As PurchaseRequisition)
            ' Insert and update share the base routine, which is given the parent requisition.
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As PurchaseRequisition)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(parent As PurchaseRequisition)
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
