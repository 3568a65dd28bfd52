' Represents one product charge rate attached to a contract: the rate, its charge type and product
' type, plus links to a product group, sort code, product and price scale. Child_Fetch loads the
' scalar columns straight into CSLA managed properties but keeps the four links only as integer
' ids in private fields. Each linked object is fetched on the first read of its property, through
' that type's GetObject with the stored id. It is then held in the field manager so later reads
' reuse it.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Namespace Common

  <Serializable()> _
  Public NotInheritable Class ContractProductChargeRateDetailInfo
    Inherits CalvefenReadOnlyBase(Of ContractProductChargeRateDetailInfo)

#Region " Business and Validation Rules "

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Int32
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _ContractIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.ContractId)
    ''' <summary>
    ''' Private, so the owning contract id is loaded from the row but not exposed to callers.
    ''' </summary>
    Private ReadOnly Property ContractId As Int32
      Get
        Return GetProperty(_ContractIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _ProductTypeProperty As PropertyInfo(Of ContractProductType) = RegisterProperty(Of ContractProductType)(Function(c) c.ProductType)
    Public ReadOnly Property ProductType As ContractProductType
      Get
        Return GetProperty(_ProductTypeProperty)
      End Get
    End Property

    Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Inventory.ProductGroupDetailInfo) = RegisterProperty(Of Inventory.ProductGroupDetailInfo)(Function(c) c.Group)
    Public ReadOnly Property Group As Inventory.ProductGroupDetailInfo
      Get
        ' FieldExists stays false until LoadProperty has run once for this property, so only the
        ' first read calls GetObject. The same pattern guards SortCode, Product and PriceScale.
        If FieldManager.FieldExists(_GroupProperty) = False Then
          LoadProperty(_GroupProperty, Inventory.ProductGroupDetailInfo.GetObject(_GroupId))
        End If
        Return GetProperty(_GroupProperty)
      End Get
    End Property
    ''' <summary>
    ''' Filled from ProductGroupId in Child_Fetch and used only by the Group getter. The other three
    ''' id fields play the same role for their own properties.
    ''' </summary>
    Private _GroupId As Int32

    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of SortCodeDetailInfo) = RegisterProperty(Of SortCodeDetailInfo)(Function(c) c.SortCode)
    Public ReadOnly Property SortCode As SortCodeDetailInfo
      Get
        If FieldManager.FieldExists(_SortCodeProperty) = False Then
          LoadProperty(_SortCodeProperty, SortCodeDetailInfo.GetObject(_SortCodeId))
        End If
        Return GetProperty(_SortCodeProperty)
      End Get
    End Property
    Private _SortCodeId As Int32

    Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Inventory.ProductDetailInfo) = RegisterProperty(Of Inventory.ProductDetailInfo)(Function(c) c.Product)
    Public ReadOnly Property Product As Inventory.ProductDetailInfo
      Get
        If FieldManager.FieldExists(_ProductProperty) = False Then
          LoadProperty(_ProductProperty, Inventory.ProductDetailInfo.GetObject(_ProductId))
        End If
        Return GetProperty(_ProductProperty)
      End Get
    End Property
    Private _ProductId As Int32

    Private Shared ReadOnly _ChargeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ChargeRate)
    Public ReadOnly Property ChargeRate As Decimal
      Get
        Return GetProperty(_ChargeRateProperty)
      End Get
    End Property

    Private Shared ReadOnly _ChargeTypeProperty As PropertyInfo(Of ContractChargeType) = RegisterProperty(Of ContractChargeType)(Function(c) c.ChargeType)
    Public ReadOnly Property ChargeType As ContractChargeType
      Get
        Return GetProperty(_ChargeTypeProperty)
      End Get
    End Property

    Private Shared ReadOnly _PriceScaleProperty As PropertyInfo(Of Inventory.PriceScaleDetailInfo) = RegisterProperty(Of Inventory.PriceScaleDetailInfo)(Function(c) c.PriceScale)
    Public ReadOnly Property PriceScale As Inventory.PriceScaleDetailInfo
      Get
        If FieldManager.FieldExists(_PriceScaleProperty) = False Then
          LoadProperty(_PriceScaleProperty, Inventory.PriceScaleDetailInfo.GetObject(_PriceScaleId))
        End If
        Return GetProperty(_PriceScaleProperty)
      End Get
    End Property
    Private _PriceScaleId As Int32

#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Called by ContractProductChargeRateDetailInfoList for each row of its reader. With the
    ''' constructor private, this is the way to build an instance.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ContractProductChargeRateDetailInfo
      Return DataPortal.FetchChild(Of ContractProductChargeRateDetailInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the current row without advancing the reader, since the caller owns the Read loop.
    ''' Column names follow [cm].[ContractProductChargeRate], which the list reads with SELECT *.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("ContractProductChargeRateId"))
        LoadProperty(_ContractIdProperty, .GetInteger("ContractId"))
        ' The product type and charge type id columns are converted to their enums by GetEnum
        ' rather than kept as integers.
        LoadProperty(_ProductTypeProperty, .GetEnum(Of ContractProductType)("ContractProductTypeId"))
        _GroupId = .GetInteger("ProductGroupId")
        _SortCodeId = .GetInteger("ProductSortCodeId")
        _ProductId = .GetInteger("ProductId")
        LoadProperty(_ChargeTypeProperty, .GetEnum(Of ContractChargeType)("ContractChargeTypeId"))
        _PriceScaleId = .GetInteger("PriceScaleId")
        ' ChargeRate is kept as Decimal, so the value from the row never passes through floating
        ' point.
        LoadProperty(_ChargeRateProperty, .GetDecimal("ChargeRate"))
      End With
    End Sub

#End Region

  End Class

End Namespace
