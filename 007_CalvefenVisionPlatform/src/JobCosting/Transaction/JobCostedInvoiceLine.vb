Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace JobCosting.Transaction

    ''' <summary>
    ''' Represents a costed invoice line 
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public NotInheritable Class JobCostedInvoiceLine
        Inherits CalvefenBusinessBase(Of JobCostedInvoiceLine)
        Implements ITransactionLine
        Implements ITaxTransactionLine
        Implements IExtendedProperty

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Returns the line id.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Returns/Sets the Line Number.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property LineNo() As Integer
            Get
                Return GetProperty(_LineNoProperty)
            End Get
            Set(ByVal value As Integer)
                ' LoadProperty sets the line number without marking the line dirty or running
                ' rules.
                LoadProperty(_LineNoProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)

        ''' <summary>
        ''' Returns/Sets whether or not the line will appear on the invoice.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property ShowOnInvoice() As Boolean
            Get
                Return GetProperty(_ShowOnInvoiceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowOnInvoiceProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ShowOnInvoiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowOnInvoice)

        ''' <summary>
        ''' Gets / sets whether the costs have been invoiced.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property CostIsInvoiced() As Boolean
            Get
                Return GetProperty(_CostIsInvoicedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CostIsInvoicedProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CostIsInvoicedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CostIsInvoiced, CostedInvoiceLabels.CostedInvoiceLineCostInvoicedProperty)

        ''' <summary>
        ''' Gets / sets a value indicating whether the line should be ignored.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Ignore() As Boolean
            Get
                Return GetProperty(_IgnoreProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IgnoreProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IgnoreProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Ignore, CostedInvoiceLabels.CostedInvoiceLineIgnoreProperty)

        ''' <summary>
        ''' Gets / sets the description.
        ''' </summary>
        ''' <remarks></remarks>
        <StringLength(100), Required()> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description, CostedInvoiceLabels.CostedInvoiceLineDescription)

        ''' <summary>
        ''' Represents the notes for the cost line.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Notes() As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        ''' <summary>
        ''' Gets / sets the default analysis code.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode, CostedInvoiceLabels.CostedInvoiceLineAnalysisCode)

        ''' <summary>
        ''' Gets / sets the default sales representative.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative, CostedInvoiceLabels.CostedInvoiceLineSalesRepresentative)

        ''' <summary>
        ''' Gets / sets the line type.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AccountType() As Enumerations.JobLineType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Enumerations.JobLineType) = RegisterProperty(Of Enumerations.JobLineType)(Function(c) c.AccountType)

        ''' <summary>
        ''' Returns the account type as a friendly name.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AccountTypeName() As String
            Get
                Return AccountType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Returns the account id.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Account() As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)

        ''' <summary>
        ''' Gets the account code.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AccountCode() As String
            Get
                Return GetProperty(_AccountCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode, CostedInvoiceLabels.CostedInvoiceLineAccountProperty)

        ''' <summary>
        ''' Gets the account description.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AccountDescription() As String
            Get
                Return GetProperty(_AccountDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription, CostedInvoiceLabels.CostedInvoiceLineAccountDescriptionProperty)


        ''' <summary>
        ''' Returns the labour rate id.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LabourRate() As Integer
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
        End Property
        Private Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourRate)

        ''' <summary>
        ''' Gets the labour rate code.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LabourRateCode() As String
            Get
                Return GetProperty(_LabourRateCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _LabourRateCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourRateCode, CostedInvoiceLabels.CostedInvoiceLineLabourRateProperty)

        ''' <summary>
        ''' Gets the labour rate description.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LabourRateDescription() As String
            Get
                Return GetProperty(_LabourRateDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _LabourRateDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourRateDescription, CostedInvoiceLabels.CostedInvoiceLineLabourRateDescriptionProperty)

        ''' <summary>
        ''' Gets the labour type id.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LabourType() As Integer
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourType)

        ''' <summary>
        ''' Gets the labour type as a friendly name.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LabourTypeName() As String
            Get
                ' Ids of 0 or less show as an empty name.
                Return If(LabourType <= 0, String.Empty, LabourType.ToString().ToFriendlyName())
            End Get
        End Property


        ''' <summary>
        ''' Returns the stage id.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Stage() As Integer
            Get
                Return GetProperty(_StageProperty)
            End Get
        End Property
        Private Shared ReadOnly _StageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Stage)

        ''' <summary>
        ''' Gets the stage code.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property StageCode() As String
            Get
                Return GetProperty(_StageCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _StageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageCode, CostedInvoiceLabels.CostedInvoiceLineStageProperty)

        ''' <summary>
        ''' Gets the stage description.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property StageDescription() As String
            Get
                Return GetProperty(_StageDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _StageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageDescription, CostedInvoiceLabels.CostedInvoiceLineStageDescriptionProperty)

        ''' <summary>
        ''' Returns the cost centre id.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CostCentre() As Integer
            Get
                Return GetProperty(_CostCentreProperty)
            End Get
        End Property
        Private Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentre)

        ''' <summary>
        ''' Gets the cost centre code.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CostCentreCode() As String
            Get
                Return GetProperty(_CostCentreCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CostCentreCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreCode, CostedInvoiceLabels.CostedInvoiceLineCostCentreProperty)

        ''' <summary>
        ''' Gets the cost centre description.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CostCentreDescription() As String
            Get
                Return GetProperty(_CostCentreDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _CostCentreDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreDescription, CostedInvoiceLabels.CostedInvoiceLineCostCentreDescriptionProperty)

        ''' <summary>
        ''' Returns the unit of measure id.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property
        Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)

        ''' <summary>
        ''' Gets the unit of measure code.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode, CostedInvoiceLabels.CostedInvoiceLineUnitOfMeasureProperty)

        ''' <summary>
        ''' Gets the unit of measure description.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)

        ''' <summary>
        ''' Returns the cost category id.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CostCategory() As Integer
            Get
                Return GetProperty(_CostCategoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCategory)

        ''' <summary>
        ''' Gets the cost category code.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CostCategoryCode() As String
            Get
                Return GetProperty(_CostCategoryCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CostCategoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategoryCode, CostedInvoiceLabels.CostedInvoiceLineCostCategoryProperty)

        ''' <summary>
        ''' Gets the cost category description.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CostCategoryDescription() As String
            Get
                Return GetProperty(_CostCategoryDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _CostCategoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategoryDescription, CostedInvoiceLabels.CostedInvoiceLineCostCategoryDescriptionProperty)

        ''' <summary>
        ''' Gets the transaction date.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

        ''' <summary>
        ''' Gets the transaction number.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

        ''' <summary>
        ''' Gets the reference.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

        ''' <summary>
        ''' Gets the costs line id.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CostLineId() As Integer
            Get
                Return GetProperty(_CostLineIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _CostLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostLineId)

        ''' <summary>
        ''' Gets an id of the estimate.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property EstimateId() As Integer
            Get
                Return GetProperty(_EstimateIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _EstimateIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EstimateId)

        ''' <summary>
        ''' Gets an id of the estimate line.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property EstimateLineId() As Integer
            Get
                Return GetProperty(_EstimateLineIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _EstimateLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EstimateLineId)


        ''' <summary>
        ''' Gets the estimate reference.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property EstimateReference() As String
            Get
                Return GetProperty(_EstimateReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _EstimateReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EstimateReference)

        ''' <summary>
        ''' Gets the estimate transaction number
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property EstimateTransactionNumber() As String
            Get
                Return GetProperty(_EstimateTransactionNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _EstimateTransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EstimateTransactionNumber)

        ' Parent Objects

        ''' <summary>
        ''' Gets a reference to the root parent: either Job Invoice or 
        ''' Wages and Time Processing Invoices.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Private ReadOnly Property RootParent() As JobCostedInvoice
            Get
                ' The parent is cast to JobCostedInvoiceLineList, so any other parent type throws.
                ' A detached line has no root, and the properties built on it return Nothing or
                ' defaults.
                Return If(Me.Parent Is Nothing, Nothing, DirectCast(Me.Parent, JobCostedInvoiceLineList).RootParent)
            End Get
        End Property

        ''' <summary>
        ''' Gets a reference to the customer details from the parent.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Private ReadOnly Property CustomerDetails() As Debtors.CustomerDetailInfo
            Get
                Return If(RootParent Is Nothing, Nothing, RootParent.CustomerDetails())
            End Get
        End Property
        ''' <summary>
        ''' Gets a reference to the currency details from the parent.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Private ReadOnly Property BaseCurrencyDetails() As Common.CurrencyDetailInfo
            Get
                Return If(RootParent Is Nothing, Nothing, RootParent.BaseCurrencyDetails())

            End Get
        End Property
        ''' <summary>
        ''' Gets a reference to the exchange rate from the parent.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Private ReadOnly Property ExchangeRate() As Decimal
            Get
                ' A detached line converts at 1, so its foreign and base amounts are equal.
                Return If(RootParent Is Nothing, 1, RootParent.ExchangeRate)
            End Get
        End Property
#End Region

#Region "Quantity"

        ''' <summary>
        ''' Gets / sets the quantity being invoiced.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounded to 4 places before it is stored, so equality checks against
                ' MaximumQuantity compare rounded values.
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)

        'Add readonly property for the transaction line claimed or invoiced quantity

        ''' <summary>
        ''' Gets quantity claimed or invoiced.
        ''' </summary>
        ''' <remarks>
        ''' The claimed/invoiced quantity is the quantity that has already been
        ''' invoiced when processing against estimates or the costs that have been 
        ''' invoiced when processing against costs. The Maximum quantity that can 
        ''' be invoiced is the estimated quantity minus the claimed quantity.
        ''' </remarks>
        Public ReadOnly Property ClaimedQuantity() As Decimal
            Get
                Return GetProperty(_ClaimedQuantityProperty)
            End Get
        End Property
        Private Shared ReadOnly _ClaimedQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ClaimedQuantity)
        'Readonly property for the transaction line estimate quantity

        ''' <summary>
        ''' Gets the estimate quantity.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property EstimatedQuantity() As Decimal
            Get
                Return GetProperty(_EstimatedQuantityProperty)
            End Get
        End Property
        Private Shared ReadOnly _EstimatedQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EstimatedQuantity)

        ''' <summary>
        ''' Gets the base maximum quantity that can be processed.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property MaximumQuantity() As Decimal
            Get
                ' What remains to invoice. For example, 10 estimated with 4 claimed gives 6. It
                ' can go negative if more has been claimed than estimated.
                Return EstimatedQuantity - ClaimedQuantity
            End Get
        End Property


#End Region

#Region "Costing"

        ''' <summary>
        ''' Gets the base unit cost.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseUnitCost() As Decimal
            Get
                Return GetProperty(_BaseUnitCostProperty)
            End Get
        End Property
        Private Shared ReadOnly _BaseUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseUnitCost)

        ''' <summary>
        ''' Gets the maximum base cost amount to invoice.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property MaximumBaseCost() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MaximumBaseCostProperty)
            End Get
        End Property
        Private Shared ReadOnly _MaximumBaseCostProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MaximumBaseCost)

        ''' <summary>
        ''' Gets the base cost.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseCost() As Decimal
            Get
                If ShowOnInvoice AndAlso Not Ignore Then
                    ' The cost is capped by absolute value so that credit lines are limited too.
                    ' When the cap applies, the cap itself is returned with its own sign. With no
                    ' maximum, GetValueOrDefault gives Decimal.MaxValue, which means no cap. For
                    ' example, a unit cost of 12.5 times a quantity of 3 is 37.50; with a maximum
                    ' of 30 this returns 30. BaseCurrencyDetails comes from the root parent, so
                    ' this needs the line to sit under an invoice.
                    If Math.Abs(Math.Round(BaseUnitCost * Quantity, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) > Math.Abs((MaximumBaseCost).GetValueOrDefault(Decimal.MaxValue)) Then
                        Return MaximumBaseCost.Value
                    Else
                        Return Math.Round(BaseUnitCost * Quantity, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    End If
                Else
                    ' Nothing on a Decimal is 0, so hidden or ignored lines contribute no cost to
                    ' margins, postings or the saved Cost.
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the base cost of the given quantity. Used in Posting.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ClaimedBaseCost() As Decimal
            Get
                Return GetProperty(_ClaimedBaseCostProperty)
            End Get
        End Property
        Private Shared ReadOnly _ClaimedBaseCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ClaimedBaseCost)

        ''' <summary>
        ''' Gets the base cost of the original estimated.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property EstimatedBaseCost() As Decimal
            Get
                Return GetProperty(_EstimatedBaseCostProperty)
            End Get
        End Property
        Private Shared ReadOnly _EstimatedBaseCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EstimatedBaseCost)

        ''' <summary>
        ''' Gets the unit cost.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property UnitCost() As Decimal 'Foreign
            Get
                ' Foreign unit cost, rounded to 4 places like the unit charge. The markup formulas
                ' compare this value with UnitCharge, so both sides are in the same currency.
                Return Math.Round(BaseUnitCost * ExchangeRate, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Gets the cost.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Cost() As Decimal 'Foreign
            Get
                ' The foreign cost is rounded to the customer currency's decimals, not the base
                ' currency's. The result follows BaseCost, so any cap on the base cost flows
                ' through to it.
                Return Math.Round(BaseCost * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property


        ''' <summary>
        ''' Returns the cost of the given quantity. Used in Posting.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ClaimedCost() As Decimal
            Get
                Return Math.Round(ClaimedBaseCost * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)

            End Get
        End Property

        ''' <summary>
        ''' Gets the original estimated cost.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property EstimatedCost() As Decimal
            Get
                Return Math.Round(EstimatedBaseCost * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region "Charging"

        ''' <summary>
        ''' Gets the unit charge base to customer currency.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseUnitCharge() As Decimal 'Foreign
            Get
                ' ExchangeRate is foreign per unit of base, so dividing converts back to base. For
                ' example, a unit charge of 30 at a rate of 1.5 gives 20.0000.
                Return Math.Round(DecimalExtensions.SafeDivide(UnitCharge, ExchangeRate), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property


        ''' <summary>
        ''' Gets the base charge.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseCharge() As Decimal 'Foreign
            Get
                ' The base charge is derived from the foreign Charge, not from BaseUnitCharge *
                ' Quantity, so it carries the same visibility conditions as Charge. For example, a
                ' charge of 46.50 at a rate of 1.5 gives 31.00.
                Return Math.Round(DecimalExtensions.SafeDivide(Charge, ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)

            End Get
        End Property


        ''' <summary>
        ''' Gets the base charge of the given quantity. Used in Posting.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ClaimedBaseCharge() As Decimal
            Get
                Return GetProperty(_ClaimedBaseChargeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ClaimedBaseChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ClaimedBaseCharge)

        ''' <summary>
        ''' Gets the base charge to the original estimated.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property EstimatedBaseCharge() As Decimal
            Get
                Return GetProperty(_EstimatedBaseChargeProperty)
            End Get
        End Property
        Private Shared ReadOnly _EstimatedBaseChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EstimatedBaseCharge)

        ''' <summary>
        ''' Gets/ sets the unit charge.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property UnitCharge() As Decimal 'Foreign
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Stored to 4 places. Setting it here starts UnitChargeUpdated and CalculateTax.
                SetProperty(_UnitChargeProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Private Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCharge)

        ''' <summary>
        ''' Gets/sets the charge if it is modified
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Charge() As Decimal 'Foreign
            Get
                ' Unlike BaseCost, the charge also needs CostIsInvoiced. A shown line that is not
                ' invoiced therefore has a zero charge but still carries a cost. For example, a
                ' unit charge of 15.5 times a quantity of 3 gives 46.50.
                If ShowOnInvoice AndAlso CostIsInvoiced AndAlso Not Ignore Then
                    Return Math.Round(UnitCharge * Quantity, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal value As Decimal)
                ' A zero quantity leaves the unit charge unchanged. The setter stores a unit
                ' charge rounded to 4 places, so the charge read back can differ from the one set.
                ' For example, setting 100 with a quantity of 3 stores 33.3333, and Charge then
                ' reads 99.9999, rounded to 100.00 at 2 decimals.
                If Quantity <> 0 Then
                    UnitCharge = value / Quantity
                End If

            End Set
        End Property


        ''' <summary>
        ''' Gets the charge for the given quantity. Used in Posting.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ClaimedCharge() As Decimal
            Get
                Return Math.Round(ClaimedBaseCharge * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Gets the original estimated charge by customer currency.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property EstimatedCharge() As Decimal
            Get
                Return Math.Round(EstimatedBaseCharge * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region "Tax"

        ''' <summary>
        ''' Gets / sets the tax code.
        ''' </summary>
        ''' <remarks></remarks>
        <Required()> _
        Public Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode, CostedInvoiceLabels.CostedInvoiceLineTaxCode)

        ''' <summary>
        ''' Gets the base tax.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseTax() As Decimal
            Get
                Return GetProperty(_BaseTaxProperty)

            End Get
        End Property
        Private Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseTax)

        ''' <summary>
        ''' Gets the tax.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)


        ''' <summary>
        ''' Instance of the tax result.
        ''' </summary>
        ''' <remarks></remarks>
        Private vTaxResult As New TaxResult

#End Region

#Region "Profitability"

        ''' <summary>
        ''' Gets the base margin.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseMargin As Decimal
            Get
                ' Both sides follow the line's visibility conditions. A shown line that is not
                ' invoiced has a zero charge, so its margin is the negative cost.
                Return BaseCharge - BaseCost
            End Get
        End Property


        ''' <summary>
        ''' Gets the margin.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Margin As Decimal
            Get
                Return Charge - Cost
            End Get
        End Property


        ''' <summary>
        ''' Gets the margin percentage.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property MarginPercentage() As Decimal
            Get
                If Charge = 0 Then
                    Return Nothing
                Else
                    If Cost = 0 Then
                        Return 100
                    Else
                        ' For example, a charge of 200 and a cost of 150 give 25.00. A zero charge
                        ' returns 0, and a zero cost with a nonzero charge returns 100.
                        Return Math.Round(((Charge - Cost) / Charge) * 100, 2, MidpointRounding.AwayFromZero)
                    End If

                End If
            End Get
        End Property


        ''' <summary>
        ''' Gets the markup percentage.
        ''' </summary>
        ''' <remarks></remarks>
        <Range(-100, Decimal.MaxValue)> _
        Public Property MarkupPercentage As Decimal
            Get
                Return GetProperty(_MarkupPercentageProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Stored to 2 places. The Range attribute keeps it at or above -100, and at -100
                ' the derived unit charge is 0.
                SetProperty(_MarkupPercentageProperty, Math.Round(value, 2, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.MarkupPercentage, CostedInvoiceLabels.markupPercentage)


        ''' <summary>
        ''' Gets the percentage of the project complete based on quantities.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ProgressPercentage() As Decimal
            Get
                If EstimatedQuantity <> 0 Then
                    ' For example, 30 claimed of 120 estimated gives 25.00. A zero estimate
                    ' reports 100.
                    Return Math.Round(ClaimedQuantity / EstimatedQuantity * 100, 2, MidpointRounding.AwayFromZero)
                Else
                    Return 100
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the percentage of the project complete including this invoice based on quantities.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ThisInvoicePercentage() As Decimal
            Get
                If EstimatedQuantity <> 0 Then
                    ' This invoice's quantity as a share of the estimate. For example, 30 of 120
                    ' gives 25.00. A zero estimate reports 100.
                    Return Math.Round(Quantity / EstimatedQuantity * 100, 2, MidpointRounding.AwayFromZero)
                Else
                    Return 100
                End If
            End Get
        End Property

#End Region

#Region "Totals"

        ''' <summary>
        ''' Gets the base total.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseTotal() As Decimal
            Get
                ' BaseCharge is computed live while BaseTax is the stored result of the last tax
                ' run, so both must be current before saving.
                Return BaseCharge + BaseTax
            End Get
        End Property
        ''' <summary>
        ''' Gets the total.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Total() As Decimal
            Get
                Return Charge + Tax
            End Get
        End Property
#End Region

#Region "Accrual Account"

        Public ReadOnly Property MaximumAccrualValue() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MaximumAccrualValueProperty)
            End Get
        End Property
        Private Shared ReadOnly _MaximumAccrualValueProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MaximumAccrualValue)

        Friend ReadOnly Property AccrualUnitValue() As Decimal
            Get
                Return GetProperty(_AccrualUnitValueProperty)
            End Get

        End Property
        Private Shared ReadOnly _AccrualUnitValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AccrualUnitValue)

        Friend ReadOnly Property AccrualAmount() As Decimal
            Get
                If ShowOnInvoice AndAlso Not Ignore Then
                    Dim amount As Decimal = Math.Round(AccrualUnitValue * Quantity, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)

                    ' The same absolute-value cap as BaseCost. For example, 5 units at 8.25 is
                    ' 41.25; with a maximum of 40 this returns 40. A null maximum means no cap.
                    ' Hidden or ignored lines give 0.
                    If Math.Abs(amount) > Math.Abs((MaximumAccrualValue).GetValueOrDefault(Decimal.MaxValue)) Then
                        Return MaximumAccrualValue.Value
                    Else
                        Return amount
                    End If
                Else
                    Return Nothing
                End If
            End Get
        End Property

#End Region

#Region "Integration"

        Private ReadOnly Property CachedExchangeRate() As Decimal
            Get
                Return GetProperty(_CachedExchangeRateProperty)
            End Get
        End Property
        Private Shared ReadOnly _CachedExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CachedExchangeRate)

        ''' <summary>
        ''' Registered by name and loaded only for inventory lines in the cost-based and fetch
        ''' paths. Other lines keep 0, so LocationDetails looks up id 0.
        ''' </summary>
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(New PropertyInfo(Of Integer)("Location"))
#End Region

#Region "Parent interaction"

#Region "Cost Centre"

        ''' <summary>
        ''' Gets the cost centre details.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CostCentreDetails() As CostCentreDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CostCentreDetailInfo)(Me.CostCentre)
            End Get
        End Property

#End Region

#Region "Stage"

        ''' <summary>
        ''' Gets the stage details.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property StageDetails() As StageDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of StageDetailInfo)(Me.Stage)
            End Get
        End Property

#End Region

#Region "Location"

        ''' <summary>
        ''' Gets the location details.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(ReadProperty(_LocationProperty))
            End Get
        End Property

#End Region

#Region "Product"

        ''' <summary>
        ''' Gets the inventory item details.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                ' Non-inventory lines look up product id 0 instead of using Account, because there
                ' Account holds a staff, account or supplier id.
                Return If(AccountType = JobLineType.IC, DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account), DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(0))
            End Get
        End Property

#End Region

#End Region

#Region "General Ledger Accounts"

        ''' <summary>
        ''' Gets the closing work in progress control account by the job posting method.
        ''' </summary>
        ''' <remarks></remarks>
        Friend ReadOnly Property ClosingWorkInProgressControl() As AccountDetailInfo
            Get
                ' Requires the line to sit under an invoice. The job's posting method picks the
                ' source; any method other than job group or cost centre falls to the stage.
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

        ''' <summary>
        ''' Gets the work in progress control account by the job posting method.
        ''' </summary>
        ''' <remarks></remarks>
        Friend ReadOnly Property WorkInProgressControl() As AccountDetailInfo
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

        ''' <summary>
        ''' Gets the sales control account by the job posting method.
        ''' </summary>
        ''' <remarks></remarks>
        Friend ReadOnly Property SalesControl() As AccountDetailInfo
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

        ''' <summary>
        ''' Gets the job accrual control account for diminishing stock products.
        ''' </summary>
        ''' <remarks></remarks>
        Friend ReadOnly Property AccrualControl() As AccountDetailInfo
            Get
                ' Only diminishing-stock inventory lines have an accrual account. The product
                ' group's account is used when the product posts by group, otherwise the
                ' location's. All other lines get the cache entry for account id 0.
                If AccountType = JobLineType.IC AndAlso ProductDetails.IsDiminishingStock Then
                    If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.JobAccrualControl
                    Else
                        Return LocationDetails.JobAccrualControl
                    End If
                Else
                    Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(0)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the cost of job control account for diminishing stock products.
        ''' </summary>
        ''' <remarks></remarks>
        Friend ReadOnly Property ClosingInventoryControl() As AccountDetailInfo
            Get
                ' Follows the same selection as AccrualControl, returning the cost of job account
                ' instead.
                If AccountType = JobLineType.IC AndAlso ProductDetails.IsDiminishingStock Then
                    If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.CostOfJobControl
                    Else
                        Return LocationDetails.CostOfJobControl
                    End If
                Else
                    Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(0)
                End If
            End Get
        End Property

#End Region

#Region "Extended Properties"

        ''' <summary>
        ''' Gets the extended properties list associated with this item.
        ''' </summary>
        ''' <value></value>
        ''' <returns>An extended property list object containing all the properties stored for the current object.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Interfaces "

#Region " ITaxTransactionLine "


        ''' <summary>
        ''' Gets the tax postings associated with this transaction line.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Protected ReadOnly Property TaxPostings() As IEnumerable(Of IPostTaxTransactionLine) Implements ITaxTransactionLine.TaxPostings
            Get
                ' Builds customer tax postings from the last tax result, which CalculateTax leaves
                ' holding base amounts. The charge, taxable amount and tax are negated. This needs
                ' the line to sit under an invoice, since the invoice supplies the customer and
                ' transaction details.
                Dim list As New List(Of IPostTaxTransactionLine)
                Dim invoice As JobCostedInvoice = RootParent

                For Each entry As TaxDetail In vTaxResult.TaxList
                    list.Add(TaxPosting.NewCustomerObject(entry.TaxCodeId, invoice.Customer, invoice.Id, Me.Id, Me.LineNo, _
                                        -Me.BaseCharge, -entry.TaxableAmount, -entry.TaxAmount, Me.Description, invoice.TransactionNumber, invoice.Reference, invoice.TransactionDate, invoice.TransactionType))

                Next

                ' The invoice's retention tax is added once, on the first line of the invoice.
                ' This keeps it from being posted again for every line.
                If invoice.BaseRetentionAmount <> 0 AndAlso invoice.Lines.IndexOf(Me) = 0 Then
                    list.AddRange(RootParent.RetentionTaxPosting)
                End If

                Return list
            End Get
        End Property


#End Region

#End Region

#Region " Properties "

        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)

#End Region

#Region " Methods "

#Region "CanWriteProperty"

        ''' <summary>
        ''' Override of the can write property to modify the maximum quantity to be invoiced.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' A line with nothing left to claim cannot have its quantity edited. Only an exact
            ' zero blocks the edit; a negative remaining quantity still allows it.
            If _QuantityProperty.Name.Equals(propertyName) AndAlso Me.MaximumQuantity = 0 Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region " Changed "

        ''' <summary>
        ''' Keeps the base unit charge fixed while the rate changes. The unit charge is converted
        ''' back to base using the cached old rate, then forward using the new rate. For example, 30
        ''' at a cached rate of 1.5 is 20 in base, which becomes 32 at a new rate of 1.6. The cached
        ''' rate must be replaced only after this conversion, otherwise the division would use the
        ''' new rate and the charge would not move.
        ''' </summary>
        Public Sub UpdatesForExchangeRateChanged()
            ' Retain Base as static.
            UnitCharge = DecimalExtensions.SafeDivide(UnitCharge, CachedExchangeRate) * ExchangeRate
            ' Recalculate tax for given.
            ' *************************

            LoadProperty(_CachedExchangeRateProperty, ExchangeRate)

            ' Tax is recalculated explicitly after the cached rate is stored, so the foreign and
            ' base tax both reflect the new rate.
            CalculateTax(Me, New Csla.Validation.RuleArgs(_UnitChargeProperty))
        End Sub

#End Region

#Region " SetProgressPaymentPercentage "

        ''' <summary>
        ''' The target is a percentage of the estimated quantity and is capped by absolute value at
        ''' what remains. For example, an estimate of 200 at 25 percent gives 50; if only 40
        ''' remains, the quantity is set to 40. Assigning through Quantity rounds to 4 places and
        ''' runs the quantity rules, including the tax recalculation.
        ''' </summary>
        Public Sub SetProgressPaymentPercentage(ByVal ProgressPercentage As Decimal)
            ' Set's the line quantity to the given progress payment percentage of the maximum available quantity.
            ' *************************************************************************************************

            If Math.Abs((EstimatedQuantity * ProgressPercentage) / 100) > Math.Abs(MaximumQuantity) Then
                Quantity = MaximumQuantity
            Else
                Quantity = (EstimatedQuantity * ProgressPercentage) / 100
            End If
            ' *************************************************************************************************
        End Sub

#End Region

#Region "OffsetPosting"

        ''' <summary>
        ''' Gets the job offset to remove the quantity of the cost that has been invoiced.
        ''' </summary>
        ''' <returns>A job offset instance.</returns>
        ''' <remarks></remarks>
        Friend Function OffsetPosting() As IJobOffset
            ' Should be null if it is ignored or not shown on the invoice.
            ' ************************************************************
            If Me.CostLineId <= 0 OrElse Me.Ignore OrElse Not Me.ShowOnInvoice Then
                Return Nothing
            Else
                ' Issued only for cost-based lines that are shown and not ignored. It carries the
                ' invoiced quantity and the capped BaseCost for the source cost line.
                Return JobOffset.GetObject(Me.CostLineId, Me.Quantity, Me.BaseCost)
            End If
        End Function

#End Region

#Region "CostPosting"

        ''' <summary>
        ''' Gets costing posting based on the costed invoice account.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function CostPosting() As IPostJCTransactionLine
            ' *******************************************
            ' Should be null if it is ignored or not shown on the invoice.
            ' ************************************************************
            If Me.EstimateLineId <= 0 OrElse Me.Ignore OrElse Not Me.ShowOnInvoice Then
                Return Nothing
            Else
                ' Issued only for estimate-based lines that are shown and not ignored. The
                ' quantity and charge are passed negated and the cost as is, tagged with the
                ' invoice id and the JobCostedInvoice transaction type.
                Return Calvefen.Vision.Platform.Core.Transaction.JCPosting.NewAccountCost(RootParent.Job, 0, Me.Id, _
                                                                                       (-1 * Me.Quantity), 0, Me.BaseCost, (-1 * Me.BaseCharge), _
                                                                                       Me.Description, RootParent.TransactionNumber, RootParent.Reference, _
                                                                                       RootParent.TransactionDate, RootParent.TransactionType, _
                                                                                       Me.CostCentre, Me.Stage, 0, RootParent.Id, _
                                                                                       Enumerations.TransactionType.JobCostedInvoice)
            End If
        End Function


#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Overrides the the engine of the CheckRules calling methods so we can skip the maximum update trigger
        ''' on the markup change rule we call as CheckRules via out code.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub CheckRules()
            ' A full rule pass would fire MarkupUpdated and overwrite every unit charge from its
            ' rounded markup. The flag is switched off for the pass and restored in Finally.
            Try
                UseMarkupRule = False
                ValidationRules.CheckRules()
            Finally
                UseMarkupRule = True
            End Try
        End Sub


        ''' <summary>
        ''' Adds the business rules for this business entity.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' **********************************************************************************************
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf CalculateTax, _
                _UnitChargeProperty, 0)
            ' Tax is recalculated whenever anything that feeds Charge changes: unit charge, tax
            ' code, quantity, ignore, show on invoice or cost invoiced.
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf CalculateTax, _
                _TaxCodeProperty, 0)
            ' Priority -1 places this check ahead of the priority 0 tax calculation on the same
            ' property.
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf TaxCodeRequired, _
                _TaxCodeProperty, -1)
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf CalculateTax, _
                _QuantityProperty, 0)
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf CalculateTax, _
                _IgnoreProperty, 0)
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf CalculateTax, _
                _ShowOnInvoiceProperty, 0)
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf CalculateTax, _
                _CostIsInvoicedProperty, 0)

            ' Registered on Quantity, but it only acts during a fetch. It flags saved lines whose
            ' source, an estimate line or a cost line, no longer matches the job's invoicing
            ' method.
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf ValidateLineOnFetch, _
                _QuantityProperty, 0)

            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf AnalysisCodeRequired, _
                _AnalysisCodeProperty)
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf SalesRepresentativeRequired, _
               _SalesRepresentativeProperty)
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf MarkupUpdated, _
                _MarkupPercentageProperty, 0)
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf UnitChargeUpdated, _
                _UnitChargeProperty, 0)
            ' Priority -1 places the range check ahead of the tax calculation and the fetch check
            ' on Quantity.
            ValidationRules.AddRule(Of JobCostedInvoiceLine)(AddressOf ValidQuantity, _
                _QuantityProperty, -1)
        End Sub

        ''' <summary>
        ''' Plain instance field, not a managed property, so toggling it never marks the line dirty.
        ''' It is on by default. CheckRules and UnitChargeUpdated switch it off only for the
        ''' duration of their own rule run.
        ''' </summary>
        Dim UseMarkupRule As Boolean = True

        Private Shared Function MarkupUpdated(ByVal target As JobCostedInvoiceLine, ByVal e As RuleArgs) As Boolean
            ' Fetch, create and update passes leave the unit charge alone, so stored or loaded
            ' charges are not overwritten by a markup recomputation.
            If target.RuleState = ValidationRuleState.Normal Then
                If target.UseMarkupRule Then
                    ' Rebuilds the unit charge from the markup: UnitCost * (1 + markup / 100),
                    ' rounded to 4 places. For example, a unit cost of 20 with 25 percent gives
                    ' 25.0000. LoadProperty is used so the unit charge rules, including
                    ' UnitChargeUpdated, are not re-entered from here. This runs only in the
                    ' Normal rule state and only while UseMarkupRule is on.
                    target.LoadProperty(_UnitChargeProperty, Math.Round(target.UnitCost * (1 + (target.MarkupPercentage / 100)), 4, MidpointRounding.AwayFromZero))
                End If
            End If
            Return True
        End Function

        Private Shared Function TaxCodeRequired(ByVal target As JobCostedInvoiceLine, ByVal e As RuleArgs) As Boolean
            ' A processed invoice may keep a zero tax code. Otherwise the shared tax code rule
            ' applies. When the line has a parent, the parent is expected to be a
            ' JobCostedInvoiceLineList with a root invoice.
            If Not target.Parent Is Nothing AndAlso DirectCast(target.Parent, JobCostedInvoiceLineList).RootParent.IsProcessed AndAlso target.TaxCode = 0 Then
                Return True
            Else
                Return CommonRules.ValidTaxCode(target, e)
            End If
        End Function

        Private Shared Function ValidQuantity(ByVal target As JobCostedInvoiceLine, ByVal e As RuleArgs) As Boolean
            If Not target.RootParent Is Nothing AndAlso target.RootParent.IsProcessed Then
                Return True
            ElseIf Not target.Quantity.Between(0, target.MaximumQuantity) Then
                e.Description = String.Format("Quantity must be between 0 and {0}", target.MaximumQuantity)
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function ValidateLineOnFetch(ByVal target As JobCostedInvoiceLine, ByVal e As RuleArgs) As Boolean
            If Not target.RuleState = ValidationRuleState.OnFetch Then
                Return True
            Else
                If target.RootParent Is Nothing Then
                    Return True
                ElseIf Not target.RootParent Is Nothing AndAlso target.RootParent.IsProcessed Then
                    Return True
                ElseIf target.RootParent.JobInvoicingMethod = Enumerations.JobInvoicingMethod.CostPlus AndAlso target.EstimateLineId > 0 Then
                    e.Description = "The costed invoice line must not be based upon and estimate line when using cost plus. The invoicing method has been changed. Delete the saved transaction and start again."
                    Return False
                ElseIf target.RootParent.JobInvoicingMethod = Enumerations.JobInvoicingMethod.Estimate AndAlso target.CostLineId > 0 Then
                    e.Description = "The costed invoice line must not be based upon a cost line when using estimate. The invoicing method has been changed. Delete the saved transaction and start again."
                    Return False
                Else
                    Return True
                End If
            End If
        End Function


        Private Shared Function UnitChargeUpdated(ByVal target As JobCostedInvoiceLine, ByVal e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.Normal Then
                ' Derives the markup from the unit charge: (UnitCharge / UnitCost - 1) * 100,
                ' rounded to 2 places, or 0 when UnitCost is 0. For example, a unit charge of 25
                ' on a unit cost of 20 gives 25.00. LoadProperty is used so that setting the
                ' markup does not start the markup rule through the normal setter path.
                target.LoadProperty(_MarkupPercentageProperty, Math.Round(If(target.UnitCost = 0, 0, (((target.UnitCharge / target.UnitCost) - 1) * 100)), 2, MidpointRounding.AwayFromZero))
                Try
                    target.UseMarkupRule = False
                    ' The markup rules are re-run with UseMarkupRule off so that MarkupUpdated
                    ' does not rebuild UnitCharge from the rounded markup. Without this, a unit
                    ' cost of 3 and a unit charge of 4 would give a markup of 33.33, and the
                    ' charge would drift back to 3.9999. The Finally block restores the flag even
                    ' if a rule throws.
                    target.CheckRules(_MarkupPercentageProperty)
                Finally
                    target.UseMarkupRule = True
                End Try
            End If
            Return True
        End Function

        ''' <summary>
        ''' Recomputes Tax and BaseTax from the current charge and tax code. It does nothing while
        ''' the rule state is OnUpdate or when the invoice is processed, so the loaded tax figures
        ''' stay as they are in both cases. It also does nothing when there are no customer details,
        ''' which is the case for a line not yet under an invoice.
        ''' </summary>
        Private Shared Function CalculateTax(ByVal target As JobCostedInvoiceLine, ByVal e As RuleArgs) As Boolean
            ' Calculates the post parent values.
            ' *************************************************************

            ' Don't need to check if processed, it will always end in zero.
            If target.RuleState = ValidationRuleState.OnUpdate Then
                Return True
            End If

            ' *************************************************************

            If Not target.RootParent Is Nothing AndAlso target.RootParent.IsProcessed Then
                Return True
            End If

            If Not target.CustomerDetails Is Nothing Then

                ' Always calculate tax in foreign first then just calculate base conversion

                ' For Foreign currency
                ' ********************
                target.vTaxResult = Core.Transaction.TaxEngine.CalculateExclusiveTax(target.Charge, target.TaxCode, target.CustomerDetails.Group.Currency.Decimals)
                ' The foreign calculation must run before the base one. vTaxResult keeps whichever
                ' result came last, and TaxPostings reads its TaxList for the taxable and tax
                ' amounts. Keeping this order leaves the base result in place, so postings carry
                ' base amounts; swapping the two calls would post foreign amounts.
                target.LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)

                ' For Base currency
                ' *****************
                target.vTaxResult = Core.Transaction.TaxEngine.CalculateExclusiveTax(target.BaseCharge, target.TaxCode, target.BaseCurrencyDetails.Decimals)
                ' The base tax is worked out from BaseCharge, which is the foreign Charge divided
                ' by the rate. Both tax figures therefore come from the same charge, and each is
                ' rounded to its own currency's decimals.
                target.LoadProperty(_BaseTaxProperty, target.vTaxResult.TotalTax)
            End If

            Return True

        End Function

        Private Shared Function SalesRepresentativeRequired(ByVal target As JobCostedInvoiceLine, ByVal e As RuleArgs) As Boolean
            If Not target.RootParent Is Nothing AndAlso target.RootParent.IsProcessed Then
                Return True
            Else
                ' A sales representative is required on the line only when it is forced and
                ' captured by line. For other levels, the line passes here.
                If Not target.RootParent Is Nothing AndAlso target.RootParent.Defaults.JC.ForceSalesRep Then
                    If target.RootParent.Defaults.JC.SalesRepLevel = Enumerations.TransactionLevelMethod.ByLine Then
                        e.Description = "A sales representative is required"
                        Return target.SalesRepresentative <> 0
                    Else
                        ' Can be by Job Costing default or in job
                        ' Either way we will validate at the job and wave the validation at this level.
                        ' ****************************************************************************
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
        End Function

        Private Shared Function AnalysisCodeRequired(ByVal target As JobCostedInvoiceLine, ByVal e As RuleArgs) As Boolean
            If Not target.RootParent Is Nothing AndAlso target.RootParent.IsProcessed Then
                Return True
            Else
                ' The same pattern as the sales representative: a nonzero analysis code is
                ' required only when it is forced and captured by line.
                If Not target.RootParent Is Nothing AndAlso target.RootParent.Defaults.JC.ForceAnalysisCode Then
                    If target.RootParent.Defaults.JC.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.ByLine Then
                        e.Description = "An analysis code is required"
                        Return target.AnalysisCode <> 0
                    Else
                        ' Can be by Job Costing default or in job
                        ' Either way we will validate at the job and wave the validation at this level.
                        ' ****************************************************************************
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
        End Function


#End Region

#End Region

#Region " Factory Methods"

#Region "Job Creation"

        Friend Shared Function NewObject(ByVal edr As ExtendedSafeDataReader, ByVal parent As JobCostedInvoice, ByVal OrderNumber As Integer) As JobCostedInvoiceLine
            Return DataPortal.CreateChild(Of JobCostedInvoiceLine)(edr, parent, OrderNumber)
        End Function

#End Region

#Region " Fetching "


        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal parent As JobCostedInvoice) As JobCostedInvoiceLine
            Return DataPortal.FetchChild(Of JobCostedInvoiceLine)(edr, parent)
        End Function


#End Region

#End Region

#Region " Data Access "

#Region "Construction"

        ''' <summary>
        ''' Creates a new instance of the <see cref="JobCostedInvoiceLine"/> class.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

#End Region

#Region "Data Access"

#Region "Creation"

        ''' <summary>
        ''' The property defaults are loaded before the source data. A new line is shown, invoiced
        ''' and not ignored. Its extended properties are read for id 0 because it has no saved id
        ''' yet.
        ''' </summary>
        Private Sub Child_Create(ByVal edr As ExtendedSafeDataReader, ByVal parent As JobCostedInvoice, ByVal OrderNumber As Integer)
            ' Set the defaults for a new instance.
            ' ************************************
            LoadProperty(_IdProperty, Me.GetNextId())
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobCostedInvoiceLine).Name, 0))
            LoadProperty(_ShowOnInvoiceProperty, True)
            LoadProperty(_CostIsInvoicedProperty, True)
            LoadProperty(_IgnoreProperty, False)
            LoadProperty(_LineNoProperty, OrderNumber)
            ' Records the rate the unit charge is about to be converted at, so a later rate change
            ' can convert it back to base.
            LoadProperty(_CachedExchangeRateProperty, parent.ExchangeRate)

            ' Update the data.
            ' ****************
            If edr.GetBoolean("UseEstimates") Then
                ' Case where the invoice is based around the estimates.
                ' *****************************************************
                CreateNewEstimateInvoiceLine(edr, parent)
            Else
                ' Case where the invoice is based around the costs.
                ' *************************************************
                CreateNewCostInvoiceLine(edr, parent)
            End If

            ' These two run after the source data is loaded. Analysis and sales rep go through the
            ' setters, so their rules run. The tax code is loaded without triggering the tax rule.
            UpdateAnalysisAndSalesRep(parent)
            SetupDefaultTaxCode(parent)
        End Sub

        ''' <summary>
        ''' At header level, the invoice's value is copied. At line level, the job's value is used,
        ''' or the customer's when the job's is 0. Any other level leaves the value at 0.
        ''' </summary>
        Private Sub UpdateAnalysisAndSalesRep(ByVal parent As JobCostedInvoice)
            If parent IsNot Nothing Then
                Select Case parent.Defaults.JC.AnalysisCodeLevel
                    Case TransactionLevelMethod.ByHeader
                        AnalysisCode = parent.AnalysisCode
                    Case TransactionLevelMethod.ByLine
                        AnalysisCode = If(parent.JobDetails.AnalysisCode <> 0, parent.JobDetails.AnalysisCode, parent.CustomerDetails.AnalysisCode)
                End Select

                Select Case parent.Defaults.JC.SalesRepLevel
                    Case TransactionLevelMethod.ByHeader
                        SalesRepresentative = parent.SalesRepresentative
                        Exit Select
                    Case TransactionLevelMethod.ByLine
                        SalesRepresentative = If(parent.JobDetails.SalesRepresentative <> 0, parent.JobDetails.SalesRepresentative, parent.CustomerDetails.SalesRepresentative)
                        Exit Select
                End Select
            End If
        End Sub

        Private Sub SetupDefaultTaxCode(ByVal parent As JobCostedInvoice)
            Dim TaxCodeSetting As Integer = 0

            ' For a taxable customer, the customer's own code comes first, then the job's, then
            ' the default taxable code when the job has none. Statuses not listed leave the tax
            ' code at 0. Unlike UpdateAnalysisAndSalesRep, this does not check for a missing
            ' parent.
            Select Case parent.CustomerDetails.TaxStatus
                Case CustomerTaxStatus.Taxable
                    If parent.CustomerDetails.TaxCode.Id <> 0 Then
                        TaxCodeSetting = parent.CustomerDetails.TaxCode.Id
                    ElseIf parent.JobDetails.TaxCodeDetails.Id = 0 Then
                        TaxCodeSetting = parent.Defaults.DR.TaxableTaxCode
                    Else
                        TaxCodeSetting = parent.JobDetails.TaxCodeDetails.Id
                    End If
                    Exit Select

                Case CustomerTaxStatus.NonTaxable
                    TaxCodeSetting = parent.Defaults.DR.NonTaxableTaxCode
                    Exit Select

                Case CustomerTaxStatus.Export
                    TaxCodeSetting = parent.Defaults.DR.ExportTaxCode

            End Select

            ' LoadProperty does not trigger CalculateTax, so Tax and BaseTax stay at 0 until a
            ' rule run or a later change recalculates them.
            LoadProperty(_TaxCodeProperty, TaxCodeSetting)

        End Sub


#Region "Cost Based"


        Private Sub CreateNewCostInvoiceLine(ByVal edr As ExtendedSafeDataReader, ByVal parent As JobCostedInvoice)
            With edr

                ' Load the New Line for costs charges based on accounts.
                ' Does all of this work, gets everything to do with the post.
                ' ***********************************************************

                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                ' Get line type id.
                ' *****************
                LoadProperty(_AccountTypeProperty, .GetEnum(Of JobLineType)("JobLineTypeId"))

                Select Case AccountType
                    Case JobLineType.LB
                        ' Labour-based costing.
                        ' *********************

                        ' Staff ID
                        LoadProperty(_AccountProperty, .GetInteger("StaffId"))
                        LoadProperty(_AccountCodeProperty, .GetString("StaffCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("StaffName"))

                        ' Source labour rate and type.
                        LoadProperty(_LabourRateProperty, .GetInteger("LabourRateId"))
                        LoadProperty(_LabourRateCodeProperty, .GetString("LabourRateCode"))
                        LoadProperty(_LabourRateDescriptionProperty, .GetString("LabourRateDescription"))

                        LoadProperty(_LabourTypeProperty, .GetInteger("LabourTypeId"))

                    Case JobLineType.GL, JobLineType.CB
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                        LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))

                    Case JobLineType.IC
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))

                        ' Accrual unit value for diminishing stock accrued products.
                        ' **********************************************************

                        LoadProperty(_AccrualUnitValueProperty, .GetDecimal("AccrualUnitValue"))
                        LoadProperty(_MaximumAccrualValueProperty, .GetNullableDecimal("MaximumAccrualValue"))

                        ' Load the product location.
                        ' *************************
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                    Case JobLineType.CR
                        LoadProperty(_AccountProperty, .GetInteger("SupplierId"))
                        LoadProperty(_AccountCodeProperty, .GetString("SupplierCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("SupplierName"))
                End Select
                ' Unit of measure.
                ' ****************
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                ' Stage.
                ' ******
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_StageCodeProperty, .GetString("StageCode"))
                LoadProperty(_StageDescriptionProperty, .GetString("StageDescription"))

                ' Cost Centre.
                ' ************
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CostCentreCodeProperty, .GetString("CostCentreCode"))
                LoadProperty(_CostCentreDescriptionProperty, .GetString("CostCentreDescription"))

                ' Cost Category
                ' *************
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                LoadProperty(_CostCategoryCodeProperty, .GetString("CostCategoryCode"))
                LoadProperty(_CostCategoryDescriptionProperty, .GetString("CostCategoryDescription"))

                ' Transaction Date.
                ' *****************
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Transaction Number.
                ' *******************
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))

                ' Transaction Reference.
                ' **********************
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))

                ' Cost Line Id.
                ' *************
                LoadProperty(_CostLineIdProperty, .GetInteger("TransactionId"))


                LoadProperty(_EstimateIdProperty, 0)
                LoadProperty(_EstimateLineIdProperty, 0)
                LoadProperty(_EstimateReferenceProperty, "")
                LoadProperty(_EstimateTransactionNumberProperty, "")

                ' Get the claimed and estimated quantities.
                ' ****************************************
                LoadProperty(_EstimatedQuantityProperty, .GetDecimal("Quantity"))
                ' The claimed quantity is the part of the source quantity that is no longer
                ' outstanding. For example, a quantity of 10 with 6 outstanding gives 4 claimed.
                ' EstimatedQuantity must be loaded first because this line reads it, and Quantity
                ' is then defaulted to the remaining 6.
                LoadProperty(_ClaimedQuantityProperty, EstimatedQuantity - .GetDecimal("Outstanding"))
                LoadProperty(_QuantityProperty, MaximumQuantity)

                ' A null maximum leaves BaseCost uncapped; a value caps it by absolute amount.
                LoadProperty(_MaximumBaseCostProperty, .GetNullableDecimal("MaximumOutstandingAmount"))

                ' Get the unit cost and unit cost price.
                ' ***********************************
                LoadProperty(_BaseUnitCostProperty, If(EstimatedQuantity = 0, 0, Math.Round((.GetDecimal("Debit") - .GetDecimal("Credit")) / EstimatedQuantity, 4, MidpointRounding.AwayFromZero)))

                ' Get the Estimated charge format value.
                ' **************************************
                LoadProperty(_EstimatedBaseChargeProperty, .GetDecimal("EstimatedCharge"))

                ' This local shadows the BaseUnitCharge property. Every reference to it below in
                ' this method reads the value from the reader, not the property. For example, an
                ' estimated charge of 500 over a quantity of 10 gives 50.0000, and a zero quantity
                ' gives 0.
                Dim BaseUnitCharge As Decimal = If(EstimatedQuantity = 0, 0, Math.Round(.GetDecimal("EstimatedCharge") / EstimatedQuantity, 4, MidpointRounding.AwayFromZero))

                ' Set the unit charge to the foreign value.
                ' *****************************************

                ' Unit charge is in foreign.
                ' **************************
                LoadProperty(_UnitChargeProperty, Math.Round(BaseUnitCharge * parent.ExchangeRate, 4, MidpointRounding.AwayFromZero))

                ' Figure out the base cost adjusted based on maximums and quantities available.
                ' ****************************************************************************
                LoadProperty(_ClaimedBaseChargeProperty, Math.Round(ClaimedQuantity * BaseUnitCharge, parent.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                ' Load the markup percentage. Markup is not invoiced, as we don't really invoice inventory this way,
                ' However in unlimited invoicing can be. For this reason it needs to remain here.
                ' *********************************************************************************************
                LoadProperty(_MarkupPercentageProperty, Math.Round(If(UnitCost = 0, 0, ((UnitCharge / UnitCost) - 1) * 100), 2, MidpointRounding.AwayFromZero))

            End With
        End Sub

#End Region

#Region "Estimate"


        Private Sub CreateNewEstimateInvoiceLine(ByVal edr As ExtendedSafeDataReader, ByVal parent As JobCostedInvoice)
            With edr

                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                ' Get line type id.
                ' *****************
                LoadProperty(_AccountTypeProperty, .GetEnum(Of JobLineType)("JobLineTypeId"))

                Select Case AccountType
                    Case JobLineType.LB
                        LoadProperty(_AccountProperty, .GetInteger("StaffId"))
                        LoadProperty(_AccountCodeProperty, .GetString("StaffCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("StaffName"))

                        ' Source labour rate and type.
                        LoadProperty(_LabourRateProperty, .GetInteger("LabourRateId"))
                        LoadProperty(_LabourRateCodeProperty, .GetString("LabourRateCode"))
                        LoadProperty(_LabourRateDescriptionProperty, .GetString("LabourRateDescription"))

                        LoadProperty(_LabourTypeProperty, .GetInteger("LabourTypeId"))

                    Case JobLineType.GL, JobLineType.CB
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                        LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))

                    Case JobLineType.IC
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))

                    Case JobLineType.CR
                        LoadProperty(_AccountProperty, .GetInteger("SupplierId"))
                        LoadProperty(_AccountCodeProperty, .GetString("SupplierCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("SupplierName"))

                End Select
                ' Unit of measure.
                ' ****************
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                ' Stage.
                ' ******
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_StageCodeProperty, .GetString("StageCode"))
                LoadProperty(_StageDescriptionProperty, .GetString("StageDescription"))

                ' Cost Centre.
                ' ************
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CostCentreCodeProperty, .GetString("CostCentreCode"))
                LoadProperty(_CostCentreDescriptionProperty, .GetString("CostCentreDescription"))

                ' Cost Category
                ' *************
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                LoadProperty(_CostCategoryCodeProperty, .GetString("CostCategoryCode"))
                LoadProperty(_CostCategoryDescriptionProperty, .GetString("CostCategoryDescription"))

                ' Transaction Date.
                ' *****************
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Transaction Number.
                ' *******************
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))

                ' Transaction Reference.
                ' **********************
                LoadProperty(_ReferenceProperty, .GetString("Reference"))

                ' Cost Line Id.
                ' *************
                LoadProperty(_CostLineIdProperty, 0)

                ' Updated the Estimate Line Id.
                ' *****************************
                LoadProperty(_EstimateIdProperty, .GetInteger("JobEstimateId"))
                LoadProperty(_EstimateLineIdProperty, .GetInteger("JobEstimateLineId"))
                LoadProperty(_EstimateReferenceProperty, .GetString("EstimateReference"))
                LoadProperty(_EstimateTransactionNumberProperty, .GetString("JobEstimateNumber"))

                'Added the above four fields so lines generated from estimates
                'will have their estimate number and estimate reference filled.
                'This is used by the Job Costed Invoice Grid & JC History to 
                'populate the E.No & E.Ref columns.

                ' Get the claimed and estimated quantities.
                ' ****************************************
                LoadProperty(_EstimatedQuantityProperty, .GetDecimal("Quantity"))
                ' Same derivation as the cost-based path: claimed = quantity - outstanding. The
                ' line then defaults to invoicing all that remains.
                LoadProperty(_ClaimedQuantityProperty, EstimatedQuantity - .GetDecimal("Outstanding"))
                LoadProperty(_QuantityProperty, MaximumQuantity)

                ' Get the unit cost and unit cost price.
                ' ***********************************
                LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost"))
                ' Get the unit charge.
                Dim BaseUnitCharge As Decimal = .GetDecimal("UnitCharge")

                ' Get the Estimated charge format value.
                ' **************************************
                LoadProperty(_EstimatedBaseChargeProperty, Math.Round(EstimatedQuantity * BaseUnitCharge, parent.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                ' Set the unit charge to the foreign value.
                ' *****************************************
                LoadProperty(_UnitChargeProperty, Math.Round(BaseUnitCharge * parent.ExchangeRate, 4, MidpointRounding.AwayFromZero))

                ' Figure out the base cost adjusted based on maximums and quantities available.
                ' ****************************************************************************
                LoadProperty(_ClaimedBaseChargeProperty, Math.Round(ClaimedQuantity * BaseUnitCharge, parent.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                ' Load the markup percentage. Markup is not invoiced, as we don't really invoice inventory this way,
                ' However in unlimited invoicing can be. For this reason it needs to remain here.
                ' *********************************************************************************************
                LoadProperty(_MarkupPercentageProperty, Math.Round(If(UnitCost = 0, 0, ((UnitCharge / UnitCost) - 1) * 100), 2, MidpointRounding.AwayFromZero))
            End With
        End Sub

#End Region

#End Region

#Region " Insert "

        ''' <summary>
        ''' Hidden or ignored new lines are never written, so they leave no row to clean up.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As JobCostedInvoice, ByVal IsPosted As Boolean)
            ' Only insert the cost invoiced if marked as to be shown on invoice.
            ' *****************************************************************
            ' Does not have to be accounted for the Ignore option as it will never be marked as new.
            ' **************************************************************************************
            If Not Ignore AndAlso ShowOnInvoice Then OnInsertUpdate(parent, IsPosted)
        End Sub


        ''' <summary>
        ''' A saved line that is now hidden or ignored has its row removed instead of updated.
        ''' </summary>
        Private Sub Child_Update(ByVal parent As JobCostedInvoice, ByVal IsPosted As Boolean)
            ' Update the line only if it is not to be ignored.
            ' ************************************************
            If Not Ignore AndAlso ShowOnInvoice Then
                OnInsertUpdate(parent, IsPosted)
            Else
                OnDeleteSelf(parent)
            End If
        End Sub


#End Region

#Region "Fetching"

        ''' <summary>
        ''' Every fetched line is shown and not ignored, since only such lines are ever saved.
        ''' BaseTax and Tax are read from the saved row.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal parent As JobCostedInvoice)

            With edr
                LoadProperty(_IdProperty, .GetInteger("CostedInvoiceLineId"))
                LoadProperty(_ShowOnInvoiceProperty, True)
                LoadProperty(_CostIsInvoicedProperty, .GetBoolean("CostIsInvoiced"))
                LoadProperty(_IgnoreProperty, False)

                ' Fill the object.
                ' ****************
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_AccountTypeProperty, .GetEnum(Of JobLineType)("JobLineTypeId"))

                ' Set the cached exchange rate for updating.
                ' ******************************************
                LoadProperty(_CachedExchangeRateProperty, parent.ExchangeRate)

                Select Case AccountType
                    Case JobLineType.LB
                        ' Labour-based costing.
                        ' *********************
                        LoadProperty(_AccountProperty, .GetInteger("StaffId"))
                        LoadProperty(_AccountCodeProperty, .GetString("StaffCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("StaffName"))

                        ' Source labour rate and type.
                        LoadProperty(_LabourRateProperty, .GetInteger("LabourRateId"))
                        LoadProperty(_LabourRateCodeProperty, .GetString("LabourRateCode"))
                        LoadProperty(_LabourRateDescriptionProperty, .GetString("LabourRateDescription"))

                        LoadProperty(_LabourTypeProperty, .GetInteger("LabourTypeId"))

                    Case JobLineType.GL, JobLineType.CB
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                        LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))

                    Case JobLineType.IC
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))

                        ' Accrual unit value for diminishing stock accrued products.
                        ' **********************************************************

                        LoadProperty(_AccrualUnitValueProperty, .GetDecimal("AccrualUnitValue"))
                        LoadProperty(_MaximumAccrualValueProperty, .GetNullableDecimal("MaximumAccrualValue"))

                        ' Load the product location.
                        ' *************************
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                    Case JobLineType.CR
                        LoadProperty(_AccountProperty, .GetInteger("SupplierId"))
                        LoadProperty(_AccountCodeProperty, .GetString("SupplierCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("SupplierName"))
                End Select

                ' Unit of measure.
                ' ****************
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                ' Stage.
                ' ******
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_StageCodeProperty, .GetString("StageCode"))
                LoadProperty(_StageDescriptionProperty, .GetString("StageDescription"))

                ' Cost Centre.
                ' ************
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CostCentreCodeProperty, .GetString("CostCentreCode"))
                LoadProperty(_CostCentreDescriptionProperty, .GetString("CostCentreDescription"))

                ' Cost Category
                ' *************
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                LoadProperty(_CostCategoryCodeProperty, .GetString("CostCategoryCode"))
                LoadProperty(_CostCategoryDescriptionProperty, .GetString("CostCategoryDescription"))

                ' Transaction Date.
                ' *****************
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Transaction Number.
                ' *******************
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))

                ' Transaction Reference.
                ' **********************
                LoadProperty(_ReferenceProperty, .GetString("Reference"))

                ' Cost Line Id.
                ' *************
                LoadProperty(_CostLineIdProperty, .GetInteger("PostCostLineId"))

                ' Updated the Estimate Line Id.
                ' *****************************
                LoadProperty(_EstimateIdProperty, .GetInteger("JobEstimateId"))
                LoadProperty(_EstimateLineIdProperty, .GetInteger("JobEstimateLineId"))
                LoadProperty(_EstimateReferenceProperty, .GetString("EstimateReference"))
                LoadProperty(_EstimateTransactionNumberProperty, .GetString("JobEstimateNumber"))

                ' Update the Maximum available cost into 
                ' the maximum invoice cost property.
                ' Thus calculating the actual invoice cost only.
                ' *********************************************

                ' Setting to Nullable - this will prevent IsDirty's from getting triggered on fetches
                ' e.g. JSE loading data back from a save of a transaction line - causing the save to occur
                ' again on the next save (if saving from the JSE where this occurs).
                ' *******************************************************************************************
                LoadProperty(_MaximumBaseCostProperty, New Nullable(Of Decimal)(.GetDecimal("Cost")))

                ' Quantity orders.
                ' ****************
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_ClaimedQuantityProperty, .GetDecimal("ClaimedQuantity"))
                LoadProperty(_EstimatedQuantityProperty, .GetDecimal("EstimatedQuantity"))

                ' Costing.
                ' ********
                LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost"))
                LoadProperty(_ClaimedBaseChargeProperty, .GetDecimal("ClaimedCharge"))
                LoadProperty(_EstimatedBaseChargeProperty, .GetDecimal("EstimatedCharge"))

                ' Forign charge and tax values.
                ' *****************************
                ' Updated March 19 2009 for foreign currency support.
                ' Brings back the currency details from the DB, rather than recalculating, calculating at db level.
                ' Really should be doing it back in the DB. 
                ' **************************************************
                LoadProperty(_UnitChargeProperty, .GetDecimal("ForeignUnitCharge"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))


                ' Load the markup percentage. Markup is not invoiced, as we don't really invoice inventory this way,
                ' However in unlimited invoicing can be. For this reason it needs to remain here.
                ' *********************************************************************************************
                LoadProperty(_MarkupPercentageProperty, Math.Round(If(UnitCost = 0, 0, ((UnitCharge / UnitCost) - 1) * 100), 2, MidpointRounding.AwayFromZero))

                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
            End With

            ' Runs after the Id is loaded, so the extended properties are read for the saved line.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobCostedInvoiceLine).Name, Me.Id))
        End Sub


#End Region

#Region " Delete Self "

        ''' <summary>
        ''' Computed figures such as BaseCost, Charge, BaseTax and Total are read at save time, so
        ''' the line must still sit under its invoice.
        ''' </summary>
        Protected Sub OnInsertUpdate(ByVal parent As JobCostedInvoice, ByVal IsPosted As Boolean)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeCostedInvoiceLine]"

                    With cmd
                        With .Parameters
                            ' InputOutput lets the procedure return the id it assigns when it
                            ' inserts a row.
                            With .AddWithValue("@CostedInvoiceLineId", Me.Id)
                                .Direction = ParameterDirection.InputOutput
                            End With
                            .AddWithValue("@CostedInvoiceId", parent.Id)
                            .AddWithValue("@LineNo", Me.LineNo)
                            .AddWithValue("@CostIsInvoiced", Me.CostIsInvoiced)
                            .AddWithValue("@Description", Me.Description)
                            .AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                            .AddWithValue("@SalesRepresentativeId", Me.SalesRepresentative)


                            .AddWithValue("@JobEstimateLineId", Me.EstimateLineId)


                            .AddWithValue("@PostCostLineId", Me.CostLineId)

                            .AddWithValue("@Quantity", Me.Quantity)
                            .AddWithValue("@ClaimedQuantity", Me.ClaimedQuantity)
                            .AddWithValue("@EstimatedQuantity", Me.EstimatedQuantity)

                            ' Base or companies currency.
                            ' ***************************
                            .AddWithValue("@UnitCost", Me.BaseUnitCost)
                            .AddWithValue("@Cost", Me.BaseCost)
                            .AddWithValue("@ClaimedCost", Me.ClaimedBaseCost)
                            .AddWithValue("@EstimatedCost", Me.EstimatedBaseCost)
                            ' Updated March 19 2009 - Included foreign currency values.
                            ' **********************************************************
                            .AddWithValue("@ForeignUnitCost", Me.UnitCost)
                            .AddWithValue("@ForeignCost", Me.Cost)
                            .AddWithValue("@ForeignClaimedCost", Me.ClaimedCost)
                            .AddWithValue("@ForeignEstimatedCost", Me.EstimatedCost)

                            ' Base or customers currency.
                            ' ***************************
                            .AddWithValue("@UnitCharge", Me.BaseUnitCharge)
                            .AddWithValue("@Charge", Me.BaseCharge)
                            .AddWithValue("@ClaimedCharge", Me.ClaimedBaseCharge)
                            .AddWithValue("@EstimatedCharge", Me.EstimatedBaseCharge)
                            ' Updated March 19 2009 - Included foreign currency values.
                            ' *********************************************************
                            .AddWithValue("@ForeignUnitCharge", Me.UnitCharge)
                            .AddWithValue("@ForeignCharge", Me.Charge)
                            .AddWithValue("@ForeignClaimedCharge", Me.ClaimedCharge)
                            .AddWithValue("@ForeignEstimatedCharge", Me.EstimatedCharge)

                            ' Base or customers currency.
                            ' ***************************
                            .AddWithValue("@TaxCodeId", Me.TaxCode)
                            .AddWithValue("@Tax", Me.BaseTax)
                            ' Updated March 19 2009 - Included foreign currency values.
                            ' *********************************************************
                            .AddWithValue("@ForeignTax", Me.Tax)

                            .AddWithValue("@Total", Me.BaseTotal)
                            .AddWithValue("@ForeignTotal", Me.Total)

                            .AddWithValue("@Notes", Me.Notes)

                            ' Pass the Application Key
                            ' ************************
                            .AddWithValue("@ApplicationKey", "YOUR-APPLICATION-KEY")
                        End With

                        .ExecuteNonQuery()

                        ' Update the Id Property with the Inserted ID.
                        ' *******************************************
                        LoadProperty(_IdProperty, Convert.ToInt32(DirectCast(.Parameters.Item("@CostedInvoiceLineId"), SqlParameter).Value))

                    End With
                    ' Insert the costs and charges posted.
                    ' ************************************
                    FieldManager.UpdateChildren(Me, IsPosted)

                End Using
            End Using


        End Sub


#End Region

#Region "Update Self"

        Protected Sub OnDeleteSelf(ByVal parent As JobCostedInvoice)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteCostedInvoiceLine]"

                    With cmd
                        ' Removes the row by the line's current id. Nothing else is sent.
                        .Parameters.AddWithValue("@CostedInvoiceLineId", Me.Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

#End Region

#End Region

#Region " ITransactionLine "

        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            Throw New NotImplementedException
        End Function

        Public Sub DoProcess() Implements ITransactionLine.DoProcess

        End Sub

        ''' <summary>
        ''' Sometimes new objects are getting added to the list collection using
        ''' the IBindingList functionality rather than using the readonly add line 
        ''' functionality. Thsi is cauing bolt new's in the parent collection to stuff up 
        ''' once the child is marked dirty and has new fields added using this workaround.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            ' Passing True marks the line dirty without raising the property-changed notification.
            MarkDirty(True)
        End Sub

#End Region

    End Class

End Namespace
