Option Strict On
Option Explicit On

Imports System.Transactions
Imports Csla
Imports Csla.Security
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Creditors.SafeData
Imports Calvefen.Vision.Platform.Currency.Validation
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Validation
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Validation
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Helpers

Namespace Creditors.Transaction

  ''' <summary>
  ''' JC purchase order line
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class JCPurchaseOrderLine
    Inherits PurchaseOrderLine
    Implements IJobDetail


    ''' <summary>
    ''' Returns their job account details
    ''' </summary>
    Public ReadOnly Property JobDetails As JobDetailInfo Implements IJobDetail.JobDetails
      Get
        ' Job details are read from the shared cache, keyed by the current account.
        Return DetailInfoCache.GetCache().GetObject(Of JobDetailInfo)(Account)
      End Get
    End Property

    ''' <summary>
    ''' Returns cost category details
    ''' </summary>
    Public ReadOnly Property CostCategoryDetails As CostCategoryDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of CostCategoryDetailInfo)(CostCategory)
      End Get
    End Property

    ''' <summary>
    ''' Get the project id from their accounts details
    ''' </summary>
    Public Overrides Property Project As Integer
      Get
        Return JobDetails.ProjectId
      End Get
      Set(value As Integer)
        ' The assigned value is ignored; the project is always reloaded from the job's details, so
        ' it cannot differ from the job.
        LoadProperty(_ProjectProperty, JobDetails.ProjectId)
      End Set
    End Property

    ''' <summary>
    ''' Get the extended description for their account
    ''' </summary>
    Public Overrides ReadOnly Property ExtendedDescription As String
      Get
        Return JobDetails.ExtendedDescription
      End Get
    End Property

    ''' <summary>
    ''' Determines if properties can be edited
    ''' </summary>
    ''' <param name="propertyName">property name</param>
    ''' <returns>Boolean</returns>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      ' Location and project are never editable here. Cost centre, stage, cost category and charge
      ' are always editable, whatever the base class would decide.
      If propertyName.Equals(_LocationProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_ProjectProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_CostCentreProperty.Name) OrElse propertyName.Equals(_StageProperty.Name) OrElse propertyName.Equals(_CostCategoryProperty.Name) OrElse propertyName.Equals(_ChargeProperty.Name) Then
        Return True
      End If

      Return MyBase.CanWriteProperty(propertyName)

    End Function

    ''' <summary>
    ''' Adds validation rules
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

      'Add Inherited rules
      MyBase.AddBusinessRules()

      'Account
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf CommonRules.ValidJob, _AccountProperty, 0)
      ' Priority 1 runs after ValidJob at priority 0, so the stop-orders check sees a job that has
      ' already been validated.
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf StopOrdersValidated, _AccountProperty, 1)

      'Cost Centre
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf CostCentreRequired, _CostCentreProperty, 0)
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf ValidateCostCentre, _CostCentreProperty, 1)

      'Stage
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf StageRequired, _StageProperty, 0)
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf ValidateStage, _StageProperty, 1)

      'Cost Category
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf CostCategoryRequired, _CostCategoryProperty, 0)
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf ValidateCostCategory, _CostCategoryProperty, 1)

      'Update Data
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf UpdateJobCostRelatedProperties, _AccountProperty, 2)
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf UpdateJobCharge, _CostCategoryProperty, 2)

      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf UpdateJobCharge, _UnitCostExclusiveProperty, 2)
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf UpdateJobCharge, _UnitCostInclusiveProperty, 2)

      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf UpdateJobCharge, _CostExclusiveProperty, 2)
      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf UpdateJobCharge, _CostInclusiveProperty, 2)

      ValidationRules.AddRule(Of JCPurchaseOrderLine)(AddressOf UpdateJobCharge, _QuantityOrderProperty, 2)

      'Add Dependencies
      ValidationRules.AddDependentProperty(_AccountProperty, _CostCentreProperty)
      ValidationRules.AddDependentProperty(_AccountProperty, _StageProperty)

    End Sub

    Protected Sub New()
      ' require use of factory methods
    End Sub

#Region "Factory Methods"

    Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As JCPurchaseOrderLine
      ' Rows are always fetched as JC lines, whatever the reader holds.
      Return DataPortal.FetchChild(Of JCPurchaseOrderLine)(edr, PurchaseLineType.JC, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As JCPurchaseOrderLine
      Return DataPortal.CreateChild(Of JCPurchaseOrderLine)()
    End Function

    Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As JCPurchaseOrderLine
      Return DataPortal.CreateChild(Of JCPurchaseOrderLine)(source)
    End Function

#End Region

#Region "Data Access"


    Private Sub Child_Create()
      ' The JC account type is loaded before the default category and the base create run.
      LoadProperty(_AccountTypeProperty, PurchaseLineType.JC)
      SetDefaultCostCategory()
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(source As IPurchaseTransactionLine)
      LoadProperty(_AccountTypeProperty, PurchaseLineType.JC)
      ' Quantity is copied from the source before the base create runs.
      LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
      SetDefaultCostCategory()
      MyBase.Child_Create(source)
    End Sub

    Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader,
                                    accountType As PurchaseLineType,
                                    currencyDetails As CurrencyDetailInfo)
      OnFetch(edr, accountType, currencyDetails)
    End Sub

    Private Shadows Sub Child_Insert(parent As PurchaseOrder)
      ' Insert and update share one path, so both write the line the same way.
      OnInsertUpdate(parent)
    End Sub

    Private Shadows Sub Child_Update(parent As PurchaseOrder)
      OnInsertUpdate(parent)
    End Sub

    Private Shadows Sub Child_DeleteSelf(parent As PurchaseOrder)
      OnDeleteSelf(parent)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Set default cost category
    ''' </summary>
    Private Sub SetDefaultCostCategory()

      ' Categories are sorted by code, so the default is the lowest-coded active purchase
      ' category. If codes 20 and 10 both qualify, 10 is chosen.
      Dim list = CostCategoryLookupInfoList.GetList.OrderBy(Function(o) o.Code)
      Dim defaultcostCategory = list.FirstOrDefault(Function(o) o.BaseCategoryType = BaseCostCategory.Purchases AndAlso o.Active)
      ' When no category qualifies, zero is stored and the required-category rule reports it.
      LoadProperty(_CostCategoryProperty, If(defaultcostCategory Is Nothing, 0, defaultcostCategory.Id))

    End Sub

#End Region

  End Class
End Namespace
