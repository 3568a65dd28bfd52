Imports Csla
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Common.SystemConfiguration
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Transaction


	''' <summary>
	''' Job-stock requisition line: the job is held in Account and the stock item in Account2. Job,
	''' product, cost category and unit details are read from the shared DetailInfoCache each time,
	''' keyed by the current property value.
	''' </summary>
	<Serializable()> _
	Public NotInheritable Class JSPurchaseRequisitionLine
		Inherits PurchaseRequisitionLine
		Implements JobCosting.Transaction.IJobDetail
		Implements Inventory.Transaction.IProductDetail


#Region " Business properties and methods "

		''' <summary>
		''' Get the current Job Details (Account).
		''' </summary>
		Public ReadOnly Property JobDetails() As JobDetailInfo Implements JobCosting.Transaction.IJobDetail.JobDetails
			Get
				Return DetailInfoCache.GetCache().GetObject(Of JobDetailInfo)(Me.Account)
			End Get
		End Property

		''' <summary>
		''' Get the current Cost Category Details.
		''' </summary>
		Public ReadOnly Property CostCategoryDetails() As JobCosting.CostCategoryDetailInfo
			Get
				Return DetailInfoCache.GetCache().GetObject(Of JobCosting.CostCategoryDetailInfo)(Me.CostCategory)
			End Get
		End Property

		''' <summary>
		''' Get the current Product Details (Account2).
		''' </summary>
		Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
			Get
				Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account2)
			End Get
		End Property

		''' <summary>
		''' Get the current Unit of Measure Details.
		''' </summary>
		Public ReadOnly Property UnitOfMeasureDetails() As Inventory.UnitOfMeasureDetailInfo
			Get
				Return DetailInfoCache.GetCache().GetObject(Of Inventory.UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
			End Get
		End Property

		''' <summary>
		''' Get OR Set the project group reference.
		''' </summary>
		Public Overrides Property Project() As Integer
			Get
				' The project always follows the job on Account. CanWriteProperty refuses Project,
				' and the setter ignores Value and loads the job's project id instead.
				Return Me.JobDetails.ProjectId
			End Get
			Set(ByVal Value As Integer)
				' LoadProperty stores the value without running rules or marking the line dirty.
				LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._ProjectProperty, Me.JobDetails.ProjectId)
			End Set
		End Property

		''' <summary>
		''' Get the Item Unit of Measure Factor.
		''' </summary>
		Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
			Get
				' Get Unit of Measure Factor.
				Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
			End Get
		End Property

		''' <summary>
		''' Gets total volume for base quantity
		''' </summary>
		Public Overrides ReadOnly Property TotalVolume() As Core.UnitManagement.Volume
			Get
				' Return total volume
				If ProductDetails.Volume Is Nothing Then
					' With no product volume, the base calculation is used unchanged.
					Return MyBase.TotalVolume
				Else
					Dim result As New Core.UnitManagement.Volume
					' Base quantity times the volume per base unit, in the product's measure. For
					' example, 12 units at 0.5 gives 6.
					result.Value = (Me.BaseQuantity * ProductDetails.Volume.Value)
					result.Measure = ProductDetails.Volume.Measure
					Return result
				End If
			End Get
		End Property

		''' <summary>
		''' Gets total weight (mass) for base quantity
		''' </summary>
		Public Overrides ReadOnly Property TotalWeight() As Core.UnitManagement.Mass
			Get
				' Return total mass
				If ProductDetails.Mass Is Nothing Then
					Return MyBase.TotalWeight
				Else
					Dim result As New Core.UnitManagement.Mass
					' Same as volume. For example, 4 units at 2.5 per unit gives 10 in the
					' product's mass measure.
					result.Value = (Me.BaseQuantity * ProductDetails.Mass.Value)
					result.Measure = ProductDetails.Mass.Measure
					Return result
				End If
			End Get
		End Property

		Public Overrides ReadOnly Property ExtendedDescription() As String
			Get
				Return ProductDetails.ExtendedDescription
			End Get
		End Property

		''' <summary>
		''' Determines whether a property may be written on this line type.
		''' </summary>
		''' <param name="propertyName">Name of the property.</param>
		Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
			' Location and Project cannot be edited on this line type, whatever the base allows.
			If propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._LocationProperty.Name) Then
				Return False
			ElseIf propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._ProjectProperty.Name) Then
				Return False
			ElseIf propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._CostCentreProperty.Name) OrElse _
				propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._StageProperty.Name) OrElse _
				propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._CostCategoryProperty.Name) OrElse _
				propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._ChargeProperty.Name) Then
				' The job-costing fields and the product and unit fields are always editable here.
				' Every other property defers to the base rule.
				Return True
			ElseIf propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._Account2Property.Name) OrElse _
				propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty.Name) Then
				Return True
			Else
				Return MyBase.CanWriteProperty(propertyName)
			End If
		End Function

#End Region

#Region " Validation Rules "

		''' <summary>
		''' Add the business and validation rules.
		''' </summary>
		''' <remarks></remarks>
		Protected Overrides Sub AddBusinessRules()
			' Add rules to other BOs.
			MyBase.AddBusinessRules()

			' Add validation rules for properties.

			' Account
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf Validation.CommonRules.ValidJob, _
				PurchaseLine(Of PurchaseRequisitionLine)._AccountProperty, 0)
			' Rules for a property run in ascending priority. Under CSLA's default, once a rule at
			' priority 0 or below breaks, higher-priority rules for that property are skipped. The
			' stop-orders check therefore runs only for a valid job.
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf PurchaseLine(Of PurchaseRequisitionLine).StopOrdersValidated, _
				PurchaseLine(Of PurchaseRequisitionLine)._AccountProperty, 1)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf CostCentreRequired, _
				PurchaseLine(Of PurchaseRequisitionLine)._CostCentreProperty, 0)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf StageRequired, _
				PurchaseLine(Of PurchaseRequisitionLine)._StageProperty, 0)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf CostCategoryRequired, _
				PurchaseLine(Of PurchaseRequisitionLine)._CostCategoryProperty, 0)

			' Validity checks at priority 1 run only after the matching required check at 0
			' passes.
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf ValidateCostCentre, _
				PurchaseLine(Of PurchaseRequisitionLine)._CostCentreProperty, 1)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf ValidateStage, _
				PurchaseLine(Of PurchaseRequisitionLine)._StageProperty, 1)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf ValidateCostCategory, _
				PurchaseLine(Of PurchaseRequisitionLine)._CostCategoryProperty, 1)

			' Updates at priority 2 come after the validation for the same property, so they act
			' only on a job that passed its checks.
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateJobStockRelatedProperties, _
			 PurchaseLine(Of PurchaseRequisitionLine)._AccountProperty, 2)
			' The job charge is recalculated whenever the category, any unit or total cost, the
			' quantity or the unit of measure changes.
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateJobCharge, _
			 PurchaseLine(Of PurchaseRequisitionLine)._CostCategoryProperty, 2)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateJobCharge, _
			 PurchaseLine(Of PurchaseRequisitionLine)._UnitCostExclusiveProperty, 2)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateJobCharge, _
			 PurchaseLine(Of PurchaseRequisitionLine)._UnitCostInclusiveProperty, 2)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateJobCharge, _
			 PurchaseLine(Of PurchaseRequisitionLine)._CostExclusiveProperty, 2)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateJobCharge, _
			 PurchaseLine(Of PurchaseRequisitionLine)._CostInclusiveProperty, 2)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateJobCharge, _
			 PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, 2)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateJobCharge, _
			 PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty, 2)

			' Changing the job re-runs the cost centre and stage rules, because they are checked
			' against the job.
			ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseRequisitionLine)._AccountProperty, _
			 PurchaseLine(Of PurchaseRequisitionLine)._CostCentreProperty)
			ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseRequisitionLine)._AccountProperty, _
			 PurchaseLine(Of PurchaseRequisitionLine)._StageProperty)

			' Account2
			ValidationRules.AddRule(Of IPurchaseTransactionLine)( _
				AddressOf Account2Required, _
				PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, -1)
			' The required check at priority -1 runs first. The product must then be purchasable
			' at 0 and valid for the job at 1.
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf Validation.CommonRules.ValidPurchaseProduct, _
			 PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 0)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)( _
				AddressOf Validation.CommonRules.ValidJobProduct, _
			 PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 1)
			' Product-related fields are refreshed at the same priority as the job-product check.
			' Costs are refreshed at 2, after both.
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateProductRelatedProperties, _
			 PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 1)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, _
			 PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 2)
			' Quantity changes refresh costs at priority 1, ahead of the job charge update at 2.
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, _
			 PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, 1)
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, _
			 PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty, 2)
			' No priority is given here, so it runs at the default of 0.
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf ValidateUOM, _
						   PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty)
			' Priority 5 makes this the last rule run for a quantity change.
			ValidationRules.AddRule(Of JSPurchaseRequisitionLine)(AddressOf CheckStopPurchaseOrder, _
			  PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, 5)

			' Changing the product re-runs the location rules.
			ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseRequisitionLine)._Account2Property,
			  PurchaseLine(Of PurchaseRequisitionLine)._LocationProperty)
			' also update product price and cost when the quantity order is changed since they will not be notified if the quantity is zero
			ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseRequisitionLine)._Account2Property,
			  PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty)
		End Sub

#End Region

#Region " Private Methods "

		''' <summary>
		''' Set the default cost category for this purchase requisition line
		''' </summary>
		''' <remarks></remarks>
		Private Sub SetDefaultCostCategory()
			'Get the first active cost category with a category style of materials and use that as the default for the purchase line
			Dim categories = CostCategoryLookupInfoList.GetList()
			' Picks the active materials category with the lowest Code. For example, active codes
			' M20 and M10 give M10.
			Dim category = (From o In categories Order By o.Code Where o.BaseCategoryType = Enumerations.BaseCostCategory.Materials AndAlso o.Active).FirstOrDefault
			If category IsNot Nothing Then
				LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._CostCategoryProperty, category.Id)
			Else
				' 0 means no default category.
				LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._CostCategoryProperty, 0)
			End If

		End Sub

#End Region

#Region " Factory Methods "

		''' <summary>
		''' Hides the ability to create a new instanace (dynamically) through the base class.
		''' </summary>
		''' <remarks></remarks>
		Protected Sub New()
			' Require use of factory methods
		End Sub

		''' <summary>
		''' Returns an instance of the class based on existing data.
		''' </summary>
		''' <param name="edr">Extended data reader containing record details.</param>
		''' <param name="currencyDetails">Currency Details.</param>
		Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As JSPurchaseRequisitionLine
			' The JS line type is passed through to Child_Fetch and then to the shared OnFetch.
			Return DataPortal.FetchChild(Of JSPurchaseRequisitionLine)(edr, Enumerations.PurchaseLineType.JS, currencyDetails)
		End Function

		''' <summary>
		''' Returns a new instance of the class.
		''' </summary>
		Protected Friend Overloads Shared Function NewObject() As JSPurchaseRequisitionLine
			Return DataPortal.CreateChild(Of JSPurchaseRequisitionLine)()
		End Function

		''' <summary>
		''' Returns a new instance of the class.
		''' </summary>
		''' <param name="source">Source line to copy from.</param>
		Protected Friend Overloads Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As JSPurchaseRequisitionLine
			Return DataPortal.CreateChild(Of JSPurchaseRequisitionLine)(source)
		End Function

		''' <summary>
		''' Create a new instance of the object.
		''' </summary>
		Private Overloads Sub Child_Create()
			' Set defaults
			LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._AccountTypeProperty, Enumerations.PurchaseLineType.JS)
			' The line type and default category are loaded before the base create, so the base
			' sees a JS line that already has a category.
			Me.SetDefaultCostCategory()
			MyBase.Child_Create()
		End Sub

		''' <summary>
		''' Create a new instance of the object.
		''' </summary>
		Private Overloads Sub Child_Create(ByVal source As IPurchaseTransactionLine)
			' Set defaults
			LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._AccountTypeProperty, Enumerations.PurchaseLineType.JS)
			' The source's quantity is loaded before the base copy runs.
			LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, source.QuantityOrder)
			Me.SetDefaultCostCategory()
			MyBase.Child_Create(source)
		End Sub

		''' <summary>
		''' Gets an existing object.
		''' </summary>
		Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As Enumerations.PurchaseLineType, ByVal currencyDetails As Common.CurrencyDetailInfo)
			OnFetch(edr, accountType, currencyDetails)
		End Sub

		''' <summary>
		''' Create a new object.
		''' </summary>
		''' <param name="parent">Parent PurchaseRequisition.</param>
		''' <remarks></remarks>
		Private Overloads Sub Child_Insert(ByVal parent As PurchaseRequisition)
			' Save the object
			OnInsertUpdate(parent)
		End Sub

		''' <summary>
		''' Update an existing object.
		''' </summary>
		''' <param name="parent">Parent PurchaseRequisition.</param>
		Private Overloads Sub Child_Update(ByVal parent As PurchaseRequisition)
			' Save the object
			OnInsertUpdate(parent)
		End Sub

		''' <summary>
		''' Delete an object.
		''' </summary>
		''' <param name="parent">Parent PurchaseRequisition.</param>
		Private Overloads Sub Child_DeleteSelf(ByVal parent As PurchaseRequisition)
			' Delete the object
			OnDeleteSelf(parent)
		End Sub

#End Region


	End Class

End Namespace
