Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Enquiry

    ''' <summary>
    ''' Read-only component line of an assembly. Costs are resolved while the row is loaded and are
    ''' not recalculated later.
    ''' </summary>
    <Serializable()>
    Public Class AssemblyComponentInfo
        Inherits Core.CalvefenReadOnlyBase(Of AssemblyComponentInfo)

#Region " Properties Definition "

        ''' <summary>
        ''' Row key read from the AssemblyComponentId column; the Id override returns it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Unlike most fields here, this one is Friend and not ReadOnly, so other types in the
        ''' assembly can refer to the ProductId field definition directly.
        ''' </summary>
        Friend Shared _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        ''' <summary>
        ''' Stored as the enum but loaded from an integer column through LoadPropertyConvert in
        ''' Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _ItemTypeProperty As PropertyInfo(Of Enumerations.ComponentItemType) = RegisterProperty(Of Enumerations.ComponentItemType)(Function(c) c.ItemType)
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Private Shared ReadOnly _WastagePercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WastagePercentage)
        Private Shared ReadOnly _IsReturnableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsReturnable)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' The only field Child_Fetch leaves unset. It is filled lazily by the Components getter or
        ''' by RefreshSubAssemblyComponents.
        ''' </summary>
        Private Shared ReadOnly _ComponentsProperty As PropertyInfo(Of AssemblyComponentInfoList) = RegisterProperty(Of AssemblyComponentInfoList)(Function(c) c.Components)
        ''' <summary>
        ''' Set once at fetch from the assembly details. UnitCost and Cost both read this stored
        ''' value.
        ''' </summary>
        Private Shared ReadOnly _EstimatedCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EstimatedCost)
        ''' <summary>
        ''' Unit of measure id of the quantity. It picks both the display details and the conversion
        ''' factor to the product's base unit.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Goes through ProductDetails, so every assembly flag below depends on the cached product
        ''' for ProductId.
        ''' </summary>
        Public ReadOnly Property AssemblyDetails() As AssemblyDetailInfo
            Get
                Return ProductDetails.AssemblyDetails
            End Get
        End Property

        ''' <summary>
        ''' The product is not held on this object. Each read looks it up again in the shared detail
        ''' cache, so it reflects whatever the cache holds at that moment.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.ProductId)
            End Get
        End Property

        Public ReadOnly Property ItemType() As Enumerations.ComponentItemType
            Get
                Return GetProperty(_ItemTypeProperty)
            End Get
        End Property

        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Public ReadOnly Property WastagePercentage() As Decimal
            Get
                Return GetProperty(_WastagePercentageProperty)
            End Get
        End Property

        Public ReadOnly Property IsReturnable() As Boolean
            Get
                Return GetProperty(_IsReturnableProperty)
            End Get
        End Property

        <StringLength(100)> _
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded once on first read, keyed by this component's assembly details Id. The value
        ''' stays until RefreshSubAssemblyComponents replaces it.
        ''' </summary>
        Public ReadOnly Property Components() As AssemblyComponentInfoList
            Get
                ' FieldExists is true only once a value has been loaded, so the list query runs at
                ' most once per instance unless a refresh replaces it.
                If Not FieldManager.FieldExists(_ComponentsProperty) Then
                    LoadProperty(_ComponentsProperty, AssemblyComponentInfoList.GetList(Me.AssemblyDetails.Id))
                End If
                Return GetProperty(_ComponentsProperty)
            End Get
        End Property

        <PositiveRange()> _
        Public ReadOnly Property EstimatedCost() As Decimal
            Get
                Return GetProperty(_EstimatedCostProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                ' Looked up in the shared cache on each read, keyed by the stored unit id.
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' The factor comes from the product's own unit list, so the same unit id can
                ' convert differently for different products.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Public ReadOnly Property CanManufactureOnTheFly() As Boolean
            Get
                ' Both flags must be set. A product that cannot be manufactured never reports
                ' on-the-fly manufacture, whatever its second flag says.
                Return AssemblyDetails.CanManufacture AndAlso AssemblyDetails.CanManufactureOnTheFly
            End Get
        End Property

        Public ReadOnly Property IsAssembly() As Boolean
            Get
                ' Requires the product to be manufacturable and its assembly details to pass their
                ' own validity check.
                Return AssemblyDetails.CanManufacture AndAlso AssemblyDetails.IsValid
            End Get
        End Property

        Public ReadOnly Property UnitCost() As Decimal
            Get
                ' Returns the stored estimate as is. Nothing is divided or converted here.
                Return EstimatedCost
            End Get
        End Property

        ''' <summary>
        ''' Gross-up for wastage, then price. Example: Quantity 9, WastagePercentage 10, UnitCost
        ''' 2.50 gives 9 / 0.9 = 10, times 2.50 = 25.00. The result is rounded away from zero to the
        ''' company currency's decimal places.
        ''' </summary>
        Public ReadOnly Property Cost() As Decimal
            Get
                ' The wastage divisor is 1 minus WastagePercentage/100. At 0 percent the quantity
                ' is unchanged, and SafeDivide handles the division. The rounding precision is
                ' read from the company currency on every call.
                Return (Math.Round((Quantity.SafeDivide(1 - (WastagePercentage / 100)) * UnitCost), UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Get
        End Property

#End Region

#Region " Business Methods "

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' Reloads by AssemblyDetails.Id, the same key the lazy Components getter uses.
        ''' </summary>
        Friend Sub RefreshSubAssemblyComponents()
            ' Always queries and overwrites the field, even when the lazy getter has not loaded it
            ' yet.
            LoadProperty(_ComponentsProperty, AssemblyComponentInfoList.GetList(Me.AssemblyDetails.Id))
        End Sub


#End Region

#Region " Shared Methods "

        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As AssemblyComponentInfo
            ' FetchChild creates the instance and passes the reader to Child_Fetch. The caller
            ' must already have the reader positioned on the row to read.
            Return DataPortal.FetchChild(Of AssemblyComponentInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' EstimatedCost must stay last. It reads ProductId, Quantity and UnitOfMeasure, which are
        ''' all loaded above.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("AssemblyComponentId"))
                LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                ' The integer ComponentItemTypeId column is converted to the ComponentItemType
                ' enum as it is loaded.
                LoadPropertyConvert(Of Enumerations.ComponentItemType, Integer)(_ItemTypeProperty, .GetInteger("ComponentItemTypeId"))
                LoadProperty(_WastagePercentageProperty, .GetDecimal("WastagePercentage"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_IsReturnableProperty, .GetBoolean("IsReturnable"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                ' Quantity is converted to the product's base unit before costing. For example, 3
                ' of a unit with factor 12 is costed as 36. The default costing location is always
                ' used.
                LoadProperty(_EstimatedCostProperty, Me.AssemblyDetails.GetEstimatedCost(DefaultManager.GetManager.MF.DefaultCostingLocation, Me.Quantity * UnitOfMeasureFactor, False))
            End With
        End Sub

#End Region

    End Class

End Namespace
