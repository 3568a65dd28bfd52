Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.JobCosting
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Transaction

    ''' <summary>
    ''' A purchase credit line charged to a job. Its Account holds the job id, and the job, cost
    ''' centre, stage, cost category and charge are stored alongside the base line fields.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JCPurchaseCreditLine
        Inherits PurchaseCreditLine
        Implements JobCosting.Transaction.IJobDetail

#Region "Properties"

        Public ReadOnly Property JobDetails() As JobCosting.JobDetailInfo Implements JobCosting.Transaction.IJobDetail.JobDetails
            Get
                ' Looked up by the job id in Account, so this reflects the job currently on the
                ' line.
                Return DetailInfoCache.GetCache().GetObject(Of JobDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property CostCategoryDetails() As JobCosting.CostCategoryDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of CostCategoryDetailInfo)(Me.CostCategory)
            End Get
        End Property

        ''' <summary>
        ''' The project always follows the job. The setter ignores the value passed in and stores
        ''' the job's ProjectId.
        ''' </summary>
        Public Overrides Property Project() As Integer
            Get
                Return Me.JobDetails.ProjectId
            End Get

            Set(value As Integer)
                Me.PropertyHasChanged(_ProjectProperty.Name)
                Me.LoadProperty(_ProjectProperty, Me.JobDetails.ProjectId)
            End Set
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return Me.JobDetails.ExtendedDescription
            End Get
        End Property

        ''' <summary>
        ''' Job lines may carry negative values.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region "Base Overrides"

        ''' <summary>
        ''' The base processing always runs first. With a credited quantity, the quantity returned
        ''' against the order line is read for the draft update, and the order's credited quantity
        ''' is updated.
        ''' </summary>
        Public Overrides Sub DoProcess()
            MyBase.DoProcess()

            If QuantityCredit <> 0 Then
                Dim returnedQuantity As Decimal = 0
                Dim fsql As String = String.Format("SELECT * FROM  {0}(@SourceOrderLineId)", "[cr].[getPurchaseReturnCreditUnitCost]")
                TransactionHelper.GetCost(fsql, SourceOrderLineId, Quantity, 0, returnedQuantity, Nothing)
                ' Loaded before UpdateDatabaseAfterProcess, which sends it as @QuantityReturned.
                LoadProperty(_HistoricalQuantityReturnedProperty, returnedQuantity)
                UpdateDatabaseAfterProcess()

                TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseCredit, SourceOrderLineId, QuantityCredit, 0, 0, TransactionType.Journal)
            End If
        End Sub

        ''' <summary>
        ''' Job lines hold no stock, so both stock values are sent as zero.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = mgr.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cr].[updatePurchaseCreditLine]"
                    With command
                        .Parameters.AddWithValue("@PurchaseCreditLineId", Me.Id)
                        .Parameters.AddWithValue("@QuantityReturned", HistoricalQuantityReturned)
                        .Parameters.AddWithValue("@StockValue", 0D)
                        .Parameters.AddWithValue("@ForeignStockValue", 0D)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Location and Project are never writable on a job line. Cost centre, stage, cost category
        ''' and charge are always writable, whatever the base class allows.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_ProjectProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_CostCentreProperty.Name) OrElse _
                propertyName.Equals(_StageProperty.Name) OrElse _
                propertyName.Equals(_CostCategoryProperty.Name) OrElse _
                propertyName.Equals(_ChargeProperty.Name) Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' The last argument is the rule priority. Priority 0 checks that the fields are present,
        ''' priority 1 checks them against the job, and priority 2 updates the derived job cost
        ''' fields and the charge.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf CommonRules.ValidJob, _AccountProperty, 0) 'Performance 1 & 2
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).CostCentreRequired, _CostCentreProperty, 0) 'Performance 7
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).StageRequired, _StageProperty, 0) 'Performance 7
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).CostCategoryRequired, _CostCategoryProperty, 0)
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).ValidateCostCentre, _CostCentreProperty, 1) 'Performance 3, 4 & 5
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).ValidateStage, _StageProperty, 1) 'Performance 3, 4 & 5
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).ValidateCostCategory, _CostCategoryProperty, 1)

            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).UpdateJobCostRelatedProperties, _AccountProperty, 2)
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).UpdateJobCharge, _CostCategoryProperty, 2)
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).UpdateJobCharge, _UnitCostExclusiveProperty, 2) 'Performance 6
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).UpdateJobCharge, _UnitCostInclusiveProperty, 2) 'Performance 6
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).UpdateJobCharge, _CostExclusiveProperty, 2) 'Performance 6
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).UpdateJobCharge, _CostInclusiveProperty, 2) 'Performance 6
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).UpdateJobCharge, _QuantityCreditProperty, 2) 'Performance 6
            Me.ValidationRules.AddRule(Of JCPurchaseCreditLine)(AddressOf PurchaseLine(Of PurchaseCreditLine).UpdateJobCharge, _ChargeProperty, 2) 'Performance 6

            ' Changing the job re-runs the cost centre and stage rules, so values that belonged to
            ' the previous job get checked again.
            Me.ValidationRules.AddDependentProperty(_AccountProperty, _CostCentreProperty) ''Performance 3
            Me.ValidationRules.AddDependentProperty(_AccountProperty, _StageProperty) ''Performance 3
        End Sub

#End Region


#Region " Factory Methods "

        Protected Sub New()
            ' force use of factory methods
        End Sub

        Protected Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As JCPurchaseCreditLine
            Return DataPortal.FetchChild(Of JCPurchaseCreditLine)(edr, PurchaseLineType.JC, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As JCPurchaseCreditLine
            Return DataPortal.CreateChild(Of JCPurchaseCreditLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As JCPurchaseCreditLine
            Return DataPortal.CreateChild(Of JCPurchaseCreditLine)(source)
        End Function

        Private Overloads Sub Child_Create()

            ' AccountType and the default cost category are set before the base create runs.
            LoadProperty(_AccountTypeProperty, PurchaseLineType.JC)
            SetDefaultCostCategory()
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As IPurchaseTransactionLine)

            LoadProperty(_AccountTypeProperty, PurchaseLineType.JC)
            ' The quantities are copied from the source line before the base create runs with the
            ' same source.
            LoadProperty(_QuantityCreditProperty, source.QuantityCredit)
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)
            SetDefaultCostCategory()
            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As Common.CurrencyDetailInfo)

            With edr
                ' JobId goes into Account, which is the key that JobDetails and Project read from
                ' the cache.
                LoadProperty(_AccountProperty, .GetInteger("JobId"))
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
            End With

            OnFetch(edr, accountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

        ''' <summary>
        ''' Picks the active Purchases category with the lowest code. If there is none, the cost
        ''' category is set to 0.
        ''' </summary>
        Private Sub SetDefaultCostCategory()
            Dim category = (From costCategory In CostCategoryLookupInfoList.GetList()
                            Order By costCategory.Code
                            Where (costCategory.BaseCategoryType = BaseCostCategory.Purchases) AndAlso costCategory.Active).FirstOrDefault()

            Me.LoadProperty(_CostCategoryProperty, If(category Is Nothing, 0, category.Id))
        End Sub

#End Region

    End Class

End Namespace
