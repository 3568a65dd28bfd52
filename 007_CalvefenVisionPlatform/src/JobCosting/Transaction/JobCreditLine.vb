' Holds one line of a job credit as a CSLA child business object, built from a costed invoice line
' or a pre-invoice line, or read back from the database. Unit figures and quantities are stored.
' Cost, charge, margin and total figures are derived when read, using the exchange rate, currency
' decimals and job-costing defaults reached through the owning JobCreditLineList's root JobCredit.
' Validation rules recalculate foreign and base tax whenever the tax code, quantity or unit charge
' changes, and CanWriteProperty blocks every edit once the credit is processed. Saving merges the
' line through a stored procedure that returns its Id, then updates child objects; friend members
' supply offset, tax and control-account data for posting.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting.Transaction

    ''' <summary>
    ''' Each field is registered with RegisterProperty so that GetProperty, SetProperty and
    ''' LoadProperty go through the CSLA field manager. The Id also implements the extended-property
    ''' ParentID, which ties the ExtendedProperties list to this line.
    ''' </summary>
    <Serializable()> _
Public NotInheritable Class JobCreditLine
    Inherits CalvefenBusinessBase(Of JobCreditLine)
    Implements Core.Transaction.ITransactionLine
    Implements Core.Transaction.ITaxTransactionLine
    Implements Core.ExtendedProperties.IExtendedProperty

#Region " Business Properties "

#Region " Primary Transaction Data "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.Id)
    ''' <summary>
    ''' Read-only to callers. Child_Create fills it from GetNextId, Child_Fetch fills it from
    ''' JobCreditLineId, and OnInsertUpdate replaces it with the value that the merge procedure
    ''' hands back.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements Core.ExtendedProperties.IExtendedProperty.ParentID
        Get
            Return Me.GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.LineNo)
    ''' <summary>
    ''' The setter uses LoadProperty rather than SetProperty, so assigning a line number runs no
    ''' validation rules and does not mark the line dirty.
    ''' </summary>
    Public Property LineNo() As Integer
        Get
            Return Me.GetProperty(_LineNoProperty)
        End Get
        Set(ByVal value As Integer)
            LoadProperty(_LineNoProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.SourceLineId)
    Public ReadOnly Property SourceLineId() As Integer
        Get
            Return Me.GetProperty(_SourceLineIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.Description)
    ''' <summary>
    ''' Both attributes are enforced as validation rules: the description must be present and at
    ''' most 100 characters long.
    ''' </summary>
    <Required()> _
    <StringLength(100)> _
    Public Property Description() As String
        Get
            Return Me.GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.Notes)
    Public Property Notes() As String Implements Core.Transaction.ITransactionLine.Notes
        Get
            Return Me.GetProperty(_NotesProperty)
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_NotesProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.AnalysisCode)
    ''' <summary>
    ''' Whether this can be written depends on CanWriteProperty. The AnalysisCodeRequired rule runs
    ''' whenever it changes.
    ''' </summary>
    Public Property AnalysisCode() As Integer
        Get
            Return Me.GetProperty(_AnalysisCodeProperty)
        End Get
        Set(ByVal value As Integer)
            Me.SetProperty(_AnalysisCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.SalesRepresentative)
    Public Property SalesRepresentative() As Integer
        Get
            Return Me.GetProperty(_SalesRepresentativeProperty)
        End Get
        Set(ByVal value As Integer)
            Me.SetProperty(_SalesRepresentativeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Decides which reader columns Child_Fetch maps into Account, AccountCode and
    ''' AccountDescription. It also decides whether the inventory-specific members (ProductDetails,
    ''' AccrualControl, ClosingInventoryControl) take their IC paths.
    ''' </summary>
    Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of JobLineType) = RegisterProperty(Of JobLineType)(Function(f) f.AccountType)
    Public ReadOnly Property AccountType() As JobLineType
        Get
            Return Me.GetProperty(_AccountTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Takes the enum member name and passes it through the ToFriendlyName extension for display.
    ''' </summary>
    ReadOnly Property AccountTypeName() As String
        Get
            Return AccountType.ToString.ToFriendlyName()
        End Get
    End Property

    ''' <summary>
    ''' What this id refers to depends on AccountType: a staff id for LB, an account id for GL and
    ''' CB, a product id for IC, and a supplier id for CR.
    ''' </summary>
    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.Account)
    Public ReadOnly Property Account() As Integer
        Get
            Return Me.GetProperty(_AccountProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.AccountCode)
    Public ReadOnly Property AccountCode() As String
        Get
            Return Me.GetProperty(_AccountCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.AccountDescription)
    Public ReadOnly Property AccountDescription() As String
        Get
            Return Me.GetProperty(_AccountDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.LabourRate)
    Public ReadOnly Property LabourRate() As Integer
        Get
            Return Me.GetProperty(_LabourRateProperty)
        End Get
    End Property

    Private Shared ReadOnly _LabourRateCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.LabourRateCode)
    Public ReadOnly Property LabourRateCode() As String
        Get
            Return Me.GetProperty(_LabourRateCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _LabourRateDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.LabourRateDescription)
    Public ReadOnly Property LabourRateDescription() As String
        Get
            Return Me.GetProperty(_LabourRateDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.LabourType)
    Public ReadOnly Property LabourType() As Integer
        Get
            Return Me.GetProperty(_LabourTypeProperty)
        End Get
    End Property

    ReadOnly Property LabourTypeName() As String
        Get
            ' Zero or a negative labour type gives an empty string. Otherwise the integer's text
            ' is passed through ToFriendlyName.
            If Me.LabourType <= 0 Then Return String.Empty
            Return LabourType.ToString.ToFriendlyName()
        End Get
    End Property

    Private Shared ReadOnly _StageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.Stage)
    Public ReadOnly Property Stage() As Integer
        Get
            Return Me.GetProperty(_StageProperty)
        End Get
    End Property

    Private Shared ReadOnly _StageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.StageCode)
    Public ReadOnly Property StageCode() As String
        Get
            Return Me.GetProperty(_StageCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _StageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.StageDescription)
    Public ReadOnly Property StageDescription() As String
        Get
            Return Me.GetProperty(_StageDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.CostCentre)
    Public ReadOnly Property CostCentre() As Integer
        Get
            Return Me.GetProperty(_CostCentreProperty)
        End Get
    End Property

    Private Shared ReadOnly _CostCentreCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.CostCentreCode)
    Public ReadOnly Property CostCentreCode() As String
        Get
            Return Me.GetProperty(_CostCentreCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _CostCentreDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.CostCentreDescription)
    Public ReadOnly Property CostCentreDescription() As String
        Get
            Return Me.GetProperty(_CostCentreDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.CostCategory)
    Public ReadOnly Property CostCategory() As Integer
        Get
            Return Me.GetProperty(_CostCategoryProperty)
        End Get
    End Property

    Private Shared ReadOnly _CostCategoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.CostCategoryCode)
    Public ReadOnly Property CostCategoryCode() As String
        Get
            Return Me.GetProperty(_CostCategoryCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _CostCategoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.CostCategoryDescription)
    Public ReadOnly Property CostCategoryDescription() As String
        Get
            Return Me.GetProperty(_CostCategoryDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.UnitOfMeasure)
    Public ReadOnly Property UnitOfMeasure() As Integer
        Get
            Return Me.GetProperty(_UnitOfMeasureProperty)
        End Get
    End Property

    Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.UnitOfMeasureCode)
    Public ReadOnly Property UnitOfMeasureCode() As String
        Get
            Return Me.GetProperty(_UnitOfMeasureCodeProperty)
        End Get
    End Property

    Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.UnitOfMeasureDescription)
    Public ReadOnly Property UnitOfMeasureDescription() As String
        Get
            Return Me.GetProperty(_UnitOfMeasureDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(f) f.TransactionDate)
    Public ReadOnly Property TransactionDate() As DateTime
        Get
            Return Me.GetProperty(_TransactionDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.TransactionNumber)
    Public ReadOnly Property TransactionNumber() As String
        Get
            Return Me.GetProperty(_TransactionNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.Reference)
    Public ReadOnly Property Reference() As String
        Get
            Return Me.GetProperty(_ReferenceProperty)
        End Get
    End Property

#End Region

#Region " Navigation Properties "

    Private Shared ReadOnly _CostLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.CostLineId)
    ''' <summary>
    ''' Id of the posted job-cost transaction this line credits. OffsetPosting only builds an offset
    ''' when this is greater than zero.
    ''' </summary>
    Public ReadOnly Property CostLineId() As Integer
        Get
            Return Me.GetProperty(_CostLineIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _EstimateIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.EstimateId)
    Public ReadOnly Property EstimateId() As Integer
        Get
            Return Me.GetProperty(_EstimateIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _EstimateLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.EstimateLineId)
    Public ReadOnly Property EstimateLineId() As Integer
        Get
            Return Me.GetProperty(_EstimateLineIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _EstimateReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.EstimateReference)
    Public ReadOnly Property EstimateReference() As String
        Get
            Return Me.GetProperty(_EstimateReferenceProperty)
        End Get
    End Property

    Private Shared ReadOnly _EstimateTransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.EstimateTransactionNumber)
    Public ReadOnly Property EstimateTransactionNumber() As String
        Get
            Return Me.GetProperty(_EstimateTransactionNumberProperty)
        End Get
    End Property

    ''' <summary>
    ''' A line's Parent must be a JobCreditLineList, because the cast throws for any other type. A
    ''' detached line yields Nothing, and the lookups below fall back on that.
    ''' </summary>
    Private ReadOnly Property RootParent() As JobCredit
        Get
            If Me.Parent Is Nothing Then Return Nothing
            Return CType(Me.Parent, JobCreditLineList).RootParent
        End Get
    End Property

    Private ReadOnly Property CustomerDetails() As Debtors.CustomerDetailInfo
        Get
            ' Nothing when the line is detached. Every figure that rounds to the customer
            ' currency's decimals dereferences this, so those figures need an attached credit.
            If Me.RootParent Is Nothing Then Return Nothing
            Return Me.RootParent.CustomerDetails
        End Get
    End Property

    Private ReadOnly Property BaseCurrencyDetails() As Common.CurrencyDetailInfo
        Get
            ' Gives the base currency whose Decimals value sets the rounding of BaseCost,
            ' BaseCharge and AccrualAmount. Those figures need it to be non-null.
            If Me.RootParent Is Nothing Then Return Nothing
            Return Me.RootParent.BaseCurrencyDetails
        End Get
    End Property

    Private ReadOnly Property ExchangeRate() As Decimal
        Get
            ' A detached line uses a rate of 1, so its foreign and base figures match. Foreign
            ' figures are base times this rate, and base charge is foreign charge divided by it.
            If Me.RootParent Is Nothing Then Return 1
            Return Me.RootParent.ExchangeRate
        End Get
    End Property

#End Region

#Region " Quantity "

    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.Quantity)
    Public Property Quantity() As Decimal
        Get
            Return Me.GetProperty(_QuantityProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Rounds to four decimals, with midpoints away from zero, before storing. For example,
            ' 2.00005 is stored as 2.0001. A change triggers CalculateTax.
            Me.SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
        End Set
    End Property

    Private Shared ReadOnly _ClaimedQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.ClaimedQuantity)
    Public ReadOnly Property ClaimedQuantity() As Decimal
        Get
            Return Me.GetProperty(_ClaimedQuantityProperty)
        End Get
    End Property

    Private Shared ReadOnly _EstimatedQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.EstimatedQuantity)
    Public ReadOnly Property EstimatedQuantity() As Decimal
        Get
            Return Me.GetProperty(_EstimatedQuantityProperty)
        End Get
    End Property

    ''' <summary>
    ''' Outstanding quantity that can be claimed against the estimate line
    ''' </summary>
    Public ReadOnly Property MaximumQuantity() As Decimal
        Get
            ' Can go negative when more has been claimed than estimated. For example, an estimate
            ' of 10 with 4 claimed gives 6.
            Return Me.EstimatedQuantity - Me.ClaimedQuantity
        End Get
    End Property

#End Region

#Region " Base Figures "

    Private Shared ReadOnly _BaseUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.BaseUnitCost)
    Public ReadOnly Property BaseUnitCost() As Decimal
        Get
            Return Me.GetProperty(_BaseUnitCostProperty)
        End Get
    End Property

    Public ReadOnly Property BaseCost() As Decimal
        Get
            ' Uses the unrounded unit cost times quantity, rounded to the base currency's
            ' decimals. For example, 12.3456 × 3 = 37.0368 becomes 37.04 with two decimals.
            Return Decimal.Round(Me.BaseUnitCost * Me.Quantity, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Private Shared ReadOnly _ClaimedBaseCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.ClaimedBaseCost)
    Public ReadOnly Property ClaimedBaseCost() As Decimal
        Get
            Return Me.GetProperty(_ClaimedBaseCostProperty)
        End Get
    End Property

    Private Shared ReadOnly _EstimatedBaseCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.EstimatedBaseCost)
    Public ReadOnly Property EstimatedBaseCost() As Decimal
        Get
            Return Me.GetProperty(_EstimatedBaseCostProperty)
        End Get
    End Property

    Private Shared ReadOnly _BaseUnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.BaseUnitCharge)
    Public ReadOnly Property BaseUnitCharge() As Decimal
        Get
            Return Me.GetProperty(_BaseUnitChargeProperty)
        End Get
    End Property

    Public ReadOnly Property BaseCharge() As Decimal
        Get
            ' Converts the foreign Charge back to base by dividing by the exchange rate through
            ' the SafeDivide extension. For example, a charge of 150.00 at a rate of 1.5 gives
            ' 100.00.
            Return Decimal.Round(Me.Charge.SafeDivide(Me.ExchangeRate), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Private Shared ReadOnly _ClaimedBaseChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.ClaimedBaseCharge)
    Public ReadOnly Property ClaimedBaseCharge() As Decimal
        Get
            Return Me.GetProperty(_ClaimedBaseChargeProperty)
        End Get
    End Property

    Private Shared ReadOnly _EstimatedBaseChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.EstimatedBaseCharge)
    Public ReadOnly Property EstimatedBaseCharge() As Decimal
        Get
            Return Me.GetProperty(_EstimatedBaseChargeProperty)
        End Get
    End Property

#End Region

#Region " Foreign Figures "

    Public ReadOnly Property UnitCost() As Decimal
        Get
            ' Foreign unit cost is rounded to four decimals, matching the precision of UnitCharge.
            ' For example, 10 × 1.2345 gives 12.3450.
            Return Decimal.Round(Me.BaseUnitCost * Me.ExchangeRate, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property Cost() As Decimal
        Get
            ' Starts from the already-rounded BaseCost, not from UnitCost × Quantity, so the two
            ' can differ in the last digit. For example, 37.04 × 1.1 = 40.744 gives 40.74 with two
            ' customer-currency decimals.
            Return Decimal.Round(Me.BaseCost * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property ClaimedCost() As Decimal
        Get
            ' ClaimedCost, EstimatedCost, ClaimedCharge and EstimatedCharge all follow the same
            ' pattern: the stored base amount times the rate, rounded to the customer currency's
            ' decimals.
            Return Decimal.Round(Me.ClaimedBaseCost * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property EstimatedCost() As Decimal
        Get
            Return Decimal.Round(Me.EstimatedBaseCost * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Private Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.UnitCharge)
    ''' <summary>
    ''' Foreign unit charge, stored at four decimals. Unlike cost, the charge is kept in foreign
    ''' currency, and BaseCharge is derived from it.
    ''' </summary>
    Public Property UnitCharge() As Decimal
        Get
            Return Me.GetProperty(_UnitChargeProperty)
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_UnitChargeProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
        End Set
    End Property

    ''' <summary>
    ''' The getter multiplies unit charge by quantity and rounds to the customer currency. The
    ''' setter spreads a total back into UnitCharge. For example, setting 100 with a quantity of 3
    ''' stores 33.3333, and reading it back gives 99.9999, which rounds to 100.00.
    ''' </summary>
    Public Property Charge() As Decimal
        Get
            Return Decimal.Round(Me.UnitCharge * Me.Quantity, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
        Set(value As Decimal)
            ' With a zero quantity the total cannot be spread across units, so the assignment is
            ' silently ignored.
            If Me.Quantity <> 0 Then
                Me.UnitCharge = value / Me.Quantity
            End If
        End Set
    End Property

    Public ReadOnly Property ClaimedCharge() As Decimal
        Get
            Return Decimal.Round(Me.ClaimedBaseCharge * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property EstimatedCharge() As Decimal
        Get
            Return Decimal.Round(Me.EstimatedBaseCharge * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

#End Region

#Region " Tax "

    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.TaxCode)
    ''' <summary>
    ''' Besides the Required attribute, the TaxCodeRequired rule validates the code at a higher
    ''' priority. CalculateTax then reruns on every change.
    ''' </summary>
    <Required()>
    Public Property TaxCode() As Integer
        Get
            Return Me.GetProperty(_TaxCodeProperty)
        End Get
        Set(ByVal value As Integer)
            Me.SetProperty(_TaxCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the latest TaxEngine result. CalculateTax overwrites it twice, foreign first and then
    ''' base, so it ends up holding the base-currency breakdown that TaxPostings enumerates. It is
    ''' not a registered property, so Child_Fetch does not restore it.
    ''' </summary>
    Private vTaxResult As New Core.Transaction.TaxEngine.TaxResult

    Private Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.BaseTax)
    ''' <summary>
    ''' Written only by CalculateTax and Child_Fetch, through LoadProperty, so there is no public
    ''' setter.
    ''' </summary>
    Public ReadOnly Property BaseTax() As Decimal
        Get
            Return Me.GetProperty(_BaseTaxProperty)
        End Get
    End Property

    Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.Tax)
    Public ReadOnly Property Tax() As Decimal
        Get
            Return Me.GetProperty(_TaxProperty)
        End Get
    End Property

#End Region

#Region " Metrics "

    ''' <summary>
    ''' Base charge minus base cost. For example, a charge of 100.00 against a cost of 80.00 gives
    ''' 20.00.
    ''' </summary>
    Public ReadOnly Property BaseMargin() As Decimal
        Get
            Return Me.BaseCharge - Me.BaseCost
        End Get
    End Property

    Public ReadOnly Property Margin() As Decimal
        Get
            Return Me.Charge - Me.Cost
        End Get
    End Property

    Public ReadOnly Property MarginPercentage() As Decimal
        Get
            ' A zero charge gives 0 and a zero cost gives 100, which avoids division by zero.
            ' Otherwise the margin is taken as a share of the charge. For example, a charge of 200
            ' and a cost of 150 gives 25.00.
            If Me.Charge = 0 Then Return 0
            If Me.Cost = 0 Then Return 100
            Return Decimal.Round((((Me.Charge - Me.Cost) / Me.Charge) * 100), 2, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.MarkupPercentage)
    ''' <summary>
    ''' Any value from -100 upward passes the Range rule. The setter rounds to two decimals. The
    ''' creation and fetch paths load it directly as (unit charge ÷ unit cost − 1) × 100.
    ''' </summary>
    <Range(-100, Decimal.MaxValue)>
    Public Property MarkupPercentage() As Decimal
        Get
            Return Me.GetProperty(_MarkupPercentageProperty)
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_MarkupPercentageProperty, Decimal.Round(value, 2, MidpointRounding.AwayFromZero))
        End Set
    End Property

    ReadOnly Property ProgressPercentage() As Decimal
        Get
            ' The claimed share of the estimate, to two decimals. For example, 3 claimed of 8
            ' estimated gives 37.50. With no estimated quantity the line counts as fully
            ' progressed, giving 100.
            If Me.EstimatedQuantity <> 0 Then
                Return Decimal.Round(((Me.ClaimedQuantity / Me.EstimatedQuantity) * 100), 2, MidpointRounding.AwayFromZero)
            Else
                Return 100
            End If
        End Get
    End Property

    ReadOnly Property ThisInvoicePercentage() As Decimal
        Get
            ' This line's quantity as a share of the estimate. For example, 2 of 8 gives 25.00. A
            ' zero estimate gives 100.
            If Me.EstimatedQuantity <> 0 Then
                Return Decimal.Round(((Me.Quantity / Me.EstimatedQuantity) * 100), 2, MidpointRounding.AwayFromZero)
            Else
                Return 100
            End If
        End Get
    End Property

#End Region

#Region " Total "

    Public ReadOnly Property BaseTotal() As Decimal
        Get
            ' Base charge plus base tax. Total is the foreign equivalent, built from Charge and
            ' Tax.
            Return Me.BaseCharge + Me.BaseTax
        End Get
    End Property

    Public ReadOnly Property Total() As Decimal
        Get
            Return Me.Charge + Me.Tax
        End Get
    End Property

#End Region

#End Region

#Region " Inventory Accrual "

    Private Shared ReadOnly _MaximumAccrualValueProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(f) f.MaximumAccrualValue)
    ''' <summary>
    ''' A cap on AccrualAmount. It is set only when an IC line is created from a costed invoice
    ''' line, as that line's accrual unit value times its quantity. When it is Nothing, no cap
    ''' applies.
    ''' </summary>
    Public ReadOnly Property MaximumAccrualValue() As Nullable(Of Decimal)
        Get
            Return Me.GetProperty(_MaximumAccrualValueProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccrualUnitValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.AccrualUnitValue)
    ''' <summary>
    ''' Base value per unit used for the inventory accrual. It is loaded only for IC lines created
    ''' from a costed invoice line.
    ''' </summary>
    Friend ReadOnly Property AccrualUnitValue() As Decimal
        Get
            Return Me.GetProperty(_AccrualUnitValueProperty)
        End Get
    End Property

    Friend ReadOnly Property AccrualAmount() As Decimal
        Get
            ' A null cap becomes Decimal.MaxValue, so the comparison never trips. Magnitudes are
            ' compared, and the cap is returned with its own sign. For example, 5 × 4 = 20 against
            ' a cap of 15 returns 15, while against a cap of 25 it returns 20.
            If Math.Abs(Decimal.Round(Me.AccrualUnitValue * Me.Quantity, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) > Math.Abs(Me.MaximumAccrualValue.GetValueOrDefault(Decimal.MaxValue)) Then
                Return Me.MaximumAccrualValue.Value
            End If
            Return Decimal.Round(Me.AccrualUnitValue * Me.Quantity, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

#End Region

#Region " Associated Detail Information "

#Region " Cost Centre "

    Public ReadOnly Property CostCentreDetails() As CostCentreDetailInfo
        Get
            ' Looks the cost centre up by id in the shared DetailInfoCache. StageDetails does the
            ' same for the stage.
            Return Core.DetailInfoCache.GetCache.GetObject(Of CostCentreDetailInfo)(Me.CostCentre)
        End Get
    End Property

#End Region

#Region " Stage "

    Public ReadOnly Property StageDetails() As StageDetailInfo
        Get
            Return Core.DetailInfoCache.GetCache.GetObject(Of StageDetailInfo)(Me.Stage)
        End Get
    End Property

#End Region

#Region " Location Details "

    ''' <summary>
    ''' Registered by name only, with no public property. It is loaded for IC lines copied from a
    ''' costed invoice line; on other paths it keeps its default, and LocationDetails reads it from
    ''' there.
    ''' </summary>
    Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Location"))
    Public ReadOnly Property LocationDetails() As Inventory.LocationDetailInfo
        Get
            REturn Core.DetailInfoCache.getCache.GetObject(Of Inventory.LocationDetailInfo)(Me.ReadProperty(_LocationProperty))
        End Get
    End Property

#End Region

#Region " Item "

    ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo
        Get
            ' Only IC lines treat Account as a product id. Every other line type looks up id 0 in
            ' the cache.
            If Me.AccountType = JobLineType.IC Then
                REturn Core.DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Me.Account)
            End If
            REturn Core.DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(0)
        End Get
    End Property

#End Region

#End Region

#Region " Account Definitions "

    Friend ReadOnly Property AccrualControl() As GeneralLedger.AccountDetailInfo
        Get
            ' Only IC lines whose product is diminishing stock get a real accrual account. It
            ' comes from the product group or the location, depending on the product's posting
            ' method. Every other line gets the cached account with id 0.
            If Me.AccountType = JobLineType.IC AndAlso Me.ProductDetails.IsDiminishingStock Then
                If Me.ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                    Return Me.ProductDetails.Group.JobAccrualControl
                End If
                Return Me.LocationDetails.JobAccrualControl
            End If
            Return Core.DetailInfoCache.getCache.GetObject(Of GeneralLedger.AccountDetailInfo)(0)
        End Get
    End Property

    Friend ReadOnly Property ClosingInventoryControl() As GeneralLedger.AccountDetailInfo
        Get
            ' Follows the same branching as AccrualControl, but returns the CostOfJobControl
            ' account.
            If Me.AccountType = JobLineType.IC AndAlso Me.ProductDetails.IsDiminishingStock Then
                If Me.ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                    Return Me.ProductDetails.Group.CostOfJobControl
                End If
                Return Me.LocationDetails.CostOfJobControl
            End If
            Return Core.DetailInfoCache.getCache.GetObject(Of GeneralLedger.AccountDetailInfo)(0)
        End Get
    End Property

    Friend ReadOnly Property ClosingWorkInProgressControl() As GeneralLedger.AccountDetailInfo
        Get
            ' The job's posting method picks the source of the account: the job group for
            ' JobGroup, this line's cost centre for CostCentre, and this line's stage for anything
            ' else. RootParent must be set. WorkInProgressControl and SalesControl branch the same
            ' way.
            Select Case Me.RootParent.JobDetails.PostingMethod
                Case JobPostByMethod.JobGroup : Return Me.RootParent.JobDetails.GroupDetails.ClosingWorkInProgressControl
                Case JobPostByMethod.CostCentre : Return Me.CostCentreDetails.ClosingWorkInProgressControl
                Case Else : Return Me.StageDetails.ClosingWorkInProgressControl
            End Select
        End Get
    End Property

    Friend ReadOnly Property WorkInProgressControl() As GeneralLedger.AccountDetailInfo
        Get
            Select Case Me.RootParent.JobDetails.PostingMethod
                Case JobPostByMethod.JobGroup : Return Me.RootParent.JobDetails.GroupDetails.WorkInProgressControl
                Case JobPostByMethod.CostCentre : Return Me.CostCentreDetails.WorkInProgressControl
                Case Else : Return Me.StageDetails.WorkInProgressControl
            End Select
        End Get
    End Property

    Friend ReadOnly Property SalesControl() As GeneralLedger.AccountDetailInfo
        Get
            Select Case Me.RootParent.JobDetails.PostingMethod
                Case JobPostByMethod.JobGroup : Return Me.RootParent.JobDetails.GroupDetails.SalesControl
                Case JobPostByMethod.CostCentre : Return Me.CostCentreDetails.SalesControl
                Case Else : Return Me.StageDetails.SalesControl
            End Select
        End Get
    End Property

#End Region

#Region " IPostTransactionLine "

    Protected ReadOnly Property TaxPostings() As System.Collections.Generic.IEnumerable(Of Core.Transaction.IPostTaxTransactionLine) Implements Core.Transaction.ITaxTransactionLine.TaxPostings
        Get
            ' Builds one customer tax posting per entry in the stored tax result. Each entry
            ' carries the line's base charge plus that entry's taxable and tax amounts, along with
            ' header data from the root credit.
            Dim results As New List(Of Core.Transaction.IPostTaxTransactionLine)

            With Me.RootParent
                For Each taxline As TaxDetail In Me.vTaxResult.TaxList
                    results.Add(Core.Transaction.TaxPosting.NewCustomerObject(taxline.taxCodeId, _
                                        .Customer, _
                                        .Id, Me.Id, Me.LineNo, _
                                        Me.BaseCharge, taxline.taxableAmount, taxline.TaxAmount, Me.Description, _
                                        .TransactionNumber, .Reference, .TransactionDate, _
                                        .TransactionType))
                Next

                ' Retention tax belongs to the header, so it is added only to the credit's first
                ' line. This keeps it from being repeated once per line.
                If .BaseRetentionAmount <> 0 AndAlso .Lines.IndexOf(Me) = 0 Then
                    results.AddRange(Me.RootParent.RetentionTaxPosting)
                End If

            End With

            Return results
        End Get
    End Property

    Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of Core.ExtendedProperties.ExtendedPropertyList) = RegisterProperty(Of Core.ExtendedProperties.ExtendedPropertyList)(Function(f) f.ExtendedProperties)
    Public ReadOnly Property ExtendedProperties() As Core.ExtendedProperties.ExtendedPropertyList Implements Core.ExtendedProperties.IExtendedProperty.ExtendedProperties
        Get
            Return Me.GetProperty(_ExtendedPropertiesProperty)
        End Get
    End Property

    Public Sub UpdatesForExchangeRateChanged()
        ' Reruns the tax calculation directly, because a new exchange rate changes BaseCharge
        ' without touching any property that would trigger the rule. It still does nothing once
        ' the credit is processed.
        Me.CalculateTax(Me, New Csla.Validation.RuleArgs(_UnitChargeProperty))
    End Sub

#End Region

#Region " Methods "

    Friend Function OffsetPosting() As Core.Transaction.IJobOffset
        If Me.CostLineId > 0 Then
            ' Reverses the original cost by negating both quantity and base cost. For example, a
            ' quantity of 3 with a cost of 37.04 gives -3 and -37.04. Without a cost line id there
            ' is nothing to offset, so the result is Nothing.
            Return JobOffset.GetObject(Me.CostLineId, -1 * Me.Quantity, -1 * Me.BaseCost)
        End If
        Return Nothing
    End Function

    Friend Function CostPosting() As Core.Transaction.IPostJCTransactionLine
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies values into this line's own extended properties by matching names, using the first
    ''' source property with the same name. Properties with no match in the source keep their
    ''' current value.
    ''' </summary>
    Private Sub CopyLineCustomFieldData(ByVal source As Core.ExtendedProperties.ExtendedPropertyList)
        For Each p As Core.ExtendedProperties.ExtendedProperty In Me.ExtendedProperties
            With p
                Dim prop = (From c In source Where c.Name = p.Name).FirstOrDefault()
                If prop IsNot Nothing Then
                    p.ObjectValue = prop.ObjectValue
                End If
            End With
        Next
    End Sub

#End Region

#Region " CanWriteProperty "

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        ' Once the credit is processed, no property on the line can be written. Before that,
        ' AnalysisCode and SalesRepresentative depend on the defaults; every other property can
        ' be written.
        If (Me.RootParent IsNot Nothing) AndAlso Me.RootParent.IsProcessed Then
            Return False
        End If

        ' Under ByHeader the value comes from the credit header, so the line field is read-only. A
        ' detached line always allows the write.
        If propertyName.Equals(_AnalysisCodeProperty.Name) Then
            Return Not (Me.RootParent IsNot Nothing AndAlso Me.RootParent.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader)
        ElseIf propertyName.Equals(_SalesRepresentativeProperty.Name) Then
            Return Not (Me.RootParent IsNot Nothing AndAlso Me.RootParent.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader)
        End If

        Return True
    End Function

#End Region

#Region " ValidationRules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' CalculateTax runs at priority 0, after TaxCodeRequired at priority -1. It is attached to
        ' TaxCode, Quantity and UnitCharge, so changing any of them recalculates tax.
        Me.ValidationRules.AddRule(Of JobCreditLine)(AddressOf CalculateTax, _TaxCodeProperty, 0)
        Me.ValidationRules.AddRule(Of JobCreditLine)(AddressOf CalculateTax, _QuantityProperty, 0)
        Me.ValidationRules.AddRule(Of JobCreditLine)(AddressOf CalculateTax, _UnitChargeProperty, 0)
        Me.ValidationRules.AddRule(Of JobCreditLine)(AddressOf TaxCodeRequired, _TaxCodeProperty, Priority:=-1)
        Me.ValidationRules.AddRule(Of JobCreditLine)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
        Me.ValidationRules.AddRule(Of JobCreditLine)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)

    End Sub

    Private Shared Function TaxCodeRequired(ByVal target As JobCreditLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Once the credit is processed, a tax code of zero is accepted. In all other cases the
        ' shared ValidTaxCode rule decides.
        If target.Parent IsNot Nothing AndAlso CType(target.Parent, JobCreditLineList).RootParent.IsProcessed Then
            If target.TaxCode = 0 Then Return True
        End If
        Return Validation.CommonRules.ValidTaxCode(target, e)
    End Function

    Private Shared Function CalculateTax(ByVal target As JobCreditLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' Skipping during updates and after processing leaves the stored Tax and BaseTax exactly
        ' as they were loaded.
        If target.RuleState = Validation.ValidationRuleState.OnUpdate Then Return True
        If target.RootParent IsNot Nothing AndAlso target.RootParent.IsProcessed Then Return True

        If target.CustomerDetails Is Nothing = False Then
            ' Tax is recalculated when there is a charge, or when the charge has dropped to zero
            ' but tax remains, so that the old tax gets cleared. For example, with a charge of 0
            ' and previous tax of 15, the engine runs and sets tax to 0. With both at zero,
            ' nothing happens.
            If target.BaseCharge <> 0 OrElse (target.vTaxResult.TotalTax <> 0 AndAlso target.BaseCharge = 0) Then
                ' Foreign tax is computed first, at customer-currency decimals. Base tax is
                ' computed second, at base-currency decimals, so the stored result ends on the
                ' base figures used by TaxPostings.
                target.vTaxResult = Core.Transaction.TaxEngine.CalculateExclusiveTax(target.Charge, target.TaxCode, target.CustomerDetails.Group.Currency.Decimals)
                target.LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)

                target.vTaxResult = Core.Transaction.TaxEngine.CalculateExclusiveTax(target.BaseCharge, target.TaxCode, target.BaseCurrencyDetails.Decimals)
                target.LoadProperty(_BaseTaxProperty, target.vTaxResult.TotalTax)

            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Only enforced when the defaults both force a sales representative and set it at line level.
    ''' In that case an id of zero fails with the message below.
    ''' </summary>
    Private Shared Function SalesRepresentativeRequired(ByVal target As JobCreditLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RootParent IsNot Nothing AndAlso target.RootParent.IsProcessed Then Return True

        If (target.RootParent IsNot Nothing AndAlso target.RootParent.Defaults.JC.ForceSalesRep AndAlso _
                target.RootParent.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByLine) Then
            e.Description = "A sales representative is required"
            Return Not target.SalesRepresentative = 0
        End If
        Return True
    End Function

    ''' <summary>
    ''' Mirrors SalesRepresentativeRequired, but uses the analysis-code defaults and the
    ''' analysis-code id.
    ''' </summary>
    Private Shared Function AnalysisCodeRequired(ByVal target As JobCreditLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.RootParent IsNot Nothing AndAlso target.RootParent.IsProcessed Then Return True

        If (target.RootParent IsNot Nothing AndAlso target.RootParent.Defaults.JC.ForceAnalysisCode AndAlso _
                target.RootParent.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByLine) Then
            e.Description = "An analysis code is required"
            Return Not target.AnalysisCode = 0
        End If
        Return True
    End Function

#End Region

#Region " Factory Methods "

    Friend Shared Function NewObject(ByVal line As Object, ByVal parent As JobCredit, ByVal OrderNumber As Integer) As JobCreditLine
        ' The data portal passes these three arguments on to Child_Create. The source line must be
        ' a JobCostedInvoiceLine or a JobPreInvoiceLine to be copied.
        Return DataPortal.CreateChild(Of JobCreditLine)(line, parent, OrderNumber)
    End Function

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JobCreditLine
        ' Reads the line from the reader's current row through Child_Fetch.
        Return DataPortal.FetchChild(Of JobCreditLine)(edr)
    End Function

    Private Sub New()
        ' The private constructor forces creation through the factory methods. It also turns off
        ' IEditableObject handling for this child.
        MyBase.DisableIEditableObject = True
    End Sub

    Private Overloads Sub Child_Create(ByVal line As Object, ByVal parent As JobCredit, ByVal OrderNumber As Integer)
        ' New lines take a provisional id from GetNextId. The line number given here is later
        ' overwritten by the source line's own LineNo.
        Me.LoadProperty(_IdProperty, Me.GetNextId())
        Me.LoadProperty(_LineNoProperty, OrderNumber)
        ' Fetches the extended-property list for owner id 0, giving an empty set of this type's
        ' custom fields. CopyLineCustomFieldData then fills it.
        Me.LoadProperty(Of Core.ExtendedProperties.ExtendedPropertyList)(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(GetType(JobCreditLine).Name, 0))

        ' A source of any other type leaves only Id, LineNo and the empty extended properties set.
        If TypeOf line Is JobCostedInvoiceLine Then
            Me.CreateJobCreditLineFromCostedInvoiceLine(line, parent)
        Else
            If TypeOf line Is JobPreInvoiceLine Then
                Me.CreateJobCreditLineFromPreInvoiceLine(line, parent)
            End If
        End If
    End Sub

    Private Sub CreateJobCreditLineFromCostedInvoiceLine(ByVal line As JobCostedInvoiceLine, ByVal parent As JobCredit)

        With line

            Me.LoadProperty(_SourceLineIdProperty, .Id)
            Me.LoadProperty(_DescriptionProperty, .Description)
            Me.LoadProperty(_NotesProperty, .Notes)

            Me.LoadProperty(Of Core.Enumerations.JobLineType)(_AccountTypeProperty, .AccountType)
            Me.LoadProperty(_AccountProperty, .Account)
            Me.LoadProperty(_AccountCodeProperty, .AccountCode)
            Me.LoadProperty(_AccountDescriptionProperty, .AccountDescription)

            Me.LoadProperty(_LabourRateProperty, .LabourRate)
            Me.LoadProperty(_LabourRateCodeProperty, .LabourRateCode)
            Me.LoadProperty(_LabourRateDescriptionProperty, .LabourRateDescription)
            Me.LoadProperty(_LabourTypeProperty, .LabourType)

            Me.LoadProperty(_StageProperty, .Stage)
            Me.LoadProperty(_StageCodeProperty, .StageCode)
            Me.LoadProperty(_StageDescriptionProperty, .StageDescription)

            Me.LoadProperty(_CostCentreProperty, .CostCentre)
            Me.LoadProperty(_CostCentreCodeProperty, .CostCentreCode)
            Me.LoadProperty(_CostCentreDescriptionProperty, .CostCentreDescription)

            Me.LoadProperty(_CostCategoryProperty, .CostCategory)
            Me.LoadProperty(_CostCategoryCodeProperty, .CostCategoryCode)
            Me.LoadProperty(_CostCategoryDescriptionProperty, .CostCategoryDescription)

            Me.LoadProperty(_TransactionDateProperty, .TransactionDate)
            Me.LoadProperty(_TransactionNumberProperty, .TransactionNumber)

            Me.LoadProperty(_ReferenceProperty, .Reference)

            ' When the source line has no cost line id, it is looked up in the posted job-cost
            ' table, keyed on the source line's id and transaction type.
            Me.LoadProperty(_CostLineIdProperty, If(.CostLineId <= 0, Me.GetCostLineId(Core.Enumerations.TransactionType.JobCostedInvoice, .Id), .CostLineId))
            Me.LoadProperty(_EstimateIdProperty, .EstimateId)
            Me.LoadProperty(_EstimateLineIdProperty, .EstimateLineId)
            Me.LoadProperty(_EstimateReferenceProperty, .EstimateReference)
            Me.LoadProperty(_EstimateTransactionNumberProperty, .EstimateTransactionNumber)

            Me.LoadProperty(_QuantityProperty, .Quantity)
            Me.LoadProperty(_ClaimedQuantityProperty, .ClaimedQuantity)
            Me.LoadProperty(_EstimatedQuantityProperty, .EstimatedQuantity)
            Me.LoadProperty(_BaseUnitCostProperty, .BaseUnitCost)
            Me.LoadProperty(_BaseUnitChargeProperty, .BaseUnitCharge)
            Me.LoadProperty(_ClaimedBaseChargeProperty, .ClaimedBaseCharge)
            Me.LoadProperty(_EstimatedBaseChargeProperty, .EstimatedBaseCharge)
            Me.LoadProperty(_TaxCodeProperty, .TaxCode)
            Me.LoadProperty(_TaxProperty, .Tax)
            ' Markup comes from the source line's foreign unit charge and cost, and is 0 when the
            ' cost is zero. For example, a charge of 12 over a cost of 10 gives 20.00.
            Me.LoadProperty(_MarkupPercentageProperty, If(.UnitCost = 0, 0, Decimal.Round((((.UnitCharge / .UnitCost) - 1) * 100), 2, MidpointRounding.AwayFromZero)))

            Me.LoadProperty(_LineNoProperty, .LineNo)

            ' A source line whose cost was not invoiced is credited at a unit charge of zero, so
            ' Charge and tax start at zero.
            Me.LoadProperty(_UnitChargeProperty, If(.CostIsInvoiced, .UnitCharge, 0))

            Me.LoadProperty(_UnitOfMeasureProperty, .UnitOfMeasure)
            Me.LoadProperty(_UnitOfMeasureCodeProperty, .UnitOfMeasureCode)
            Me.LoadProperty(_UnitOfMeasureDescriptionProperty, .UnitOfMeasureDescription)

            If Me.AccountType = JobLineType.IC Then
                Me.LoadProperty(_AccrualUnitValueProperty, .AccrualUnitValue)
                ' The cap is computed unrounded from the source line's values. For example, 5.25 ×
                ' 4 gives 21.00.
                Me.LoadProperty(_MaximumAccrualValueProperty, New Nullable(Of Decimal)(.AccrualUnitValue * .Quantity))
                Me.LoadProperty(_LocationProperty, .LocationDetails.Id)
            End If

            ' At line level the source value is copied, unless a code is forced and the source has
            ' none; then the field stays empty so AnalysisCodeRequired flags it. At header level
            ' the credit's own value is used. SetProperty runs the rules either way.
            If Me.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                If Me.Defaults.JC.ForceAnalysisCode = False OrElse _
                    (Me.Defaults.JC.ForceAnalysisCode AndAlso .AnalysisCode <> 0) Then
                    Me.SetProperty(_AnalysisCodeProperty, .AnalysisCode)
                End If
            ElseIf Me.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                Me.SetProperty(_AnalysisCodeProperty, parent.AnalysisCode)
            End If
            ' Sales representative follows the same line-or-header logic as the analysis code
            ' above.
            If Me.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByLine Then
                If Me.Defaults.JC.ForceSalesRep = False OrElse _
                    (Me.Defaults.JC.ForceSalesRep AndAlso .SalesRepresentative <> 0) Then
                    Me.SetProperty(_SalesRepresentativeProperty, .SalesRepresentative)
                End If
            ElseIf Me.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                Me.SetProperty(_SalesRepresentativeProperty, parent.SalesRepresentative)
            End If

        End With

        ' Runs after the With block so that custom field values are copied once every other
        ' property has been set.
        Me.CopyLineCustomFieldData(line.ExtendedProperties)

    End Sub

    Private Function GetCostLineId(ByVal transactionType As Core.Enumerations.TransactionType, ByVal lineId As Integer) As Integer
        ' Table and column names are fixed literals formatted into the text. The source id and
        ' transaction type travel as SQL parameters. TOP 1 returns a single TransactionId even if
        ' several postings match.
        Return ScalarCommand.Execute(Of Integer)(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = @SourceId AND {3} = @ParentSourceTransactionTypeId", _
                                                                "TransactionId", _
                                                                "[trn].[PostJC]", _
                                                                "SourceId", _
                                                                "ParentSourceTransactionTypeId"), _
                                                        New Dictionary(Of String, Object) From {{"@SourceId", lineId}, _
                                                                                            {"@ParentSourceTransactionTypeId", transactionType}})
    End Function

    Private Sub CreateJobCreditLineFromPreInvoiceLine(ByVal line As JobPreInvoiceLine, ByVal parent As JobCredit)
        With line
            Me.LoadProperty(_SourceLineIdProperty, .Id)
            Me.LoadProperty(_DescriptionProperty, .Description)
            Me.LoadProperty(_NotesProperty, .Notes)
            Me.LoadProperty(_StageProperty, .Stage)
            Me.LoadProperty(_StageCodeProperty, .StageDetails.Code)
            Me.LoadProperty(_StageDescriptionProperty, .StageDetails.Description)

            Me.LoadProperty(_CostCentreProperty, .CostCentre)
            Me.LoadProperty(_CostCentreCodeProperty, .CostCentreDetails.Code)
            Me.LoadProperty(_CostCentreDescriptionProperty, .CostCentreDetails.Description)

            ' Pre-invoice lines always look up their cost line, keyed on the JobPreInvoice
            ' transaction type.
            Me.LoadProperty(_CostLineIdProperty, Me.GetCostLineId(Core.Enumerations.TransactionType.JobPreInvoice, .Id))

            ' A pre-invoice line is treated as one estimated unit with nothing claimed.
            ' ProgressPercentage therefore starts at 0, and EstimatedBaseCharge equals one unit's
            ' charge.
            Me.LoadProperty(_EstimatedQuantityProperty, 1)
            Me.LoadProperty(_ClaimedQuantityProperty, 0)

            Me.LoadProperty(_QuantityProperty, .Quantity)

            ' Unit figures are recovered from the source totals through SafeDivide. For example, a
            ' base charge of 500 over a quantity of 4 gives a unit charge of 125.
            Me.LoadProperty(_BaseUnitCostProperty, .BaseCost.SafeDivide(.Quantity))
            Me.LoadProperty(_BaseUnitChargeProperty, .BaseCharge.SafeDivide(.Quantity))
            Me.LoadProperty(_EstimatedBaseChargeProperty, Decimal.Round(Me.EstimatedQuantity * Me.BaseUnitCharge, parent.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            ' The foreign unit charge uses the parent's exchange rate, because the line has no
            ' Parent yet. For example, 125 × 1.2 gives 150.0000.
            Me.LoadProperty(_UnitChargeProperty, Decimal.Round(Me.BaseUnitCharge * parent.ExchangeRate, 4, MidpointRounding.AwayFromZero))

            Me.LoadProperty(_ClaimedBaseChargeProperty, 0)
            ' Unlike the costed-invoice path, markup is taken from base unit figures. For example,
            ' 125 over 100 gives 25.00.
            Me.LoadProperty(_MarkupPercentageProperty, If(Me.BaseUnitCost = 0, 0, Decimal.Round((((Me.BaseUnitCharge / Me.BaseUnitCost) - 1) * 100), 2, MidpointRounding.AwayFromZero)))

            Me.LoadProperty(_LineNoProperty, .LineNo)
            Me.LoadProperty(_TaxCodeProperty, .TaxCode)
            Me.LoadProperty(_TaxProperty, .Tax)

            If Me.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                If Me.Defaults.JC.ForceAnalysisCode = False OrElse _
                    (Me.Defaults.JC.ForceAnalysisCode AndAlso .AnalysisCode <> 0) Then
                    Me.SetProperty(_AnalysisCodeProperty, .AnalysisCode)
                End If
            ElseIf Me.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                Me.SetProperty(_AnalysisCodeProperty, parent.AnalysisCode)
            End If
            If Me.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByLine Then
                If Me.Defaults.JC.ForceSalesRep = False OrElse _
                    (Me.Defaults.JC.ForceSalesRep AndAlso .SalesRepresentative <> 0) Then
                    Me.SetProperty(_SalesRepresentativeProperty, .SalesRepresentative)
                End If
            ElseIf Me.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                Me.SetProperty(_SalesRepresentativeProperty, parent.SalesRepresentative)
            End If

        End With

        Me.CopyLineCustomFieldData(line.ExtendedProperties)

    End Sub

    Private Overloads Sub Child_Insert(ByVal parent As JobCredit, ByVal IsPosted As Boolean)
        Me.OnInsertUpdate(parent, IsPosted)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As JobCredit, ByVal IsPosted As Boolean)
        Me.OnInsertUpdate(parent, IsPosted)
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            Me.LoadProperty(_IdProperty, .GetInteger("JobCreditLineId"))
            Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
            Me.LoadProperty(_NotesProperty, .GetString("Notes"))

            Me.LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
            Me.LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))

            Me.LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))

            ' A null line type leaves the account and labour fields at their defaults.
            If Not edr.IsDBNull("JobLineTypeId") Then
                Me.LoadProperty(Of Core.Enumerations.JobLineType)(_AccountTypeProperty, edr.GetEnum(Of JobLineType)("JobLineTypeId"))

                ' Each line type reads its account columns from a different source: staff (plus
                ' labour rate) for LB, account for GL and CB, product for IC, supplier for CR.
                Select Case Me.AccountType
                    Case JobLineType.LB
                        Me.LoadProperty(_AccountProperty, .GetInteger("StaffId"))
                        Me.LoadProperty(_AccountCodeProperty, .GetString("StaffCode"))
                        Me.LoadProperty(_AccountDescriptionProperty, .GetString("StaffName"))
                        Me.LoadProperty(_LabourRateProperty, .GetInteger("LabourRateId"))
                        Me.LoadProperty(_LabourRateCodeProperty, .GetString("LabourRateCode"))
                        Me.LoadProperty(_LabourRateDescriptionProperty, .GetString("LabourRateDescription"))
                        Me.LoadProperty(_LabourTypeProperty, .GetInteger("LabourTypeId"))

                    Case JobLineType.GL, JobLineType.CB
                        Me.LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                        Me.LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        Me.LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))

                    Case JobLineType.IC
                        Me.LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        Me.LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                        Me.LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))

                    Case JobLineType.CR
                        Me.LoadProperty(_AccountProperty, .GetInteger("SupplierId"))
                        Me.LoadProperty(_AccountCodeProperty, .GetString("SupplierCode"))
                        Me.LoadProperty(_AccountDescriptionProperty, .GetString("SupplierName"))

                End Select
            End If

            Me.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            Me.LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
            Me.LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

            Me.LoadProperty(_StageProperty, .GetInteger("StageId"))
            Me.LoadProperty(_StageCodeProperty, .GetString("StageCode"))
            Me.LoadProperty(_StageDescriptionProperty, .GetString("StageDescription"))

            Me.LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
            Me.LoadProperty(_CostCentreCodeProperty, .GetString("CostCentreCode"))
            Me.LoadProperty(_CostCentreDescriptionProperty, .GetString("CostCentreDescription"))

            Me.LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
            Me.LoadProperty(_CostCategoryCodeProperty, .GetString("CostCategoryCode"))
            Me.LoadProperty(_CostCategoryDescriptionProperty, .GetString("CostCategoryDescription"))

            Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            Me.LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))

            Me.LoadProperty(_ReferenceProperty, .GetString("Reference"))

            Me.LoadProperty(_CostLineIdProperty, .GetInteger("PostCostLineId"))
            Me.LoadProperty(_EstimateIdProperty, .GetInteger("JobEstimateId"))
            Me.LoadProperty(_EstimateLineIdProperty, .GetInteger("JobEstimateLineId"))
            Me.LoadProperty(_EstimateReferenceProperty, .GetString("EstimateReference"))
            Me.LoadProperty(_EstimateTransactionNumberProperty, .GetString("JobEstimateNumber"))

            Me.LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
            Me.LoadProperty(_ClaimedQuantityProperty, .GetDecimal("ClaimedQuantity"))
            Me.LoadProperty(_EstimatedQuantityProperty, .GetDecimal("EstimatedQuantity"))
            Me.LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost"))

            ' The unprefixed columns hold base figures, and the Foreign-prefixed columns hold
            ' foreign figures. So UnitCharge feeds BaseUnitCharge, ForeignUnitCharge feeds
            ' UnitCharge, and Tax feeds BaseTax.
            Me.LoadProperty(_BaseUnitChargeProperty, .GetDecimal("UnitCharge"))
            Me.LoadProperty(_ClaimedBaseChargeProperty, .GetDecimal("ClaimedCharge"))
            Me.LoadProperty(_EstimatedBaseChargeProperty, .GetDecimal("EstimatedCharge"))
            Me.LoadProperty(_UnitChargeProperty, .GetDecimal("ForeignUnitCharge"))

            Me.LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
            Me.LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
            Me.LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))

            ' Markup is derived on load rather than stored. It uses the foreign unit charge over
            ' the foreign unit cost, and UnitCost depends on the exchange rate reached through
            ' RootParent.
            Me.LoadProperty(_MarkupPercentageProperty, If(Me.UnitCost = 0, 0, Decimal.Round((((Me.UnitCharge / Me.UnitCost) - 1) * 100), 2, MidpointRounding.AwayFromZero)))

            Me.LoadProperty(_LineNoProperty, .GetInteger("LineNo"))

        End With

        ' Loaded after the Id is known, because the list is fetched for this line's id.
        Me.LoadProperty(Of Core.ExtendedProperties.ExtendedPropertyList)(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(GetType(JobCreditLine).Name, Me.Id))

    End Sub

    Protected Overloads Sub OnInsertUpdate(ByVal parent As JobCredit, ByVal IsPosted As Boolean)

        ' The derived getters read RootParent and the customer and base currency details, so the
        ' line must be attached to its credit before saving.
        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[jc].[mergeJobCreditLine]"

                With cmd

                    Dim p As SqlClient.SqlParameter = .Parameters.AddWithValue("@JobCreditLineId", Me.Id)
                    ' InputOutput lets the procedure hand back the stored id, including one it
                    ' assigns to a new row.
                    p.Direction = ParameterDirection.InputOutput

                    .Parameters.AddWithValue("@JobCreditId", parent.Id)
                    .Parameters.AddWithValue("@LineNo", Me.LineNo)

                    .Parameters.AddWithValue("@SourceLineId", Me.SourceLineId)
                    .Parameters.AddWithValue("@Description", Me.Description)

                    .Parameters.AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                    .Parameters.AddWithValue("@SalesRepresentativeId", Me.SalesRepresentative)

                    .Parameters.AddWithValue("@JobEstimateLineId", Me.EstimateLineId)
                    .Parameters.AddWithValue("@PostCostLineId", Me.CostLineId)

                    .Parameters.AddWithValue("@Quantity", Me.Quantity)
                    .Parameters.AddWithValue("@ClaimedQuantity", Me.ClaimedQuantity)
                    .Parameters.AddWithValue("@EstimatedQuantity", Me.EstimatedQuantity)

                    ' Base amounts go to the unprefixed parameters and foreign amounts to the
                    ' Foreign-prefixed ones, matching the columns Child_Fetch reads back.
                    .Parameters.AddWithValue("@UnitCost", Me.BaseUnitCost)
                    .Parameters.AddWithValue("@Cost", Me.BaseCost)
                    .Parameters.AddWithValue("@ClaimedCost", Me.ClaimedBaseCost)
                    .Parameters.AddWithValue("@EstimatedCost", Me.EstimatedBaseCost)

                    .Parameters.AddWithValue("@ForeignUnitCost", Me.UnitCost)
                    .Parameters.AddWithValue("@ForeignCost", Me.Cost)
                    .Parameters.AddWithValue("@ForeignClaimedCost", Me.ClaimedCost)
                    .Parameters.AddWithValue("@ForeignEstimatedCost", Me.EstimatedCost)

                    .Parameters.AddWithValue("@UnitCharge", Me.BaseUnitCharge)
                    .Parameters.AddWithValue("@Charge", Me.BaseCharge)
                    .Parameters.AddWithValue("@ClaimedCharge", Me.ClaimedBaseCharge)
                    .Parameters.AddWithValue("@EstimatedCharge", Me.EstimatedBaseCharge)

                    .Parameters.AddWithValue("@ForeignUnitCharge", Me.UnitCharge)
                    .Parameters.AddWithValue("@ForeignCharge", Me.Charge)
                    .Parameters.AddWithValue("@ForeignClaimedCharge", Me.ClaimedCharge)
                    .Parameters.AddWithValue("@ForeignEstimatedCharge", Me.EstimatedCharge)

                    .Parameters.AddWithValue("@TaxCodeId", Me.TaxCode)
                    .Parameters.AddWithValue("@Tax", Me.BaseTax)
                    .Parameters.AddWithValue("@ForeignTax", Me.Tax)
                    .Parameters.AddWithValue("@Total", Me.BaseTotal)
                    .Parameters.AddWithValue("@ForeignTotal", Me.Total)
                    .Parameters.AddWithValue("@Notes", Me.Notes)
                    .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    .ExecuteNonQuery()

                    ' The provisional id is replaced with the stored id before the children are
                    ' saved.
                    Me.LoadProperty(_IdProperty, Convert.ToInt32(p.Value))

                    ' Runs after the id is reloaded, so the child update receives this line
                    ' carrying its stored id.
                    Me.FieldManager.UpdateChildren(Me, IsPosted)

                End With
            End Using
        End Using
    End Sub

#Region " ITransactionLine "

    Private Function Copy() As Core.Transaction.ITransactionLine Implements Core.Transaction.ITransactionLine.Copy
        Return Nothing
    End Function

    Private Sub DoProcess() Implements Core.Transaction.ITransactionLine.DoProcess

    End Sub

    Friend Sub MarkAsDirty()
    End Sub

    Private Sub ITransactionLine_MarkAsDirty() Implements Core.Transaction.ITransactionLine.MarkAsDirty
        Me.MarkAsDirty()
    End Sub

#End Region

#End Region

End Class

End Namespace
