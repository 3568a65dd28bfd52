' A purchase order line that charges its cost to a job. Account is the job key and Account2 is the
' product key. The line reads job, product, cost category and unit of measure details from a
' shared cache and uses them in place of its base values for project, unit factor, totals,
' extended description and whether negative lines are allowed. AddBusinessRules registers rules
' that check the job, product, cost centre, stage, category and quantities, and that recompute job
' charge and product cost when those properties change. The factory methods set the line type to
' JS and a default materials cost category before the base create runs. Fetch, insert, update and
' delete pass straight to the base On* methods.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Text
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

  ''' <summary>
  ''' PurchaseLine class
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class JSPurchaseOrderLine
    Inherits PurchaseOrderLine
    Implements IJobDetail, IProductDetail

#Region " Business Properties "

    ''' <summary>
    ''' Account is the cache key, so changing it changes every job-derived value at once, including
    ''' Project.
    ''' </summary>
    Public ReadOnly Property JobDetails As JobDetailInfo Implements IJobDetail.JobDetails
      Get
        Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Account)
      End Get
    End Property

    Public ReadOnly Property CostCategoryDetails As CostCategoryDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(Me.CostCategory)
      End Get
    End Property

    Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
      Get
        ' Account2 is the product key. Every product-derived override below reads through this
        ' property on each access.
        Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account2)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
      End Get
    End Property
#End Region

#Region " Overriden Properties "

    ''' <summary>
    ''' The stored project is never independent of the job. The getter reads ProjectId from the job,
    ''' and CanWriteProperty refuses writes to Project.
    ''' </summary>
    Public Overrides Property Project As Integer
      Get
        Return Me.JobDetails.ProjectId
      End Get

      Set(value As Integer)
        ' The incoming value is discarded. The job's ProjectId is loaded instead, so Project
        ' always follows Account.
        Me.LoadProperty(_ProjectProperty, Me.JobDetails.ProjectId)
      End Set
    End Property

    Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
      Get
        ' The factor comes from the product's own unit-of-measure list for the line's
        ' UnitOfMeasure, so the same unit can have different factors on different products.
        Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
      End Get
    End Property

    ''' <summary>
    ''' If the product has a unit volume, the total is BaseQuantity times that volume, in the
    ''' product's measure. For example, BaseQuantity 12 with a unit volume of 0.5 gives 6. Without a
    ''' unit volume, the base calculation is used.
    ''' </summary>
    Public Overrides ReadOnly Property TotalVolume As Volume
      Get
        Dim volume As Volume

        If Me.ProductDetails.Volume Is Nothing Then
          volume = MyBase.TotalVolume

        Else

          volume = New Volume With
          {
            .Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value,
            .Measure = Me.ProductDetails.Volume.Measure
          }

        End If

        Return volume

      End Get
    End Property

    ''' <summary>
    ''' Same rule as TotalVolume, using the product's unit mass.
    ''' </summary>
    Public Overrides ReadOnly Property TotalWeight As Mass
      Get
        Dim weight As Mass

        If Me.ProductDetails.Mass Is Nothing Then
          weight = MyBase.TotalWeight

        Else

          weight = New Mass With
          {
            .Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value,
            .Measure = Me.ProductDetails.Mass.Measure
          }

        End If

        Return weight
      End Get
    End Property

    Public Overrides ReadOnly Property ExtendedDescription As String
      Get
        Return Me.ProductDetails.ExtendedDescription
      End Get
    End Property

    Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
      Get
        Dim p As ProductDetailInfo = Me.ProductDetails

        ' Negative lines are allowed only for products that are not assemblies and are neither
        ' serial nor lot tracked.
        Return Not p.IsAssembly AndAlso Not p.IsSerialTracked AndAlso Not p.IsLotTracked

      End Get
    End Property

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' The order of checks matters. Location and Project are refused first, then the job columns,
    ''' product and unit of measure are always allowed regardless of the base. Any other property
    ''' defers to the base.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      If propertyName.Equals(_LocationProperty.Name) Then Return False
      If propertyName.Equals(_ProjectProperty.Name) Then Return False

      ' Enable standard job columns
      If propertyName.Equals(_CostCentreProperty.Name) _
        OrElse propertyName.Equals(_StageProperty.Name) _
        OrElse propertyName.Equals(_CostCategoryProperty.Name) _
        OrElse propertyName.Equals(_ChargeProperty.Name) Then

        Return True
      End If

      If propertyName.Equals(_Account2Property.Name) _
        OrElse propertyName.Equals(_UnitOfMeasureProperty.Name) Then

        Return True

      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Lower priority numbers run first for a property, so checks at 0 or 1 run before the
    ''' recalculations at 2. Account2Required at -1 runs before the product checks. The dependent
    ''' properties make a change to Account recheck CostCentre and Stage, and a change to Account2
    ''' recheck Location and QuantityOrder.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf ValidateJob, _AccountProperty, 0)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf StopOrdersValidated, _AccountProperty, 1)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf CommonRules.ValidPurchaseProduct, _Account2Property, 0)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf CommonRules.ValidJobProduct, _Account2Property, 1)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf CheckStopPurchaseOrder, _QuantityOrderProperty, 5)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf CostCentreRequired, _CostCentreProperty, 0)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf StageRequired, _StageProperty, 0)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf CostCategoryRequired, _CostCategoryProperty, 0)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf ValidateCostCentre, _CostCentreProperty, 1)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf ValidateStage, _StageProperty, 1)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf ValidateCostCategory, _CostCategoryProperty, 1)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateJobStockRelatedProperties, _AccountProperty, 2)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateJobCharge, _CostCategoryProperty, 2)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateJobCharge, _UnitCostExclusiveProperty, 2)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateJobCharge, _UnitCostInclusiveProperty, 2)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateJobCharge, _CostExclusiveProperty, 2)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateJobCharge, _CostInclusiveProperty, 2)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateJobCharge, _QuantityOrderProperty, 2)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateJobCharge, _UnitOfMeasureProperty, 2)
      ValidationRules.AddDependentProperty(_AccountProperty, _CostCentreProperty)
      ValidationRules.AddDependentProperty(_AccountProperty, _StageProperty)
      ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, _Account2Property, -1)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf CommonRules.ValidProduct, _Account2Property)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateProductCostProperties, _Account2Property, 2)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateProductCostProperties, _QuantityOrderProperty, 1)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
      ValidationRules.AddRule(Of JSPurchaseOrderLine)(AddressOf ValidateSupplierOrderQuantity, _QuantityOrderProperty, 1)
      ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
      ValidationRules.AddDependentProperty(_Account2Property, _QuantityOrderProperty)
    End Sub


    ''' <summary>
    ''' The rule is skipped outside a root parent, and for an existing line whose Account field is
    ''' not dirty. This means a stored line is not re-flagged for its job unless the job is changed.
    ''' </summary>
    Private Shared Function ValidateJob(target As JSPurchaseOrderLine, e As RuleArgs) As Boolean

      If target.RootParent Is Nothing OrElse _
        (Not target.IsNew AndAlso Not target.FieldManager.IsFieldDirty(_AccountProperty)) Then

        Return True

      End If

      ' The general job check runs first. The inactive test below can then override its result and
      ' message.
      Dim result As Boolean = CommonRules.ValidJob(target, e)


      If target.JobDetails.IsValid Then

        If Not target.JobDetails.Active Then

          ' An inactive job is only a warning on an existing line of a processed document, and an
          ' error otherwise. RootParent must implement IProcessable, or the DirectCast throws.
          e.Severity = If(DirectCast(target.RootParent, IProcessable).IsProcessed AndAlso Not target.IsNew, _
                          RuleSeverity.Warning,
                          RuleSeverity.Error)

          e.Description = "This job is inactive"

          result = False

        End If

      End If

      Return result

    End Function


#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Instances come only from the factory methods and the data portal.
    ''' </summary>
    Protected Sub New()
      ' require use of factory method
    End Sub


    Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader,
                                               currencyDetails As CurrencyDetailInfo) _
                                               As JSPurchaseOrderLine

      ' Passing PurchaseLineType.JS here supplies the accountType argument that Child_Fetch
      ' forwards to OnFetch.
      Return DataPortal.FetchChild(Of JSPurchaseOrderLine)(edr, PurchaseLineType.JS, currencyDetails)

    End Function

    Protected Friend Shared Function NewObject() As JSPurchaseOrderLine

      Return DataPortal.CreateChild(Of JSPurchaseOrderLine)()

    End Function

    ''' <summary>
    ''' Builds a new line from an existing one through Child_Create(source).
    ''' </summary>
    Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As JSPurchaseOrderLine

      Return DataPortal.CreateChild(Of JSPurchaseOrderLine)(source)

    End Function

    ''' <summary>
    ''' LoadProperty sets values without running validation rules, so the line type and default
    ''' category are in place before the base create, without triggering UpdateJobCharge.
    ''' </summary>
    Private Sub Child_Create()

      Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.JS)
      SetDefaultCostCategory()

      MyBase.Child_Create()

    End Sub

    Private Sub Child_Create(source As IPurchaseTransactionLine)

      Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.JS)
      ' The quantity is copied here, before the base create, along with the line type and
      ' category.
      Me.LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
      SetDefaultCostCategory()

      MyBase.Child_Create(source)

    End Sub

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader,
                            accountType As PurchaseLineType,
                            currencyDetails As CurrencyDetailInfo)

      Me.OnFetch(edr, accountType, currencyDetails)

    End Sub


    ''' <summary>
    ''' Insert and update share one routine that takes the owning order.
    ''' </summary>
    Private Sub Child_Insert(parent As PurchaseOrder)
      Me.OnInsertUpdate(parent)

    End Sub

    Private Sub Child_Update(parent As PurchaseOrder)
      Me.OnInsertUpdate(parent)

    End Sub

    Private Sub Child_DeleteSelf(parent As PurchaseOrder)
      Me.OnDeleteSelf(parent)

    End Sub
#End Region

#Region " Set Defaults "

    ''' <summary>
    ''' Picks the active Materials category with the lowest Code. For example, if M01 is inactive
    ''' and M02 is active, M02 is chosen. If none qualifies, the category is cleared to Nothing.
    ''' </summary>
    Private Sub SetDefaultCostCategory()

      Dim cat = CostCategoryLookupInfoList.GetList.OrderBy(Function(o) o.Code). _
                  FirstOrDefault(Function(o) o.BaseCategoryType = BaseCostCategory.Materials AndAlso o.Active)

      If cat IsNot Nothing Then

        Me.LoadProperty(_CostCategoryProperty, cat.Id)

      Else

        Me.LoadProperty(_CostCategoryProperty, Nothing)

      End If

    End Sub

#End Region

  End Class

End Namespace
