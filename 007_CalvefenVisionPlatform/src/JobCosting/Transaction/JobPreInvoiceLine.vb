' Holds one line of a job pre-invoice and keeps its charge, cost and tax in two currencies:
' amounts in the invoice currency and amounts in the base currency. The exchange rate, currency
' precision, customer and job settings all come from the root JobPreInvoice, reached through the
' parent JobPreInvoiceLineList. Validation rules recalculate Tax and BaseTax whenever Charge or
' TaxCode changes. They also check tax code, analysis code, sales representative, stage and cost
' centre against the job and its defaults. The tax result left by that recalculation is reused
' later to build tax postings. Loading, saving and deleting go through the CSLA child data portal
' and stored procedures.
Option Infer On
Option Strict On
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.JobCosting

Namespace JobCosting.Transaction
    <Serializable>
    Public NotInheritable Class JobPreInvoiceLine
        Inherits CalvefenBusinessBase(Of JobPreInvoiceLine)
        Implements ITransactionLine
        Implements ITaxTransactionLine
        Implements Core.ExtendedProperties.IExtendedProperty
        Implements ICloneAsNew

#Region " Business Methods "

#Region " Properties & Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer)
        ''' <summary>
        ''' Also serves as the ParentID for the extended properties, so the list loaded in
        ''' Child_Fetch and the children saved in OnInsertUpdate are keyed by this value.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer _
            Implements Core.ExtendedProperties.IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property LineNo As Integer
            Get
                If Parent Is Nothing Then Return 0
                Return DirectCast(Parent, JobPreInvoiceLineList).IndexOf(Me) + 1
            End Get
        End Property

        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String)
        <Required()>
        <StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BaseCostProperty As PropertyInfo(Of Decimal)
        Public Property BaseCost As Decimal
            Get
                Return GetProperty(_BaseCostProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounded to the base currency's decimals before storing, with midpoints away from
                ' zero. For example, with 2 decimals a value of 10.005 is stored as 10.01.
                SetProperty(_BaseCostProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal)
        Public Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounded to the invoice currency's decimals; setting it runs the CalculateTax
                ' rule registered for this property.
                SetProperty(_ChargeProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer)
        <Required()>
        Public Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal)
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Result of the most recent CalculateExclusiveTax call. CalculateTax makes the base-charge
        ''' call second, so after it runs this holds the base-currency tax breakdown that
        ''' TaxPostings reads.
        ''' </summary>
        Private vTaxResult As New TaxResult()

        Private Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal)
        Public ReadOnly Property BaseTax As Decimal
            Get
                Return GetProperty(_BaseTaxProperty)
            End Get
        End Property

        Public ReadOnly Property RootParent As JobPreInvoice
            Get
                If Parent Is Nothing Then Return Nothing
                Return DirectCast(Parent, JobPreInvoiceLineList).RootParent
            End Get
        End Property

        Private ReadOnly Property CustomerDetails As CustomerDetailInfo
            Get
                If RootParent Is Nothing Then Return Nothing
                Return RootParent.CustomerDetails
            End Get
        End Property

        Private ReadOnly Property BaseCurrencyDetails As CurrencyDetailInfo
            Get
                If RootParent Is Nothing Then Return Nothing
                Return RootParent.BaseCurrencyDetails
            End Get
        End Property

        Private ReadOnly Property CurrencyDetails As CurrencyDetailInfo
            Get
                If RootParent Is Nothing Then Return Nothing
                Return RootParent.CurrencyDetails
            End Get
        End Property

        ''' <summary>
        ''' Defaults to 1 when the line has no root, so foreign and base amounts then differ only by
        ''' rounding.
        ''' </summary>
        Private ReadOnly Property ExchangeRate As Decimal
            Get
                If RootParent Is Nothing Then Return 1
                Return RootParent.ExchangeRate
            End Get
        End Property

        ''' <summary>
        ''' Converts base cost to the invoice currency by multiplying by the rate and rounding to
        ''' the customer group's currency decimals. With a BaseCost of 100.00 and a rate of 1.1,
        ''' Cost is 110.00.
        ''' </summary>
        Public ReadOnly Property Cost As Decimal
            Get
                Return Decimal.Round(BaseCost * ExchangeRate,
                       CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' The reverse of Cost: the foreign Charge is divided by the rate and rounded to base
        ''' decimals. With a Charge of 110.00 and a rate of 1.1, BaseCharge is 100.00.
        ''' </summary>
        Public ReadOnly Property BaseCharge As Decimal
            Get
                Return Decimal.Round(Charge.SafeDivide(ExchangeRate),
                       BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer)
        Public Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer)
        Public Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

        Public ReadOnly Property Total As Decimal
            Get
                Return Charge + Tax
            End Get
        End Property

        Public ReadOnly Property BaseTotal As Decimal
            Get
                Return BaseCharge + BaseTax
            End Get
        End Property

        Private Shared ReadOnly _StageProperty As PropertyInfo(Of Integer)
        Public Property Stage As Integer
            Get
                Return GetProperty(_StageProperty)
            End Get
            Set(value As Integer)
                SetProperty(_StageProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer)
        Public Property CostCentre As Integer
            Get
                Return GetProperty(_CostCentreProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CostCentreProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Margin in base currency, using the derived BaseCharge against the stored BaseCost.
        ''' </summary>
        ReadOnly Property BaseMargin As Decimal
            Get
                Return BaseCharge - BaseCost
            End Get
        End Property

        ''' <summary>
        ''' Margin in invoice currency, using the stored Charge against the derived Cost.
        ''' </summary>
        ReadOnly Property Margin As Decimal
            Get
                Return Charge - Cost
            End Get
        End Property

        ''' <summary>
        ''' Expressed against cost, not charge. A zero charge gives 0 and a zero cost gives 100.
        ''' Otherwise, with a Charge of 150 and a Cost of 120, the result is 30 / 120 * 100 = 25.00,
        ''' rounded to 2 places.
        ''' </summary>
        ReadOnly Property MarginPercentage As Decimal
            Get
                If Charge = 0 Then Return 0
                If Cost = 0 Then Return 100
                Return Decimal.Round((Charge - Cost) / Cost * 100, 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Protected ReadOnly Property TaxPostings As IEnumerable(Of IPostTaxTransactionLine) _
        Implements ITaxTransactionLine.TaxPostings
            Get
                ' Built fresh on each read from the stored tax result. The base charge, taxable
                ' amount and tax amount are negated on every posting, and each posting is tied to
                ' the root's customer, Id, number, reference, date and type, plus this line's Id
                ' and LineNo.
                Dim mTaxPostings As New List(Of IPostTaxTransactionLine)
                With RootParent
                    ' Produces one posting per tax detail. If CalculateTax has not run with a root
                    ' present, the list holds only what the initial TaxResult contains.
                    For Each detail As TaxDetail In vTaxResult.TaxList
                        mTaxPostings.Add(TaxPosting.NewCustomerObject(
                            detail.TaxCodeId,
                            .Customer,
                            .Id,
                            Id,
                            LineNo,
                            -BaseCharge,
                            -detail.TaxableAmount,
                            -detail.TaxAmount,
                            Description,
                            .TransactionNumber,
                            .Reference,
                            .TransactionDate,
                            .TransactionType
                        ))
                    Next
                    ' Retention tax postings belong to the whole invoice, so only the first line
                    ' in the root's Lines adds them. This way they appear once, and only when a
                    ' retention amount exists.
                    If .BaseRetentionAmount <> 0 _
                        AndAlso .Lines.IndexOf(Me) = 0 Then
                        mTaxPostings.AddRange(
                            RootParent.RetentionTaxPosting
                        )
                    End If
                End With
                Return mTaxPostings
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String)
        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostCentreDetailsProperty As PropertyInfo(Of CostCentreDetailInfo)
        Public ReadOnly Property CostCentreDetails As CostCentreDetailInfo
            Get
                ' The cached info is reloaded whenever it is missing or belongs to a different
                ' cost centre. For example, after CostCentre changes from 5 to 7, the next read
                ' fetches the details for 7.
                If ReadProperty(_CostCentreDetailsProperty) Is Nothing OrElse
                    ReadProperty(_CostCentreDetailsProperty).Id <> Me.CostCentre Then
                    LoadProperty(_CostCentreDetailsProperty, CostCentreDetailInfo.GetObject(Me.CostCentre))
                End If
                Return GetProperty(_CostCentreDetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageDetailsProperty As PropertyInfo(Of StageDetailInfo)
        Public ReadOnly Property StageDetails As StageDetailInfo
            Get
                ' Same caching as CostCentreDetails, keyed on Stage.
                If ReadProperty(_StageDetailsProperty) Is Nothing OrElse
                    ReadProperty(_StageDetailsProperty).Id <> Me.Stage Then
                    LoadProperty(_StageDetailsProperty, StageDetailInfo.GetObject(Me.Stage))
                End If
                Return GetProperty(_StageDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Chooses the account source by the job's posting method: the job group for JobGroup, the
        ''' line's cost centre for CostCentre, and the line's stage for every other method.
        ''' WorkInProgressControl and SalesControl below use the same choice.
        ''' </summary>
        Friend ReadOnly Property ClosingWorkInProgressControl As AccountDetailInfo
            Get
                Select Case RootParent.JobDetails.PostingMethod
                    Case JobPostByMethod.JobGroup
                        Return RootParent.JobDetails.GroupDetails.ClosingWorkInProgressControl

                    Case JobPostByMethod.CostCentre
                        Return CostCentreDetails.ClosingWorkInProgressControl
                    Case Else
                        Return StageDetails.ClosingWorkInProgressControl
                End Select
            End Get
        End Property

        Friend ReadOnly Property WorkInProgressControl As AccountDetailInfo
            Get
                Select Case RootParent.JobDetails.PostingMethod
                    Case JobPostByMethod.JobGroup
                        Return RootParent.JobDetails.GroupDetails.WorkInProgressControl

                    Case JobPostByMethod.CostCentre
                        Return CostCentreDetails.WorkInProgressControl
                    Case Else
                        Return StageDetails.WorkInProgressControl
                End Select
            End Get
        End Property

        Friend ReadOnly Property SalesControl As AccountDetailInfo
            Get
                Select Case RootParent.JobDetails.PostingMethod
                    Case JobPostByMethod.JobGroup
                        Return RootParent.JobDetails.GroupDetails.SalesControl

                    Case JobPostByMethod.CostCentre
                        Return CostCentreDetails.SalesControl
                    Case Else
                        Return StageDetails.SalesControl
                End Select
            End Get
        End Property

        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList)
        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList _
            Implements Core.ExtendedProperties.IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Called once a new line is attached. It re-runs the fetch-state rules and then applies
        ''' the default tax code, which in turn triggers CalculateTax through the TaxCode setter.
        ''' </summary>
        Friend Sub RefreshNewLineValidation()
            CheckRules(ValidationRuleState.OnFetch)
            SetupDefaultTaxCode()
        End Sub

        Public Sub UpdatesForExchangeRateChanged()
        End Sub

        ''' <summary>
        ''' For taxable customers the order of precedence is: the customer's own tax code, then the
        ''' job's tax code, then the taxable default when the job has none. Non-taxable and export
        ''' customers get their respective defaults, and any other status leaves TaxCode unchanged.
        ''' </summary>
        Friend Sub SetupDefaultTaxCode()
            If RootParent IsNot Nothing Then
                Select Case CustomerDetails.TaxStatus
                    Case CustomerTaxStatus.Taxable
                        If CustomerDetails.TaxCode.Id <> 0 Then
                            TaxCode = CustomerDetails.TaxCode.Id
                        ElseIf RootParent.JobDetails.TaxCodeDetails.Id = 0 Then
                            TaxCode = RootParent.Defaults.DR.TaxableTaxCode
                        Else
                            TaxCode = RootParent.JobDetails.TaxCodeDetails.Id
                        End If
                    Case CustomerTaxStatus.NonTaxable
                        TaxCode = RootParent.Defaults.DR.NonTaxableTaxCode
                    Case CustomerTaxStatus.Export
                        TaxCode = RootParent.Defaults.DR.ExportTaxCode
                End Select
            End If
        End Sub

#Region " Business Rules "
        ''' <summary>
        ''' CSLA runs lower priority values first, so TaxCodeRequired (-1) is checked before
        ''' CalculateTax (0) whenever TaxCode changes. Rules registered without a priority use the
        ''' default.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of JobPreInvoiceLine)(AddressOf CalculateTax, _ChargeProperty, 0)
            ValidationRules.AddRule(Of JobPreInvoiceLine)(AddressOf CalculateTax, _TaxCodeProperty, 0)
            ValidationRules.AddRule(Of JobPreInvoiceLine)(AddressOf TaxCodeRequired, _TaxCodeProperty, -1)
            ValidationRules.AddRule(Of JobPreInvoiceLine)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
            ValidationRules.AddRule(Of JobPreInvoiceLine)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)
            ValidationRules.AddRule(Of JobPreInvoiceLine)(AddressOf ValidStage, _StageProperty)
            ValidationRules.AddRule(Of JobPreInvoiceLine)(AddressOf ValidCostCentre, _CostCentreProperty)
        End Sub

        Private Shared Function TaxCodeRequired(ByVal target As JobPreInvoiceLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' A processed pre-invoice may carry a zero tax code without failing. Any other case is
            ' judged by the shared ValidTaxCode rule.
            If target.Parent IsNot Nothing AndAlso
                DirectCast(target.Parent, JobPreInvoiceLineList).RootParent.IsProcessed AndAlso
                target.TaxCode = 0 Then Return True

            Return Validation.CommonRules.ValidTaxCode(target, e)
        End Function

        ''' <summary>
        ''' Always returns True; it exists to recalculate, not to report errors. It is skipped in
        ''' the update rule state and when there is no root.
        ''' </summary>
        Private Shared Function CalculateTax(ByVal target As JobPreInvoiceLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.OnUpdate Then Return True
            If target.RootParent IsNot Nothing Then
                ' Tax is computed first on the foreign Charge at the customer currency's decimals,
                ' then again on BaseCharge at base decimals. LoadProperty stores both totals
                ' without going through the read-only properties' setters.
                target.vTaxResult = CalculateExclusiveTax(
                               target.Charge,
                               target.TaxCode,
                               target.CustomerDetails.Group.Currency.Decimals)
                target.LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)
                target.vTaxResult = CalculateExclusiveTax(
                               target.BaseCharge,
                               target.TaxCode,
                               target.BaseCurrencyDetails.Decimals)
                target.LoadProperty(_BaseTaxProperty, target.vTaxResult.TotalTax)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Passes on processed pre-invoices. It demands a non-zero representative only when the job
        ''' defaults force one at line level.
        ''' </summary>
        Private Shared Function SalesRepresentativeRequired(ByVal target As JobPreInvoiceLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RootParent IsNot Nothing AndAlso target.RootParent.IsProcessed Then Return True
            If target.RootParent IsNot Nothing AndAlso
                     target.RootParent.Defaults.JC.ForceSalesRep AndAlso
                     target.RootParent.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByLine Then
                e.Description = "A sales representative is required"
                Return target.SalesRepresentative <> 0
            End If
            Return True
        End Function

        ''' <summary>
        ''' Follows the same pattern as SalesRepresentativeRequired, using the analysis code
        ''' settings from the job defaults.
        ''' </summary>
        Private Shared Function AnalysisCodeRequired(ByVal target As JobPreInvoiceLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RootParent IsNot Nothing AndAlso target.RootParent.IsProcessed Then Return True
            If target.RootParent IsNot Nothing AndAlso
                target.RootParent.Defaults.JC.ForceAnalysisCode AndAlso
                target.RootParent.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                e.Description = "An analysis code is required"
                Return target.AnalysisCode <> 0
            End If
            Return True
        End Function

        ''' <summary>
        ''' Skipped when there is no root or the pre-invoice is processed. A zero cost centre fails
        ''' if the job defines any cost centres or posts by cost centre.
        ''' </summary>
        Private Shared Function ValidCostCentre(ByVal target As JobPreInvoiceLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.RootParent.IsProcessed Then Return True
            If target.CostCentre = 0 Then
                If target.RootParent.JobDetails.CostCentres.Any OrElse
                    target.RootParent.JobDetails.PostingMethod = JobPostByMethod.CostCentre Then
                    ' The suffix is added only when the job has cost centres and every one is
                    ' blocked. For example, a job with two blocked cost centres gives "A cost
                    ' centre is required. All cost centres are blocked".
                    e.Description = String.Format("A cost centre is required{0}",
                            If(target.RootParent.JobDetails.CostCentres.Any AndAlso
                               Not target.RootParent.JobDetails.CostCentres.Where(Function(o) Not o.Blocked).Any,
                            ". All cost centres are blocked", ""))
                    Return False
                End If
            End If
            ' A non-zero cost centre must belong to the job's list and must not be blocked; both
            ' failures set their own message.
            If target.CostCentre <> 0 Then
                Dim wCostCentre = target.RootParent.JobDetails.CostCentres.FirstOrDefault(Function(o) o.Id = target.CostCentre)
                If wCostCentre Is Nothing Then
                    e.Description = "This cost centre cannot be used with this job"
                    Return False
                End If
                If wCostCentre.Blocked Then
                    e.Description = "This cost centre is blocked"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Mirrors ValidCostCentre, using the job's stages and the Stage posting method.
        ''' </summary>
        Private Shared Function ValidStage(ByVal target As JobPreInvoiceLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.RootParent.IsProcessed Then Return True
            If target.Stage = 0 Then
                If target.RootParent.JobDetails.Stages.Any OrElse
                    target.RootParent.JobDetails.PostingMethod = JobPostByMethod.Stage Then
                    e.Description = String.Format("A stage is required{0}",
                            If(target.RootParent.JobDetails.Stages.Any AndAlso
                               Not target.RootParent.JobDetails.Stages.Where(Function(o) Not o.Blocked).Any,
                            ". All stages are blocked", ""))
                    Return False
                End If
            End If
            If target.Stage <> 0 Then
                Dim wStage = target.RootParent.JobDetails.Stages.FirstOrDefault(Function(o) o.Id = target.Stage)
                If wStage Is Nothing Then
                    e.Description = "This stage cannot be used with this job"
                    Return False
                End If
                If wStage.Blocked Then
                    e.Description = "This stage is blocked"
                    Return False
                End If
            End If
            Return True
        End Function

#End Region

#End Region

#End Region

#Region " Construction "
        ''' <summary>
        ''' Private, so instances come only from NewObject, GetObject or cloning.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub
#End Region

#Region " Data Access "

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JobPreInvoiceLine
            Return DataPortal.FetchChild(Of JobPreInvoiceLine)(edr)
        End Function

        Friend Shared Function NewObject() As JobPreInvoiceLine
            Return DataPortal.CreateChild(Of JobPreInvoiceLine)()
        End Function

        Protected Overrides Sub Child_Create()
            ' Assigns a provisional Id from GetNextId. The extended property list is requested
            ' with a parent id of 0, since the line has no stored row yet.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobPreInvoiceLine).Name, 0))
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As JobPreInvoice, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As JobPreInvoice, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        ''' IsPosted is accepted to match the child update signature but is not used when deleting.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal parent As JobPreInvoice, ByVal IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' Column mapping: ForeignCharge fills Charge, Cost fills BaseCost, and ForeignTax
                ' fills Tax. BaseTax is not read from the row.
                LoadProperty(_IdProperty, .GetInteger("PreInvoiceLineId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_ChargeProperty, .GetDecimal("ForeignCharge"))
                LoadProperty(_BaseCostProperty, .GetDecimal("Cost"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                ' If a root is reachable at this point, CalculateTax recomputes Tax and BaseTax
                ' from the loaded Charge and TaxCode. Otherwise the stored ForeignTax stays and
                ' BaseTax keeps its default.
                CheckRules(ValidationRuleState.OnFetch)
            End With
            ' Loaded after the Id column, so the list is keyed by the stored line id.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobPreInvoiceLine).Name, Id))
        End Sub

        ''' <summary>
        ''' Insert and update share one merge procedure. Base and foreign versions of cost, charge,
        ''' tax and total are all written, and every one except BaseCost and Charge is derived at
        ''' save time.
        ''' </summary>
        Protected Sub OnInsertUpdate(ByVal parent As JobPreInvoice, ByVal IsPosted As Boolean)
            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
            ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[jc].[mergePreInvoiceLine]"
                    With cm.Parameters
                        With .AddWithValue("@PreInvoiceLineId", Id)
                            ' Input/output, so that for a new line the procedure's id comes back
                            ' through this parameter.
                            .Direction = ParameterDirection.InputOutput
                        End With
                        .AddWithValue("@PreInvoiceId", parent.Id)
                        .AddWithValue("@LineNo", LineNo)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .AddWithValue("@SalesRepresentativeId", SalesRepresentative)
                        .AddWithValue("@CostCentreId", CostCentre)
                        .AddWithValue("@StageId", Stage)
                        .AddWithValue("@Cost", BaseCost)
                        .AddWithValue("@Charge", BaseCharge)
                        .AddWithValue("@TaxCodeId", TaxCode)
                        .AddWithValue("@Tax", BaseTax)
                        .AddWithValue("@Total", BaseTotal)
                        .AddWithValue("@ForeignCost", Cost)
                        .AddWithValue("@ForeignCharge", Charge)
                        .AddWithValue("@ForeignTax", Tax)
                        .AddWithValue("@ForeignTotal", Total)
                        .AddWithValue("@Notes", Notes)
                        .AddWithValue("@ApplicationKey", "<application-key>")
                    End With
                    cm.ExecuteNonQuery()
                    ' The Id is replaced before UpdateChildren runs, so children saved against
                    ' this line see the database id rather than the provisional one.
                    If IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(cm.Parameters("@PreInvoiceLineId").Value))
                    End If
                    FieldManager.UpdateChildren(Me, IsPosted)
                End Using
            End Using
        End Sub

        Protected Sub OnDeleteSelf(ByVal parent As JobPreInvoice)
            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
            ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[jc].[deletePreInvoiceLine]"
                    With cm.Parameters
                        .AddWithValue("@PreInvoiceLineId", Id)
                    End With
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            ' Clone copies the whole object graph. The copy then gets a fresh Id, is marked new so
            ' it will be inserted, and has its fetch-state rules re-run.
            Dim item = Clone()
            item.LoadProperty(_IdProperty, GetNextId())
            item.MarkNew()
            item.CheckRules(ValidationRuleState.OnFetch)
            Return item
        End Function

        Public Sub DoProcess() Implements ITransactionLine.DoProcess
            'Nothing to do
        End Sub

        Public Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            ' Passing True marks the line dirty without raising the property-changed notification.
            MyBase.MarkDirty(True)
        End Sub

#End Region

#Region "ICloneAsNew"
        ''' <summary>
        ''' Does the same as Copy, but on this instance: the line itself becomes new with a fresh Id
        ''' and re-checked rules.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            LoadProperty(_IdProperty, GetNextId())
            CheckRules(ValidationRuleState.OnFetch)
        End Sub
#End Region

    End Class

End Namespace
