Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.SystemFunctionality
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' Represents a purchase delivery line charged to a job, built on the shared purchase delivery
    ''' line and filling in job costing details: project and extended description come from the
    ''' cached job details for the line's account. When the line is processed with a nonzero
    ''' delivered quantity, it looks up the invoice figure for its source order line, stores it,
    ''' writes the quantities straight to the database through a stored procedure, and then updates
    ''' the transaction quantities. Business rules run in three priority tiers: required fields,
    ''' then validity checks, then recalculation of dependent values. New lines are created through
    ''' the CSLA child data portal and get a default cost category; fetched lines read the job
    ''' columns first and pass the rest to the base fetch.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JCPurchaseDeliveryLine
        Inherits PurchaseDeliveryLine
        Implements IJobDetail

#Region " Public Interface " 'Custom Properties / Methods

        ''' <summary>
        ''' Looked up in the shared detail cache using Account as the key, so for a job line Account
        ''' holds the job id.
        ''' </summary>
        Public ReadOnly Property JobDetails As JobDetailInfo Implements IJobDetail.JobDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Uses the same cache, keyed by the current cost category id.
        ''' </summary>
        Public ReadOnly Property CostCategoryDetails As CostCategoryDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(CostCategory)
            End Get
        End Property

        ''' <summary>
        ''' The project always follows the job. The getter reads it from the job details and the
        ''' setter ignores the value it is given, storing the job's project id instead.
        ''' </summary>
        Public Overrides Property Project As Integer
            Get
                Return JobDetails.ProjectId
            End Get
            Set(ByVal value As Integer)
                LoadProperty(_ProjectProperty, JobDetails.ProjectId)
            End Set
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return JobDetails.ExtendedDescription
            End Get
        End Property

        ''' <summary>
        ''' Lets the base class accept negative lines for job lines.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Base processing runs first; the job-specific database work after it happens only for a
        ''' nonzero delivered quantity.
        ''' </summary>
        Public Overrides Sub DoProcess()
            MyBase.DoProcess()

            If QuantityDeliver <> 0 Then
                ' Assigning Nothing to a Decimal gives zero, so each figure starts at zero before
                ' the lookup.
                Dim invoiceCost As Decimal = Nothing
                Dim foreignvalue As Decimal? = Nothing
                Dim stockValue As Decimal = Nothing

                'Update the purchase delivery's historial quantity invoiced as this will be used in the line total calculation
                Dim sqlStatement As String = String.Format("SELECT * FROM {0}(@SourceOrderLineId)", "[cr].[getPurchaseInvoiceUnitCost]")
                ' The three locals are handed to GetCost, and invoiceCost is read back afterwards.
                TransactionHelper.GetCost(sqlStatement, SourceOrderLineId, QuantityDeliver, stockValue, invoiceCost, foreignvalue)

                ' Must be loaded before UpdateDatabaseAfterProcess, which sends
                ' HistoricalQuantityInvoiced to the stored procedure.
                LoadProperty(_HistoricalQuantityInvoicedProperty, invoiceCost)

                'Update the database directly, only certain information is updated for this and it mimics what is entered in the screen
                'in that the adjustments, rather than deltas are displayed / entered
                UpdateDatabaseAfterProcess()

                ' Runs after the direct database write, against the source order line, so the
                ' order's figures reflect this delivery.
                TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseDelivery,
                                                              SourceOrderLineId,
                                                              QuantityDeliver, 0, 0, TransactionType.Journal)
            End If
        End Sub

        ''' <summary>
        ''' Writes the line's invoiced quantity and adjustment directly with a stored procedure,
        ''' outside the normal child update. The Using blocks dispose of the command and the
        ''' connection manager even if the call throws.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = manager.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseDeliveryLine]"

                    With cmd.Parameters
                        .AddWithValue("@PurchaseDeliveryLineId", Id)
                        .AddWithValue("@QuantityInvoiced", HistoricalQuantityInvoiced)
                        ' The delivered quantity itself is passed as the adjustment, not a change
                        ' from an earlier value.
                        .AddWithValue("@QuantityInvoiceAdjustment", QuantityDeliver)
                        ' Stock values are sent as zero for job lines.
                        .AddWithValue("@StockValue", 0D)
                        .AddWithValue("@ForeignStockValue", 0D)
                        .AddWithValue("@ApplicationKey", "<application-key>")
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Location and project are always read-only, because the project comes from the job. Cost
        ''' centre, stage, cost category and charge are always writable, whatever the base class
        ''' would decide. Every other property is left to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_ProjectProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_CostCentreProperty.Name) _
                OrElse propertyName.Equals(_StageProperty.Name) _
                OrElse propertyName.Equals(_CostCategoryProperty.Name) _
                OrElse propertyName.Equals(_ChargeProperty.Name) Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        ''' <summary>
        ''' CSLA runs lower priorities first, so the required checks at 0 come before the validity
        ''' checks at 1, and the recalculations at 2 run last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf CommonRules.ValidJob, _AccountProperty, 0)

            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf CostCentreRequired, _CostCentreProperty, 0)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf StageRequired, _StageProperty, 0)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf CostCategoryRequired, _CostCategoryProperty, 0)

            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf ValidateCostCentre, _CostCentreProperty, 1)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf ValidateStage, _StageProperty, 1)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf ValidateCostCategory, _CostCategoryProperty, 1)

            ' Changing the job refreshes the job-cost-related properties.
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf UpdateJobCostRelatedProperties, _AccountProperty, 2)
            ' The charge is recalculated whenever the category, any unit cost or total cost, the
            ' delivered quantity or the charge itself changes.
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf UpdateJobCharge, _CostCategoryProperty, 2)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf UpdateJobCharge, _UnitCostExclusiveProperty, 2)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf UpdateJobCharge, _UnitCostInclusiveProperty, 2)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf UpdateJobCharge, _CostExclusiveProperty, 2)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf UpdateJobCharge, _CostInclusiveProperty, 2)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf UpdateJobCharge, _QuantityDeliverProperty, 2)
            ValidationRules.AddRule(Of JCPurchaseDeliveryLine)(AddressOf UpdateJobCharge, _ChargeProperty, 2)

            ' A change of job also reruns the cost centre and stage rules, since values that were
            ' valid for the old job may not be valid for the new one.
            ValidationRules.AddDependentProperty(_AccountProperty, _CostCentreProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _StageProperty)

        End Sub

#End Region

#Region " Construction / Initialisation "

        ''' <summary>
        ''' Protected so that instances are made only through the factory methods and the data
        ''' portal.
        ''' </summary>
        Protected Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes PurchaseLineType.JC as the account type to the matching Child_Fetch overload.
        ''' </summary>
        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As JCPurchaseDeliveryLine
            Return Csla.DataPortal.FetchChild(Of JCPurchaseDeliveryLine)(
                New Object() {edr, PurchaseLineType.JC, currencyDetails}
            )

        End Function

        Protected Friend Shared Function NewObject() As JCPurchaseDeliveryLine
            Return Csla.DataPortal.CreateChild(Of JCPurchaseDeliveryLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As JCPurchaseDeliveryLine
            ' The data portal routes the source line to the Child_Create overload that copies
            ' quantities.
            Return Csla.DataPortal.CreateChild(Of JCPurchaseDeliveryLine)(source)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The account type and default cost category are set before the base create runs.
        ''' </summary>
        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, PurchaseLineType.JC)
            SetDefaultCostCategory()

            MyBase.Child_Create()

        End Sub

        ''' <summary>
        ''' Quantities come from the source line; the default cost category is applied before the
        ''' base create receives the source.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal source As IPurchaseTransactionLine)
            LoadProperty(_AccountTypeProperty, PurchaseLineType.JC)

            'Load the quantity values from those on the source object --if entering direct from a delivery, quantity order will be zero
            LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            SetDefaultCostCategory()
            MyBase.Child_Create(source)

        End Sub

        ''' <summary>
        ''' Reads only the job-specific columns here; OnFetch loads the shared columns using the
        ''' account type and currency passed in.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)

            With edr
                LoadProperty(_AccountProperty, .GetInteger("JobId"))
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
            End With

            OnFetch(edr, accountType, currencyDetails)

        End Sub

        ''' <summary>
        ''' Insert and update share one path through OnInsertUpdate, with the parent delivery and
        ''' its posted flag.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region "Utilities"

        ''' <summary>
        ''' Picks the first active Purchases category in code order. For example, with active
        ''' Purchases categories coded "MAT" and "LAB", "LAB" is chosen because it sorts first. If
        ''' no category qualifies, the id is set to 0.
        ''' </summary>
        Private Sub SetDefaultCostCategory()

            Dim defaultCategory = CostCategoryLookupInfoList.GetList.OrderBy(Function(o) o.Code).FirstOrDefault(Function(o) o.BaseCategoryType = BaseCostCategory.Purchases AndAlso o.Active)

            LoadProperty(_CostCategoryProperty, If(defaultCategory Is Nothing, 0, defaultCategory.Id))

        End Sub

#End Region

    End Class

End Namespace
