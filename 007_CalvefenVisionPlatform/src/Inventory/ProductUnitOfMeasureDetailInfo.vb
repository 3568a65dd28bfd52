' Represents one unit of measure offered for a product, filled from a joined product-unit and unit
' row and read-only after load. Each instance keeps a reference to the default unit that the
' parent list passes in, so UnitOfMeasureFactor can compare this unit's base quantity with the
' default's, using cached UnitOfMeasureDetailInfo objects looked up by Id. CanSell and CanBuy
' combine their stored flags with Active.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory

  <Serializable()> Public NotInheritable Class ProductUnitOfMeasureDetailInfo
    Inherits CalvefenReadOnlyBase(Of ProductUnitOfMeasureDetailInfo)


#Region " Properties and Methods "

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public ReadOnly Property Code() As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public ReadOnly Property Active() As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    Public ReadOnly Property Base As Boolean
      Get
        Return GetProperty(_BaseProperty)
      End Get
    End Property
    Private Shared ReadOnly _BaseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Base)

    Public ReadOnly Property CanSell As Boolean
      Get
        ' An inactive unit is never sellable, whatever the stored CanSell flag holds; CanBuy below
        ' follows the same rule.
        Return GetProperty(_CanSellProperty) AndAlso Active
      End Get
    End Property
    Private Shared ReadOnly _CanSellProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanSell)

    Public ReadOnly Property CanBuy As Boolean
      Get
        Return GetProperty(_CanBuyProperty) AndAlso Active
      End Get
    End Property
    Private Shared ReadOnly _CanBuyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanBuy)

    Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
      Get
        ' Id holds UnitOfMeasureId, so this looks up the shared unit definition in the detail
        ' cache rather than the product-specific row.
        Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.Id)
      End Get
    End Property

    Public ReadOnly Property DefaultUnitOfMeasure As ProductUnitOfMeasureDetailInfo
      Get
        ' Set at fetch time to the list's first unit, or to this instance itself when it is that
        ' first unit, so it is not Nothing after a fetch.
        Return GetProperty(_DefaultUnitOfMeasureProperty)
      End Get
    End Property
    Private Shared ReadOnly _DefaultUnitOfMeasureProperty As PropertyInfo(Of ProductUnitOfMeasureDetailInfo) = RegisterProperty(Of ProductUnitOfMeasureDetailInfo)(Function(c) c.DefaultUnitOfMeasure)

    Public ReadOnly Property UnitOfMeasureFactor As Decimal
      Get
        ' Ratio of base quantities: a unit holding 12 base units against a default holding 1 gives
        ' 12, and the default unit itself gives 1 for any non-zero quantity because it divides by
        ' its own value.
        Return Me.UnitOfMeasureDetails.BaseQuantity / Me.DefaultUnitOfMeasure.UnitOfMeasureDetails.BaseQuantity
      End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
      'prevent direct construction.
    End Sub

    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader,
                                    ByVal base As ProductUnitOfMeasureDetailInfo) As ProductUnitOfMeasureDetailInfo
      Return DataPortal.FetchChild(Of ProductUnitOfMeasureDetailInfo)(dr, base)
    End Function

#End Region

#Region " Data Methods "

    ''' <summary>
    ''' Column names differ from property names: IsDefault feeds Base and CanPurchase feeds CanBuy.
    ''' A Nothing base means this row is the first one loaded, so it becomes its own default.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal base As ProductUnitOfMeasureDetailInfo)
      With edr
        LoadProperty(_IdProperty, .GetInteger("UnitOfMeasureId"))
        LoadProperty(_CodeProperty, .GetString("Code"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_BaseProperty, .GetBoolean("IsDefault"))
        LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
        LoadProperty(_CanSellProperty, .GetBoolean("CanSell"))
        LoadProperty(_CanBuyProperty, .GetBoolean("CanPurchase"))
        LoadProperty(Of ProductUnitOfMeasureDetailInfo)(_DefaultUnitOfMeasureProperty, If(base Is Nothing, Me, base))
      End With
    End Sub

#End Region

  End Class

End Namespace
