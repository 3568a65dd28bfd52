' Represents a job estimate line for an inventory product, where the Account property holds the
' product key. Product, location and unit of measure details are read from the shared detail
' cache. Business rules run in priority order on the same property change. At priority 1 they
' validate the location and unit of measure and, when the product changes, fill in the assembly,
' description and a default unit of measure. At priority 2 they recalculate the unit cost, and at
' priority 3 they update the cost category. Write access depends on the parent estimate's state
' and on whether the line is invoiced.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Csla
Imports Csla.Validation

Namespace JobCosting.Transaction

    <Serializable()> _
    Public NotInheritable Class ICJobEstimateLine

        Inherits JobEstimateLine

        Implements IProductDetail

#Region " Constructors "

        Protected Sub New()
        End Sub

#End Region

#Region " Inventory "

#Region " Main Properties "


        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' The product is looked up by the Account value, so Account must hold a product
                ' key on this line type.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
            End Get
        End Property

#End Region

#Region " Other Properties "

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' Returns the factor defined in the product's own unit of measure list for the
                ' selected unit. The cost rules multiply by it to convert line quantities and
                ' costs to base units.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

#End Region

#End Region

#Region " Entity Properties "

        Private ReadOnly Property TransactionDate() As Date
            Get
                ' The line must belong to an IJobTransactionLineList with a root parent before
                ' this can be read.
                Return DirectCast(Me.Parent, IJobTransactionLineList).RootParent.TransactionDate
            End Get
        End Property


        Public Overrides ReadOnly Property AllowedBaseCostCategories() As IEnumerable(Of Core.Enumerations.BaseCostCategory)
            Get
                ' An inventory estimate line may only use the Materials base cost category.
                Return New List(Of Core.Enumerations.BaseCostCategory)(New Core.Enumerations.BaseCostCategory() {Core.Enumerations.BaseCostCategory.Materials})
            End Get
        End Property

#End Region

#Region " Static Lifetime Management "

        Protected Friend Shared Shadows Function NewObject() As ICJobEstimateLine

            Return DataPortal.CreateChild(Of ICJobEstimateLine)()

        End Function

        Protected Friend Shared Shadows Function GetObject(ByVal source As IJobTransactionLine) As ICJobEstimateLine

            ' A missing source yields a blank new line instead of a copy.
            If source Is Nothing Then
                Return NewObject()
            Else
                Return DataPortal.CreateChild(Of ICJobEstimateLine)(source)
            End If

        End Function

        Protected Friend Shared Shadows Function GetObject(ByVal edr As ExtendedSafeDataReader) As ICJobEstimateLine

            ' Passing JobLineType.IC tells Child_Fetch and OnFetch which kind of line is being
            ' read.
            Return DataPortal.FetchChild(Of ICJobEstimateLine)(edr, Core.Enumerations.JobLineType.IC)

        End Function

#End Region

#Region " Update Control "

        ''' <summary>
        ''' The checks run in order. If the lines cannot be modified, every property is locked. A
        ''' processed parent whose estimate is Accepted also locks every property. Location and unit
        ''' of measure are then writable while the line is not invoiced, and anything else falls
        ''' through to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If Not CanModifyLines() Then
                Return False
            End If

            'We cannot update the job estimate line of an accepted job estimate 
            'if it is the current job estimate.
            If ParentProcessed AndAlso _
                RootParent.JobEstimateStatus = Core.Enumerations.JobEstimateStatus.Accepted Then
                Return False
            End If

            'The location and unit of measure can be changed while the line is not invoiced.
            If propertyName.Equals(_LocationProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                If IsInvoiced = False Then
                    Return True
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Priorities fix the order within one change. Priority 1 fills the product-linked
            ' values and validates the location and unit of measure. Priority 2 then prices the
            ' line with those values, and priority 3 updates the cost category last.
            ValidationRules.AddRule(AddressOf ValueRequired, _AccountProperty)

            ValidationRules.AddRule(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(AddressOf UpdateProductLocation, _AccountProperty, 1)

            ValidationRules.AddRule(AddressOf UpdateProductCost, _AccountProperty, 2)
            ValidationRules.AddRule(AddressOf UpdateProductCost, _LocationProperty, 2)
            ValidationRules.AddRule(AddressOf UpdateProductCost, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(AddressOf UpdateProductCost, _QuantityProperty, 2)

            ValidationRules.AddRule(AddressOf CostCategoryChanged, _LocationProperty, 3)
            ValidationRules.AddRule(AddressOf CostCategoryChanged, _AccountProperty, 3)
            ValidationRules.AddRule(AddressOf CostCategoryChanged, _UnitOfMeasureProperty, 3)

            ValidationRules.AddRule(AddressOf ValidateLocation, _LocationProperty, 1)
            ValidationRules.AddRule(AddressOf ValidateUnitOfMeasure, _UnitOfMeasureProperty, 1)

            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidJobProduct, _AccountProperty)

            ' A change of product also re-runs the location, quantity and unit of measure rules,
            ' because all three depend on the product's lists and costs.
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _QuantityProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)

        End Sub

        ''' <summary>
        ''' This rule returns True on every path, since it only copies values. It does nothing
        ''' unless the product field is dirty, so editing other properties leaves the description
        ''' and unit of measure untouched.
        ''' </summary>
        Public Shared Function UpdateProductRelatedProperties(ByVal target As ICJobEstimateLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState Then Return True

            'Update properties that are linked to the account property (product).
            If target.FieldManager.IsFieldDirty(JobLine(Of JobEstimateLine)._AccountProperty) Then
                ' The line's assembly is set to the product's assembly id for assembly products,
                ' and to 0 otherwise.
                target.Assembly = If(target.ProductDetails.IsAssembly, target.ProductDetails.AssemblyDetails.Id, 0)
                target.Description = target.ProductDetails.Description
                ' The default unit is the first base unit that can be sold or bought. If there is
                ' none, it is the last unit that can be sold or bought, and if there is still
                ' none, it is 0. For example, with Box (buy, not base) and Each (sell, base), the
                ' result is Each.
                target.UnitOfMeasure = If(If(target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) (obj.CanSell OrElse obj.CanBuy) AndAlso obj.Base), target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanSell OrElse obj.CanBuy))?.Id, 0)
            End If

            Return True

        End Function

        Private Shared Function ValidateLocation(ByVal target As ICJobEstimateLine, ByVal e As RuleArgs) As Boolean

            ' The common rule runs first. If the product has no matching location flagged for
            ' jobs, the product message replaces whatever the common rule set.
            Dim result As Boolean = Validation.CommonRules.ValidLocation(target, e)
            If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location AndAlso obj.AllowJobs) Then
                e.Description = "A valid location that allows job transactions from the product must be selected"
                result = False
            End If
            Return result

        End Function

        Private Shared Function ValidateUnitOfMeasure(ByVal target As ICJobEstimateLine, ByVal e As RuleArgs) As Boolean

            ' The product-specific message replaces the common rule's message when the unit is not
            ' in the product's list.
            Dim result As Boolean = Validation.CommonRules.ValidUnitOfMeasure(target, e)
            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"
                result = False
            End If
            Return result

        End Function


        ''' <summary>
        ''' This rule only sets UnitCost and returns True on every path. It prices the line only
        ''' when the line has a parent and either the root is not processed or the product itself
        ''' has just changed.
        ''' </summary>
        Private Shared Function UpdateProductCost(ByVal target As ICJobEstimateLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState Then Return True

            'Update the unit cost while the job is not processed or when the product has changed.
            If target.Parent IsNot Nothing AndAlso _
                    (Not DirectCast(target.RootParent, IProcessable)?.IsProcessed OrElse _
                    target.FieldManager.IsFieldDirty(JobLine(Of JobEstimateLine)._AccountProperty)) Then

                'Retrieve Assembly cost information.
                Dim pdAsm As AssemblyDetailInfo = Nothing
                pdAsm = DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(target.Assembly)

                ' The assembly estimate is used when the product is an assembly with no stock at
                ' the location and negative stock is not allowed, or when the assembly is not the
                ' current version. Its quantity is in base units: for example, a quantity of 3
                ' with a factor of 12 asks for 36.
                If target.RootParent IsNot Nothing AndAlso ((target.ProductDetails.IsAssembly AndAlso _
                        Not target.ProductDetails.AllowNegativeStock AndAlso _
                        target.ProductDetails.GetStockOnHand(target.Location) = 0D) OrElse _
                        Not pdAsm?.IsCurrentVersion) Then
                    target.UnitCost = pdAsm.GetEstimatedCost(target.Location, target.Quantity * target.UnitOfMeasureFactor, True)
                Else
                    ' Last cost is used when the costing method is not Standard, unit cost edits
                    ' are off, and on-hand stock minus stock already used by lines at the location
                    ' is below zero. For example, 10 on hand with 12 used gives −2, so the last
                    ' cost applies. A last cost of 2.50 with a factor of 12 gives a unit cost of
                    ' 30.
                    If target.ProductDetails.CostingMethod <> Core.Enumerations.InventoryCostingMethod.Standard AndAlso _
                            Not target.ProductDetails.AllowUnitCostEdit AndAlso _
                            (target.ProductDetails.GetStockOnHand(target.Location) - target.GetStockUsedForLocation(target.Location, Integer.MaxValue) < 0D) Then
                        target.UnitCost = target.ProductDetails.GetLastCost(target.Location) * target.UnitOfMeasureFactor
                    Else
                        ' Otherwise, the total stock cost for the absolute base quantity is
                        ' divided by the absolute line quantity. For example, a total of 90 for 36
                        ' base units over a quantity of 3 gives 30.
                        target.UnitCost = target.ProductDetails.GetStockCost(target.Location, 0D, Math.Abs(target.BaseQuantity), Nothing, TrackingCommon.GetSerialNumberIds(target)).SafeDivide(System.Math.Abs(target.Quantity))
                    End If
                End If

            End If

            Return True

        End Function

#End Region

#Region " Life Time Management "

        Private Overloads Sub Child_Create()

            ' LoadProperty sets the IC line type without running rules, and it does so before base
            ' initialisation so the base class already sees an inventory line.
            Me.LoadProperty(_AccountTypeProperty, Core.Enumerations.JobLineType.IC)
            MyBase.Child_Create()

        End Sub

        Private Overloads Sub Child_Create(ByVal source As IJobTransactionLine)

            ' Type and defaults are set first, and then the source line's values are copied over
            ' them.
            Child_Create()
            MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As Core.Enumerations.JobLineType)

            OnFetch(edr, AccountType)

        End Sub

        ''' <summary>
        ''' Insert and update share one routine that takes the owning estimate.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As JobEstimate)

            OnInsertUpdate(parent)

        End Sub

        Private Overloads Sub Child_Update(ByVal parent As JobEstimate)

            OnInsertUpdate(parent)

        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As JobEstimate)

            OnDeleteSelf(parent)

        End Sub

#End Region

    End Class

End Namespace
