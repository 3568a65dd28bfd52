Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Admin

Namespace Debtors

    ''' <summary>
    ''' Keeps one set of customer-ledger settings. It is loaded from one row of the
    ''' [dr].[DefaultsExpanded] view and saved back one option key at a time through the
    ''' [dr].[mergeDefault] procedure. CanWriteProperty makes dependent options read-only until the
    ''' option they hang on is switched on. The validation rules reset those dependent flags so that
    ''' the stored values stay consistent with what the user can edit.
    ''' </summary>
    <Serializable()> _
    Public Class Defaults
        Inherits CalvefenGeneralBusinessBase(Of Defaults)
        Implements ILockableObject

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Fixed at 1 because there is only ever one settings record. The same value is passed to
        ''' the application log on update and is returned by LockId, so log entries and locks both
        ''' point at the same single record.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 1
            End Get
        End Property


        ''' <summary>
        ''' Loaded from the TaxableTaxCodeId column as text and parsed to an integer, so a missing
        ''' or non-numeric value arrives as 0. On save it is written under the TAXABLE_TAX_CODE key,
        ''' but only when the field is dirty.
        ''' </summary>
        Private Shared ReadOnly _TaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxableTaxCode)
        <Validation.Required()>
        Public Property TaxableTaxCode() As Integer
            Get
                Return GetProperty(_TaxableTaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxableTaxCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Handled like TaxableTaxCode: parsed from NonTaxableTaxCodeId on fetch, and written under
        ''' NON_TAXABLE_TAX_CODE only when changed.
        ''' </summary>
        Private Shared ReadOnly _NonTaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NonTaxableTaxCode)
        <Validation.Required()>
        Public Property NonTaxableTaxCode() As Integer
            Get
                Return GetProperty(_NonTaxableTaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_NonTaxableTaxCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Parsed from ExportTaxCodeId on fetch, and written under EXPORT_TAX_CODE only when
        ''' changed.
        ''' </summary>
        Private Shared ReadOnly _ExportTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ExportTaxCode)
        <Validation.Required()>
        Public Property ExportTaxCode() As Integer
            Get
                Return GetProperty(_ExportTaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ExportTaxCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This level drives ForceProject. While it is None, CanWriteProperty refuses writes to
        ''' ForceProject and ValidateProjectLevel clears it. The shared ProjectsAreLicensed rule is
        ''' also attached to this property. On fetch it comes from an integer column and is
        ''' converted to the enum with LoadPropertyConvert.
        ''' </summary>
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)
        Public Property ProjectLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_ProjectLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_ProjectLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only writable while ProjectLevel is not None. It is saved under FORCE_PROJECT on every
        ''' update, even when unchanged, because its SaveDefault call passes ForceSave.
        ''' </summary>
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceProject)
        Public Property ForceProject() As Boolean
            Get
                Return GetProperty(_ForceProjectProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as ProjectLevel. When this is None, ForceAnalysisCode becomes read-only and
        ''' is reset to False by ValidateAnalysisLevel.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)
        Public Property AnalysisCodeLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_AnalysisCodeLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_AnalysisCodeLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only while AnalysisCodeLevel is not None. It is always written under
        ''' FORCE_ANALYSIS on save.
        ''' </summary>
        Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)
        Public Property ForceAnalysisCode() As Boolean
            Get
                Return GetProperty(_ForceAnalysisCodeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceAnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When set to None, ForceSalesRep becomes read-only and ValidateSalesRepLevel clears it.
        ''' </summary>
        Private Shared ReadOnly _SalesRepLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.SalesRepLevel)
        Public Property SalesRepLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_SalesRepLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_SalesRepLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only while SalesRepLevel is not None. It is always written under
        ''' FORCE_SALES_REP on save.
        ''' </summary>
        Private Shared ReadOnly _ForceSalesRepProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceSalesRep)
        Public Property ForceSalesRep() As Boolean
            Get
                Return GetProperty(_ForceSalesRepProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceSalesRepProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Journal levels accept None and line-level values but not ByHeader:
        ''' ValidateJournalProjectLevel rejects ByHeader with a broken rule. ProjectsAreLicensed is
        ''' attached here as well.
        ''' </summary>
        Private Shared ReadOnly _JournalProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.JournalProjectLevel)
        Public Property JournalProjectLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_JournalProjectLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_JournalProjectLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only while JournalProjectLevel is None, and cleared by ValidateJournalProjectLevel
        ''' in that case. It is always written under FORCE_JOURNAL_PROJECT.
        ''' </summary>
        Private Shared ReadOnly _ForceJournalProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalProject)
        Public Property ForceJournalProject() As Boolean
            Get
                Return GetProperty(_ForceJournalProjectProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceJournalProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ByHeader is rejected by ValidateJournalAnalysisLevel. None makes
        ''' ForceJournalAnalysisCode read-only and clears it.
        ''' </summary>
        Private Shared ReadOnly _JournalAnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.JournalAnalysisCodeLevel)
        Public Property JournalAnalysisCodeLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_JournalAnalysisCodeLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_JournalAnalysisCodeLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only while JournalAnalysisCodeLevel is None. It is always written under
        ''' FORCE_JOURNAL_ANALYSIS.
        ''' </summary>
        Private Shared ReadOnly _ForceJournalAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalAnalysisCode)
        Public Property ForceJournalAnalysisCode() As Boolean
            Get
                Return GetProperty(_ForceJournalAnalysisCodeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceJournalAnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ByHeader is rejected by ValidateJournalSalesRepLevel. None makes ForceJournalSalesRep
        ''' read-only and clears it.
        ''' </summary>
        Private Shared ReadOnly _JournalSalesRepLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.JournalSalesRepLevel)
        Public Property JournalSalesRepLevel() As TransactionLevelMethod
            Get
                Return GetProperty(_JournalSalesRepLevelProperty)
            End Get
            Set(ByVal value As TransactionLevelMethod)
                SetProperty(_JournalSalesRepLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only while JournalSalesRepLevel is None. It is always written under
        ''' FORCE_JOURNAL_SALES_REP.
        ''' </summary>
        Private Shared ReadOnly _ForceJournalSalesRepProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalSalesRep)
        Public Property ForceJournalSalesRep() As Boolean
            Get
                Return GetProperty(_ForceJournalSalesRepProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ForceJournalSalesRepProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded on fetch under the literal key "TransactionalPeriodicBill", not a type name. It
        ''' checks the same [dr].[PeriodicBill] table and PeriodicBillNumber column as
        ''' PeriodicBillNumber, so both settings number against one column.
        ''' </summary>
        Private Shared ReadOnly _TransactionalPeriodicBillNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.TransactionalPeriodicBillNumber)
        Public Property TransactionalPeriodicBillNumber As TransactionAutoNumber
            Get
                Return GetProperty(_TransactionalPeriodicBillNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_TransactionalPeriodicBillNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Like the other numbering settings, it is built during fetch from a type name, a table
        ''' and a number column. It is not one of the keys written through SaveDefault.
        ''' </summary>
        Private Shared ReadOnly _SalesTemplateNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.SalesTemplateNumber)
        Public Property SalesTemplateNumber As TransactionAutoNumber
            Get
                Return GetProperty(_SalesTemplateNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_SalesTemplateNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _QuoteNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.QuoteNumber)
        Public Property QuoteNumber As TransactionAutoNumber
            Get
                Return GetProperty(_QuoteNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_QuoteNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OrderNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.OrderNumber)
        Public Property OrderNumber As TransactionAutoNumber
            Get
                Return GetProperty(_OrderNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_OrderNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PickNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.PickNumber)
        Public Property PickNumber As TransactionAutoNumber
            Get
                Return GetProperty(_PickNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_PickNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DeliveryNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.DeliveryNumber)
        Public Property DeliveryNumber As TransactionAutoNumber
            Get
                Return GetProperty(_DeliveryNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_DeliveryNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ReturnNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.ReturnNumber)
        Public Property ReturnNumber As TransactionAutoNumber
            Get
                Return GetProperty(_ReturnNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_ReturnNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _InvoiceNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.InvoiceNumber)
        Public Property InvoiceNumber As TransactionAutoNumber
            Get
                Return GetProperty(_InvoiceNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_InvoiceNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CreditNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.CreditNumber)
        Public Property CreditNumber As TransactionAutoNumber
            Get
                Return GetProperty(_CreditNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_CreditNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _JournalNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.JournalNumber)
        Public Property JournalNumber As TransactionAutoNumber
            Get
                Return GetProperty(_JournalNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_JournalNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Uses the PeriodicBill transaction type name with [dr].[PeriodicBill].PeriodicBillNumber.
        ''' It shares that table and column with TransactionalPeriodicBillNumber but has a different
        ''' key.
        ''' </summary>
        Private Shared ReadOnly _PeriodicBillNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.PeriodicBillNumber)
        Public Property PeriodicBillNumber As TransactionAutoNumber
            Get
                Return GetProperty(_PeriodicBillNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_PeriodicBillNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Keyed by the FinanceChargeWizard type name, but it points at
        ''' [dr].[SalesInvoice].SalesInvoiceNumber, the same table and column that InvoiceNumber
        ''' uses.
        ''' </summary>
        Private Shared ReadOnly _FinanceChargeNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.FinanceChargeNumber)
        Public Property FinanceChargeNumber As TransactionAutoNumber
            Get
                Return GetProperty(_FinanceChargeNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_FinanceChargeNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other numbering settings, this one points at the CustomerOffsetAllocationId
        ''' column rather than a column named Number.
        ''' </summary>
        Private Shared ReadOnly _CustomerOffsetAllocationNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.CustomerOffsetAllocationNumber)
        Public Property CustomerOffsetAllocationNumber As TransactionAutoNumber
            Get
                Return GetProperty(_CustomerOffsetAllocationNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_CustomerOffsetAllocationNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)
        Public Property ShowAutoPostingScreen() As Boolean
            Get
                Return GetProperty(_ShowAutoPostingScreenProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowAutoPostingScreenProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Parsed from the TradingTerm column, so unparseable text loads as 0. Written under
        ''' TRADING_TERM when dirty.
        ''' </summary>
        Private Shared ReadOnly _TradingTermProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TradingTerm)
        Public Property TradingTerm() As Integer
            Get
                Return GetProperty(_TradingTermProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TradingTermProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Carries a PositiveRange attribute with an upper bound of 100. It is parsed as Decimal on
        ''' fetch, so an unparseable value loads as 0.
        ''' </summary>
        Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)
        <Validation.PositiveRange(100.0)>
        Public Property PromptPaymentDiscount() As Decimal
            Get
                Return GetProperty(_PromptPaymentDiscountProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_PromptPaymentDiscountProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Limited to 50 characters by the StringLength attribute. It is loaded as raw text from
        ''' PromptPaymentText with no parsing.
        ''' </summary>
        Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)
        <Validation.StringLength(50)>
        Public Property PromptPaymentText() As String
            Get
                Return GetProperty(_PromptPaymentTextProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PromptPaymentTextProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Same PositiveRange bound of 100 as PromptPaymentDiscount. Written under INTEREST_RATE
        ''' when dirty.
        ''' </summary>
        Private Shared ReadOnly _InterestRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InterestRate)
        <Validation.PositiveRange(100.0)>
        Public Property InterestRate() As Decimal
            Get
                Return GetProperty(_InterestRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_InterestRateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PriceScaleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScale)
        Public Property PriceScale() As Integer
            Get
                Return GetProperty(_PriceScaleProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PriceScaleProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When this method is None, CanWriteProperty makes the rate and both thresholds read-only.
        ''' Their stored values are kept, just not editable.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of WithholdingAmountWithheldMethod) = RegisterProperty(Of WithholdingAmountWithheldMethod)(Function(c) c.WithholdingAmountWithheldMethod)
        Public Property WithholdingAmountWithheldMethod() As WithholdingAmountWithheldMethod
            Get
                Return GetProperty(_WithholdingAmountWithheldMethodProperty)
            End Get
            Set(ByVal value As WithholdingAmountWithheldMethod)
                SetProperty(_WithholdingAmountWithheldMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Bounded by PositiveRange(100.0), and editable only while WithholdingAmountWithheldMethod
        ''' is not None.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldRate)
        <Validation.PositiveRange(100.0)>
        Public Property WithholdingAmountWithheldRate() As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WithholdingAmountWithheldRateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Min threshold. ThresholdInRange only runs on the maximum's property, so the dependency
        ''' added in AddBusinessRules re-checks the maximum whenever this value changes.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)
        <Validation.PositiveRange()>
        Public Property WithholdingAmountWithheldMinimumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WithholdingAmountWithheldMinimumThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A value of 0 is exempt from the check against the minimum in ThresholdInRange. For
        ''' example, with a minimum of 500, a maximum of 0 passes and a maximum of 200 fails.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)
        <Validation.PositiveRange()>
        Public Property WithholdingAmountWithheldMaximumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WithholdingAmountWithheldMaximumThresholdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AcceptableMinimumSalesMarginWarningProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AcceptableMinimumSalesMarginWarning)
        <Validation.PositiveRange()>
        Public Property AcceptableMinimumSalesMarginWarning() As Decimal
            Get
                Return GetProperty(_AcceptableMinimumSalesMarginWarningProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_AcceptableMinimumSalesMarginWarningProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AcceptableMinimumSalesMarkupWarningProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AcceptableMinimumSalesMarkupWarning)
        <Validation.PositiveRange()>
        Public Property AcceptableMinimumSalesMarkupWarning() As Decimal
            Get
                Return GetProperty(_AcceptableMinimumSalesMarkupWarningProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_AcceptableMinimumSalesMarkupWarningProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded lazily: the first read calls PayProcessDefaultAccountList.GetList and stores the
        ''' result in the field manager, and later reads return that stored list. Because it is a
        ''' managed field, it takes part in FieldManager.UpdateChildren during DataPortal_Update
        ''' once it has been loaded.
        ''' </summary>
        Private Shared ReadOnly _PayProcessDefaultsProperty As PropertyInfo(Of PayProcessDefaultAccountList) = RegisterProperty(Of PayProcessDefaultAccountList)(Function(c) c.PayProcessDefaults)
        Public ReadOnly Property PayProcessDefaults() As PayProcessDefaultAccountList
            Get
                If Not FieldManager.FieldExists(_PayProcessDefaultsProperty) Then
                    LoadProperty(_PayProcessDefaultsProperty, PayProcessDefaultAccountList.GetList)
                End If
                Return GetProperty(_PayProcessDefaultsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReceiptNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.ReceiptNumber)
        Public Property ReceiptNumber As TransactionAutoNumber
            Get
                Return GetProperty(_ReceiptNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_ReceiptNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Written under STOCK_ALLOCATION_ON_ORDERS on every save, because its SaveDefault call
        ''' passes ForceSave.
        ''' </summary>
        Private Shared ReadOnly _StockAllocationOnOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StockAllocationOnOrders)
        Public Property StockAllocationOnOrders As Boolean
            Get
                Return GetProperty(_StockAllocationOnOrdersProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_StockAllocationOnOrdersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only with both the sales orders and inventory ledger maintenance module rights.
        ''' Fetch ANDs the stored value with those same rights, so a stored True loads as False when
        ''' either right is missing.
        ''' </summary>
        Private Shared ReadOnly _UsePickingSlipsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UsePickingSlips)
        Public Property UsePickingSlips As Boolean
            Get
                Return GetProperty(_UsePickingSlipsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UsePickingSlipsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Points at the Code column of [dr].[Customer] rather than a Number column.
        ''' </summary>
        Private Shared ReadOnly _CustomerNumberProperty As PropertyInfo(Of TransactionAutoNumber) = RegisterProperty(Of TransactionAutoNumber)(Function(c) c.CustomerNumber)
        Public Property CustomerNumber As TransactionAutoNumber
            Get
                Return GetProperty(_CustomerNumberProperty)
            End Get
            Set(value As TransactionAutoNumber)
                SetProperty(_CustomerNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writes need the sales orders, purchase orders and inventory ledger maintenance rights.
        ''' Turning it on makes ValidateBackToBackOrdering require purchase-order auto numbering.
        ''' While it is False, every other BackToBackOrdering option is read-only.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrdering)
        Public Property BackToBackOrdering As Boolean
            Get
                Return GetProperty(_BackToBackOrderingProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_BackToBackOrderingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' While this and BackToBackOrdering are both True, ProduceDocuments and OverRidePreview
        ''' are read-only. ValidateBackToBackOrderingSaveOrders loads both of them as False.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingSaveOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingSaveOrders)
        Public Property BackToBackOrderingSaveOrders As Boolean
            Get
                Return GetProperty(_BackToBackOrderingSaveOrdersProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_BackToBackOrderingSaveOrdersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds an analysis code id, where 0 means none was chosen. ValidateBackToBackAnalysisCode
        ''' accepts 0 only when creditor defaults have no analysis code level.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingAnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BackToBackOrderingAnalysisCode)
        Public Property BackToBackOrderingAnalysisCode As Integer
            Get
                Return GetProperty(_BackToBackOrderingAnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_BackToBackOrderingAnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds a project id, where 0 means none was chosen. ValidateBackToBackProject accepts 0
        ''' only when creditor defaults have no project level.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BackToBackOrderingProject)
        Public Property BackToBackOrderingProject As Integer
            Get
                Return GetProperty(_BackToBackOrderingProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_BackToBackOrderingProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When False, OverRidePreview is made read-only, and
        ''' ValidateBackToBackOrderingProduceDocuments loads it as False.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingProduceDocumentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingProduceDocuments)
        Public Property BackToBackOrderingProduceDocuments As Boolean
            Get
                Return GetProperty(_BackToBackOrderingProduceDocumentsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_BackToBackOrderingProduceDocumentsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only when BackToBackOrdering and ProduceDocuments are True and SaveOrders is
        ''' False.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingOverRidePreviewProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingOverRidePreview)
        Public Property BackToBackOrderingOverRidePreview As Boolean
            Get
                Return GetProperty(_BackToBackOrderingOverRidePreviewProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_BackToBackOrderingOverRidePreviewProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Controls whether ReminderUsers is checked and writable. A dependency from this property
        ''' re-runs the ReminderUsers rule whenever it changes.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingCreateRemindersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingCreateReminders)
        Public Property BackToBackOrderingCreateReminders As Boolean
            Get
                Return GetProperty(_BackToBackOrderingCreateRemindersProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_BackToBackOrderingCreateRemindersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Held as a comma-separated list of integer ids. ValidateBackToBackReminderUsers requires
        ''' at least one entry and at most 10.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingReminderUsersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BackToBackOrderingReminderUsers)
        Public Property BackToBackOrderingReminderUsers As String
            Get
                Return GetProperty(_BackToBackOrderingReminderUsersProperty)
            End Get
            Set(value As String)
                SetProperty(_BackToBackOrderingReminderUsersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BackToBackOrderingUseAltLocationProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingUseAltLocation)
        Public Property BackToBackOrderingUseAltLocation As Boolean
            Get
                Return GetProperty(_BackToBackOrderingUseAltLocationProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_BackToBackOrderingUseAltLocationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Written under ALWAYS_USE_SPECIAL_PRICES on every save, because its SaveDefault call
        ''' passes ForceSave.
        ''' </summary>
        Private Shared ReadOnly _AlwaysUseSpecialPricesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AlwaysUseSpecialPrices)
        Public Property AlwaysUseSpecialPrices As Boolean
            Get
                Return GetProperty(_AlwaysUseSpecialPricesProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AlwaysUseSpecialPricesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _WarnOnTradingTermsExceededProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.WarnOnTradingTermsExceeded)
        Public Property WarnOnTradingTermsExceeded As Boolean
            Get
                Return GetProperty(_WarnOnTradingTermsExceededProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_WarnOnTradingTermsExceededProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _WarnOnCreditLimitExceededProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.WarnOnCreditLimitExceeded)
        Public Property WarnOnCreditLimitExceeded As Boolean
            Get
                Return GetProperty(_WarnOnCreditLimitExceededProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_WarnOnCreditLimitExceededProperty, value)
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Get a setting
        ''' </summary>
        ''' <param name="Key"></param>
        ''' <remarks></remarks>
        Public Shared Function GetSetting(Of T)(ByVal Key As String) As T

            ' Only the key is sent as a SQL parameter; the column and table names are fixed
            ' literals formatted into the text. The single OptionValue cell is returned as T by
            ' ScalarCommand.Execute.
            Return ScalarCommand.Execute(Of T)(String.Format("SELECT {0} FROM {1} WHERE {2} = @OptionKey", "OptionValue", "[dr].[Defaults]", "OptionKey"),
                New Dictionary(Of String, Object) From {
                    {"@OptionKey", Key}
                }
            )

        End Function

        ''' <summary>
        ''' Convenience overload that returns the raw option value as a String.
        ''' </summary>
        Public Shared Function GetSetting(ByVal Key As String) As String

            Return GetSetting(Of String)(Key)

        End Function

        ''' <summary>
        ''' Answers whether a property may be edited at this moment. Each check returns False on its
        ''' first match, and only when none match does the base class decide. These guards also
        ''' block SetProperty, which is why the validation rules use BypassPropertyChecks to clear
        ''' flags that are read-only.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' Each Force flag is locked while its matching level is None. For example, with
            ' SalesRepLevel = None, a write to ForceSalesRep is refused here.
            If propertyName = _ForceProjectProperty.Name AndAlso ProjectLevel = TransactionLevelMethod.None Then Return False
            If propertyName = _ForceAnalysisCodeProperty.Name AndAlso AnalysisCodeLevel = TransactionLevelMethod.None Then Return False
            If propertyName = _ForceSalesRepProperty.Name AndAlso SalesRepLevel = TransactionLevelMethod.None Then Return False
            If propertyName = _ForceJournalProjectProperty.Name AndAlso JournalProjectLevel = TransactionLevelMethod.None Then Return False
            If propertyName = _ForceJournalAnalysisCodeProperty.Name AndAlso JournalAnalysisCodeLevel = TransactionLevelMethod.None Then Return False
            If propertyName = _ForceJournalSalesRepProperty.Name AndAlso JournalSalesRepLevel = TransactionLevelMethod.None Then Return False

            ' With no withholding method, the rate and both thresholds are locked. Any other
            ' property falls through to the later checks.
            If WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.None Then
                If propertyName.Equals(_WithholdingAmountWithheldRateProperty.Name) OrElse propertyName.Equals(_WithholdingAmountWithheldMinimumThresholdProperty.Name) OrElse propertyName.Equals(_WithholdingAmountWithheldMaximumThresholdProperty.Name) Then Return False
            End If

            ' Only the master BackToBackOrdering switch is license-gated. All three module rights
            ' are needed, and losing any one of them locks it.
            If propertyName = _BackToBackOrderingProperty.Name AndAlso (
                Not Licensing.LicenseRights.ModuleRights.HasSalesOrders OrElse
                Not Licensing.LicenseRights.ModuleRights.HasPurchaseOrders OrElse
                Not Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance) Then Return False
            ' With back-to-back ordering off, all eight of its dependent options are locked, so
            ' the user cannot edit settings that would have no effect.
            If BackToBackOrdering = False Then
                If propertyName = _BackToBackOrderingAnalysisCodeProperty.Name OrElse
                    propertyName = _BackToBackOrderingOverRidePreviewProperty.Name OrElse
                    propertyName = _BackToBackOrderingProduceDocumentsProperty.Name OrElse
                    propertyName = _BackToBackOrderingProjectProperty.Name OrElse
                    propertyName = _BackToBackOrderingReminderUsersProperty.Name OrElse
                    propertyName = _BackToBackOrderingSaveOrdersProperty.Name OrElse
                    propertyName = _BackToBackOrderingCreateRemindersProperty.Name OrElse
                    propertyName = _BackToBackOrderingUseAltLocationProperty.Name Then Return False
            End If
            ' Saving orders directly excludes producing documents and the preview override. The
            ' matching rule also loads both of them as False.
            If BackToBackOrdering = True AndAlso BackToBackOrderingSaveOrders = True Then
                If propertyName = _BackToBackOrderingProduceDocumentsProperty.Name OrElse
                    propertyName = _BackToBackOrderingOverRidePreviewProperty.Name Then Return False
            End If
            ' This check does not test BackToBackOrdering, so OverRidePreview is locked whenever
            ' ProduceDocuments is False, whatever the state of the master switch.
            If Not BackToBackOrderingProduceDocuments AndAlso propertyName = _BackToBackOrderingOverRidePreviewProperty.Name Then Return False
            ' When BackToBackOrdering is False, the check at the top of this group has already
            ' locked ReminderUsers. This line adds the lock for the case where reminders are off.
            If BackToBackOrdering AndAlso Not BackToBackOrderingCreateReminders AndAlso propertyName = _BackToBackOrderingReminderUsersProperty.Name Then Return False
            ' Picking slips need the sales orders and inventory ledger maintenance rights; fetch
            ' applies the same rights when it loads the value.
            If propertyName = _UsePickingSlipsProperty.Name AndAlso (
                Not Licensing.LicenseRights.ModuleRights.HasSalesOrders OrElse
                Not Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance) Then Return False

            ' Reached only when no setting-specific guard applied, so the usual authorization
            ' rules still decide the remaining cases.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Attaches the custom rules to their properties and declares dependencies so that related
        ''' rules re-run when a controlling property changes. Several of these rules also change
        ''' other properties as a side effect.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            ' Base rules run first, so the attributes such as Required, PositiveRange and
            ' StringLength stay in force alongside the rules added below.
            MyBase.AddBusinessRules()

            ' Both project level properties also get the shared licence rule, in addition to their
            ' own level rules.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ProjectsAreLicensed, _ProjectLevelProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ProjectsAreLicensed, _JournalProjectLevelProperty)
            ' Registered on the maximum threshold only. The dependency declared below brings
            ' changes to the minimum back to this rule.
            ValidationRules.AddRule(Of Defaults)(AddressOf ThresholdInRange, _WithholdingAmountWithheldMaximumThresholdProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateProjectLevel, _ProjectLevelProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateSalesRepLevel, _SalesRepLevelProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateAnalysisLevel, _AnalysisCodeLevelProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateJournalProjectLevel, _JournalProjectLevelProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateJournalSalesRepLevel, _JournalSalesRepLevelProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateJournalAnalysisLevel, _JournalAnalysisCodeLevelProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateBackToBackOrdering, _BackToBackOrderingProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateBackToBackOrderingSaveOrders, _BackToBackOrderingSaveOrdersProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateBackToBackOrderingProduceDocuments, _BackToBackOrderingProduceDocumentsProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateBackToBackAnalysisCode, _BackToBackOrderingAnalysisCodeProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateBackToBackProject, _BackToBackOrderingProjectProperty)
            ValidationRules.AddRule(Of Defaults)(AddressOf ValidateBackToBackReminderUsers, _BackToBackOrderingReminderUsersProperty)

            ' A change to the minimum threshold re-runs the maximum's rules, so a minimum raised
            ' above an existing maximum is reported.
            ValidationRules.AddDependentProperty(_WithholdingAmountWithheldMinimumThresholdProperty, _WithholdingAmountWithheldMaximumThresholdProperty)
            ' Turning BackToBackOrdering on or off re-checks the analysis code and project, which
            ' are required only while it is on.
            ValidationRules.AddDependentProperty(_BackToBackOrderingProperty, _BackToBackOrderingAnalysisCodeProperty)
            ValidationRules.AddDependentProperty(_BackToBackOrderingProperty, _BackToBackOrderingProjectProperty)
            ' Changing CreateReminders re-checks ReminderUsers, so switching reminders on with no
            ' users selected is reported.
            ValidationRules.AddDependentProperty(_BackToBackOrderingCreateRemindersProperty, _BackToBackOrderingReminderUsersProperty)
        End Sub

        ''' <summary>
        ''' Passes when back-to-back ordering is off. When it is on, it asks TransactionAutoNumber
        ''' whether the PurchaseOrder type in the creditors module uses an auto generator and fails
        ''' with a message if it does not.
        ''' </summary>
        Private Shared Function ValidateBackToBackOrdering(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.BackToBackOrdering = False Then Return True
            If Not TransactionAutoNumber.UseAutoGenerator(GetType(Creditors.Transaction.PurchaseOrder)) Then
                e.Description = "For Back to Back Ordering - Purchase Orders must be set to auto numbering in creditor defaults."
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Never fails. It is used for its side effect: when SaveOrders is on, it loads
        ''' ProduceDocuments and OverRidePreview as False.
        ''' </summary>
        Private Shared Function ValidateBackToBackOrderingSaveOrders(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.BackToBackOrdering = False Then Return True
            If target.BackToBackOrderingSaveOrders = True Then
                ' LoadProperty is used rather than SetProperty, which would be refused here,
                ' because CanWriteProperty locks both properties while SaveOrders is on.
                target.LoadProperty(_BackToBackOrderingProduceDocumentsProperty, False)
                target.LoadProperty(_BackToBackOrderingOverRidePreviewProperty, False)
            End If
            Return True

        End Function

        ''' <summary>
        ''' Never fails. When ProduceDocuments is off, it loads OverRidePreview as False, matching
        ''' the lock in CanWriteProperty.
        ''' </summary>
        Private Shared Function ValidateBackToBackOrderingProduceDocuments(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.BackToBackOrdering = False Then Return True
            If target.BackToBackOrderingProduceDocuments = False Then target.LoadProperty(_BackToBackOrderingOverRidePreviewProperty, False)
            Return True

        End Function

        ''' <summary>
        ''' Passes when back-to-back ordering is off. Otherwise an analysis code of 0 is accepted
        ''' only when the creditor defaults' AnalysisCodeLevel is None. A non-zero code must refer
        ''' to an analysis code whose SupplierActive flag is set.
        ''' </summary>
        Private Shared Function ValidateBackToBackAnalysisCode(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.BackToBackOrdering = False Then Return True
            ' Worked case: with code 0 and the creditor AnalysisCodeLevel set to None, this
            ' returns True. The same 0 with any other creditor level falls through to the next
            ' check and fails.
            If target.BackToBackOrderingAnalysisCode = 0 AndAlso DefaultManager.GetManager().CR.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.None Then
                Return True
            End If
            ' OrElse short-circuits, so the lookup runs only for a non-zero code, and code 0 never
            ' reaches GetObject.
            If target.BackToBackOrderingAnalysisCode = 0 OrElse AnalysisCodeDetailInfo.GetObject(target.BackToBackOrderingAnalysisCode).SupplierActive = False Then
                e.Description = "Requires a valid analysis code marked active for suppliers."
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Same shape as the analysis code rule. A project of 0 is accepted only when the creditor
        ''' defaults' ProjectLevel is None; otherwise the project must exist and be Active.
        ''' </summary>
        Private Shared Function ValidateBackToBackProject(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.BackToBackOrdering = False Then Return True
            If target.BackToBackOrderingProject = 0 AndAlso DefaultManager.GetManager().CR.ProjectLevel = Enumerations.TransactionLevelMethod.None Then
                Return True
            End If
            ' For example, project 0 with a creditor ProjectLevel other than None fails without a
            ' lookup. A non-zero id fails when its project's Active flag is False.
            If target.BackToBackOrderingProject = 0 OrElse GeneralLedger.ProjectDetailInfo.GetObject(target.BackToBackOrderingProject).Active = False Then
                e.Description = "Requires a valid project that is active."
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Runs only while both BackToBackOrdering and CreateReminders are on. It requires a
        ''' non-empty list and at most 10 comma-separated entries.
        ''' </summary>
        Private Shared Function ValidateBackToBackReminderUsers(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.BackToBackOrdering = False OrElse target.BackToBackOrderingCreateReminders = False Then Return True
            If String.IsNullOrEmpty(target.BackToBackOrderingReminderUsers) Then
                e.Description = "Please select at least one user."
                Return False
            Else
                ' Each entry is passed to Convert.ToInt32 before counting, so a non-numeric entry
                ' throws a FormatException from inside validation. For example, "4,9,15" counts 3
                ' and passes, while 11 ids fail.
                If target.BackToBackOrderingReminderUsers.Split(Char.Parse(",")).ToList().ConvertAll(Function(obj As String)
                                                                                                        Return Convert.ToInt32(obj)
                                                                                                    End Function).Count > 10 Then
                    e.Description = "Please select all users or a maximum of 10 individual users."
                    Return False
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Rejects ByHeader for the journal. For None it also clears ForceJournalProject, and any
        ''' other level passes unchanged.
        ''' </summary>
        Private Shared Function ValidateJournalProjectLevel(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.JournalProjectLevel = TransactionLevelMethod.ByHeader Then
                e.Description = "Customer journal cannot have project level by header"
                Return False
            Else
                If target.JournalProjectLevel = TransactionLevelMethod.None Then
                    ' Needed because CanWriteProperty locks ForceJournalProject once the level is
                    ' None. Without the bypass, this reset would be refused.
                    Using target.BypassPropertyChecks
                        target.ForceJournalProject = False
                    End Using
                End If
                Return True
            End If

        End Function

        ''' <summary>
        ''' Same logic as ValidateJournalProjectLevel, applied to the analysis code level and
        ''' ForceJournalAnalysisCode.
        ''' </summary>
        Private Shared Function ValidateJournalAnalysisLevel(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.JournalAnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                e.Description = "Customer journal cannot have analysis code level by header"
                Return False
            Else
                If target.JournalAnalysisCodeLevel = TransactionLevelMethod.None Then
                    Using target.BypassPropertyChecks
                        target.ForceJournalAnalysisCode = False
                    End Using
                End If
                Return True
            End If

        End Function

        ''' <summary>
        ''' Same logic as the other journal level rules, applied to the sales rep level and
        ''' ForceJournalSalesRep.
        ''' </summary>
        Private Shared Function ValidateJournalSalesRepLevel(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.JournalSalesRepLevel = TransactionLevelMethod.ByHeader Then
                e.Description = "Customer journal cannot have sales representative level by header"
                Return False
            Else
                If target.JournalSalesRepLevel = TransactionLevelMethod.None Then
                    Using target.BypassPropertyChecks
                        target.ForceJournalSalesRep = False
                    End Using
                End If
                Return True
            End If

        End Function

        ''' <summary>
        ''' Never fails. Setting the level to None clears ForceProject under BypassPropertyChecks,
        ''' because that flag is already read-only at that point.
        ''' </summary>
        Private Shared Function ValidateProjectLevel(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.ProjectLevel = TransactionLevelMethod.None Then
                Using target.BypassPropertyChecks
                    target.ForceProject = False
                End Using
            End If
            Return True

        End Function

        ''' <summary>
        ''' Clears ForceAnalysisCode when the level is None, and otherwise leaves it alone.
        ''' </summary>
        Private Shared Function ValidateAnalysisLevel(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.AnalysisCodeLevel = TransactionLevelMethod.None Then
                Using target.BypassPropertyChecks
                    target.ForceAnalysisCode = False
                End Using
            End If
            Return True

        End Function

        ''' <summary>
        ''' Clears ForceSalesRep when the level is None, and otherwise leaves it alone.
        ''' </summary>
        Private Shared Function ValidateSalesRepLevel(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

            If target.SalesRepLevel = TransactionLevelMethod.None Then
                Using target.BypassPropertyChecks
                    target.ForceSalesRep = False
                End Using
            End If
            Return True

        End Function


        ''' <summary>
        ''' Fails only when checking the maximum's property, the maximum is non-zero, and it is
        ''' below the minimum. For example, min 100 and max 100 passes, while min 100 and max 99.99
        ''' fails.
        ''' </summary>
        Private Shared Function ThresholdInRange(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean
            If e.PropertyName.Equals(_WithholdingAmountWithheldMaximumThresholdProperty.Name) AndAlso target.WithholdingAmountWithheldMaximumThreshold <> 0 AndAlso target.WithholdingAmountWithheldMaximumThreshold < target.WithholdingAmountWithheldMinimumThreshold Then
                e.Description = "Withholding amount withheld maximum threshhold cannot be less than its minimum threshhold"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Either edit or access permission is enough to fetch. The exception text always says
        ''' "Edit", even for a user who has neither.
        ''' </summary>
        Public Shared Function GetObject() As Defaults
            If Not CanEdit() AndAlso Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))
            End If
            Return DataPortal.Fetch(Of Defaults)()
        End Function

        ''' <summary>
        ''' The settings row is expected to exist already, so creating a new instance is refused.
        ''' The only entry point is GetObject.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            Throw New NotImplementedException("Cannot create this object")
        End Sub

        ''' <summary>
        ''' Reads the single row of [dr].[DefaultsExpanded] and loads every field with LoadProperty,
        ''' so the object starts out clean, not dirty. The auto-number settings are then built one
        ''' by one.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' SELECT * with no filter: only the first row read is used.
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[dr].[DefaultsExpanded]")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' An empty view means the settings were never set up. It throws instead of
                        ' returning default values.
                        If dr.Read = False Then
                            Throw New Exception.DoesNotExistException(Me.GetType())
                        End If
                        ' One temporary variable is reused for all integer columns. TryParse sets
                        ' it to 0 when parsing fails, so a bad value loads as 0, not the previous
                        ' column's value.
                        Dim tempInt As Integer
                        Integer.TryParse(dr.GetString("TaxableTaxCodeId"), tempInt)
                        LoadProperty(_TaxableTaxCodeProperty, tempInt)
                        Integer.TryParse(dr.GetString("NonTaxableTaxCodeId"), tempInt)
                        LoadProperty(_NonTaxableTaxCodeProperty, tempInt)
                        Integer.TryParse(dr.GetString("ExportTaxCodeId"), tempInt)
                        LoadProperty(_ExportTaxCodeProperty, tempInt)
                        Integer.TryParse(dr.GetString("ProjectLevel"), tempInt)
                        ' Enum levels are stored as integers and converted here. An unparseable
                        ' level loads as 0 and is converted from that.
                        LoadPropertyConvert(_ProjectLevelProperty, tempInt)
                        ' Boolean columns are parsed from text. Any text other than "True" or
                        ' "False" (case-insensitive) leaves the value False. SaveDefault writes
                        ' booleans in the same text form.
                        Dim tempBool As Boolean
                        Boolean.TryParse(dr.GetString("ForceProject"), tempBool)
                        LoadProperty(_ForceProjectProperty, tempBool)
                        Integer.TryParse(dr.GetString("AnalysisCodeLevel"), tempInt)
                        LoadPropertyConvert(_AnalysisCodeLevelProperty, tempInt)
                        Boolean.TryParse(dr.GetString("ForceAnalysisCode"), tempBool)
                        LoadProperty(_ForceAnalysisCodeProperty, tempBool)
                        Integer.TryParse(dr.GetString("SalesRepLevel"), tempInt)
                        LoadPropertyConvert(_SalesRepLevelProperty, tempInt)
                        Boolean.TryParse(dr.GetString("ForceSalesRep"), tempBool)
                        LoadProperty(_ForceSalesRepProperty, tempBool)
                        Integer.TryParse(dr.GetString("JournalProjectLevel"), tempInt)
                        LoadPropertyConvert(_JournalProjectLevelProperty, tempInt)
                        Boolean.TryParse(dr.GetString("ForceJournalProject"), tempBool)
                        LoadProperty(_ForceJournalProjectProperty, tempBool)
                        Integer.TryParse(dr.GetString("JournalAnalysisCodeLevel"), tempInt)
                        LoadPropertyConvert(_JournalAnalysisCodeLevelProperty, tempInt)
                        Boolean.TryParse(dr.GetString("ForceJournalAnalysisCode"), tempBool)
                        LoadProperty(_ForceJournalAnalysisCodeProperty, tempBool)
                        Integer.TryParse(dr.GetString("JournalSalesRepLevel"), tempInt)
                        LoadPropertyConvert(_JournalSalesRepLevelProperty, tempInt)
                        Boolean.TryParse(dr.GetString("ForceJournalSalesRep"), tempBool)
                        LoadProperty(_ForceJournalSalesRepProperty, tempBool)
                        Boolean.TryParse(dr.GetString("ShowAutoPostingScreen"), tempBool)
                        LoadProperty(_ShowAutoPostingScreenProperty, tempBool)
                        Integer.TryParse(dr.GetString("TradingTerm"), tempInt)
                        LoadProperty(_TradingTermProperty, tempInt)
                        ' Decimals are parsed using the current culture's number format. A failed
                        ' parse yields 0.
                        Dim tempDec As Decimal
                        Decimal.TryParse(dr.GetString("PromptPaymentDiscount"), tempDec)
                        LoadProperty(_PromptPaymentDiscountProperty, tempDec)
                        LoadProperty(_PromptPaymentTextProperty, dr.GetString("PromptPaymentText"))
                        Decimal.TryParse(dr.GetString("InterestRate"), tempDec)
                        LoadProperty(_InterestRateProperty, tempDec)
                        Integer.TryParse(dr.GetString("PriceScale"), tempInt)
                        LoadProperty(_PriceScaleProperty, tempInt)
                        Integer.TryParse(dr.GetString("WithholdingAmountWithheldMethod"), tempInt)
                        LoadPropertyConvert(_WithholdingAmountWithheldMethodProperty, tempInt)
                        Decimal.TryParse(dr.GetString("WithholdingAmountWithheldRate"), tempDec)
                        LoadProperty(_WithholdingAmountWithheldRateProperty, tempDec)
                        Decimal.TryParse(dr.GetString("WithholdingAmountWithheldMinimumThreshold"), tempDec)
                        LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, tempDec)
                        Decimal.TryParse(dr.GetString("WithholdingAmountWithheldMaximumThreshold"), tempDec)
                        LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, tempDec)
                        Decimal.TryParse(dr.GetString("AcceptableMinimumSalesMarginWarning"), tempDec)
                        LoadProperty(_AcceptableMinimumSalesMarginWarningProperty, tempDec)
                        Decimal.TryParse(dr.GetString("AcceptableMinimumSalesMarkupWarning"), tempDec)
                        LoadProperty(_AcceptableMinimumSalesMarkupWarningProperty, tempDec)
                        Boolean.TryParse(dr.GetString("StockAllocationOnOrders"), tempBool)
                        LoadProperty(_StockAllocationOnOrdersProperty, tempBool)

                        Boolean.TryParse(dr.GetString("BackToBackOrdering"), tempBool)
                        LoadProperty(_BackToBackOrderingProperty, tempBool)
                        Boolean.TryParse(dr.GetString("BackToBackOrderingSaveOrders"), tempBool)
                        LoadProperty(_BackToBackOrderingSaveOrdersProperty, tempBool)
                        Integer.TryParse(dr.GetString("BackToBackOrderingAnalysisCode"), tempInt)
                        LoadProperty(_BackToBackOrderingAnalysisCodeProperty, tempInt)
                        Integer.TryParse(dr.GetString("BackToBackOrderingProject"), tempInt)
                        LoadProperty(_BackToBackOrderingProjectProperty, tempInt)
                        Boolean.TryParse(dr.GetString("BackToBackOrderingProduceDocuments"), tempBool)
                        LoadProperty(_BackToBackOrderingProduceDocumentsProperty, tempBool)
                        Boolean.TryParse(dr.GetString("BackToBackOrderingOverRidePreview"), tempBool)
                        LoadProperty(_BackToBackOrderingOverRidePreviewProperty, tempBool)
                        Boolean.TryParse(dr.GetString("BackToBackOrderingCreateReminders"), tempBool)
                        LoadProperty(_BackToBackOrderingCreateRemindersProperty, tempBool)
                        Boolean.TryParse(dr.GetString("BackToBackOrderingUseAltLocation"), tempBool)
                        LoadProperty(_BackToBackOrderingUseAltLocationProperty, tempBool)
                        Boolean.TryParse(dr.GetString("AlwaysUseSpecialPrices"), tempBool)
                        LoadProperty(_AlwaysUseSpecialPricesProperty, tempBool)
                        Boolean.TryParse(dr.GetString("WarnOnCreditLimitExceeded"), tempBool)
                        LoadProperty(_WarnOnCreditLimitExceededProperty, tempBool)
                        Boolean.TryParse(dr.GetString("WarnOnTradingTermsExceeded"), tempBool)
                        LoadProperty(_WarnOnTradingTermsExceededProperty, tempBool)
                        Boolean.TryParse(dr.GetString("UsePickingSlips"), tempBool)
                        ' Licence rights are applied on load. A stored True without both module
                        ' rights becomes False, and it is saved as False if this field is later
                        ' made dirty.
                        LoadProperty(_UsePickingSlipsProperty, tempBool AndAlso Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance AndAlso Licensing.LicenseRights.ModuleRights.HasSalesOrders)

                        ' Loaded as raw text, so ValidateBackToBackReminderUsers sees exactly what
                        ' is stored.
                        LoadProperty(_BackToBackOrderingReminderUsersProperty, dr.GetString("BackToBackOrderingReminderUsers"))

                        ' Each auto-number setting is looked up from a key, a table and a column.
                        ' Most keys are the transaction type's class name, so renaming one of
                        ' those classes changes the key.
                        LoadProperty(_TransactionalPeriodicBillNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber("TransactionalPeriodicBill", "[dr].[PeriodicBill]", "PeriodicBillNumber"))
                        LoadProperty(_SalesTemplateNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(SalesTemplate).Name, "[dr].[SalesTemplate]", "SalesTemplateNumber"))
                        LoadProperty(_QuoteNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.SalesQuote).Name, "[dr].[SalesQuote]", "SalesQuoteNumber"))
                        LoadProperty(_OrderNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.SalesOrder).Name, "[dr].[SalesOrder]", "SalesOrderNumber"))
                        LoadProperty(_DeliveryNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.SalesDelivery).Name, "[dr].[SalesDelivery]", "SalesDeliveryNumber"))
                        LoadProperty(_ReturnNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.SalesReturn).Name, "[dr].[SalesReturn]", "SalesReturnNumber"))
                        LoadProperty(_InvoiceNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.SalesInvoice).Name, "[dr].[SalesInvoice]", "SalesInvoiceNumber"))
                        LoadProperty(_CreditNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.SalesCredit).Name, "[dr].[SalesCredit]", "SalesCreditNumber"))
                        LoadProperty(_JournalNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.CustomerJournal).Name, "[dr].[CustomerJournal]", "CustomerJournalNumber"))
                        LoadProperty(_PeriodicBillNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.PeriodicBill).Name, "[dr].[PeriodicBill]", "PeriodicBillNumber"))
                        ' The finance charge setting points at the invoice table and number
                        ' column, the same pair used for InvoiceNumber on the line above.
                        LoadProperty(_FinanceChargeNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.FinanceChargeWizard).Name, "[dr].[SalesInvoice]", "SalesInvoiceNumber"))
                        LoadProperty(_CustomerOffsetAllocationNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Debtors.Transaction.CustomerOffsetAllocation).Name, "[dr].[CustomerOffsetAllocation]", "CustomerOffsetAllocationId"))
                        LoadProperty(_ReceiptNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.Receipt).Name, "[dr].[Receipt]", "ReceiptNumber"))
                        LoadProperty(_PickNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Transaction.SalesPick).Name, "[dr].[SalesPick]", "SalesPickNumber"))
                        LoadProperty(_CustomerNumberProperty, TransactionAutoNumber.GetTransactionAutoNumber(GetType(Customer).Name, "[dr].[Customer]", "Code"))
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' All option merges, the child updates and the log entry share one TransactionScope, so a
        ''' failure at any step rolls back the whole save.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()

            ' One stored-procedure command is reused for every key. SaveDefault clears its
            ' parameters before each call.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeDefault]"

                    ' Each call merges one key/value pair. Keys without ForceSave are sent only if
                    ' their field is dirty.
                    SaveDefault(cmd, "TAXABLE_TAX_CODE", _TaxableTaxCodeProperty)
                    SaveDefault(cmd, "NON_TAXABLE_TAX_CODE", _NonTaxableTaxCodeProperty)
                    SaveDefault(cmd, "EXPORT_TAX_CODE", _ExportTaxCodeProperty)

                    SaveDefault(cmd, "PROJECT_LEVEL", _ProjectLevelProperty)
                    ' Force flags are passed with ForceSave, so they are written on every save
                    ' even when unchanged.
                    SaveDefault(cmd, "FORCE_PROJECT", _ForceProjectProperty, True)
                    SaveDefault(cmd, "ANALYSIS_LEVEL", _AnalysisCodeLevelProperty)
                    SaveDefault(cmd, "FORCE_ANALYSIS", _ForceAnalysisCodeProperty, True)
                    SaveDefault(cmd, "SALES_REP_LEVEL", _SalesRepLevelProperty)
                    SaveDefault(cmd, "FORCE_SALES_REP", _ForceSalesRepProperty, True)

                    SaveDefault(cmd, "SHOW_AUTO_POSTING_SCREEN", _ShowAutoPostingScreenProperty)
                    SaveDefault(cmd, "TRADING_TERM", _TradingTermProperty)
                    SaveDefault(cmd, "PROMPT_PAYMENT_DISCOUNT", _PromptPaymentDiscountProperty)
                    SaveDefault(cmd, "PROMPT_PAYMENT_TEXT", _PromptPaymentTextProperty)
                    SaveDefault(cmd, "INTEREST_RATE", _InterestRateProperty)
                    SaveDefault(cmd, "PRICE_SCALE", _PriceScaleProperty)
                    SaveDefault(cmd, "JOURNAL_PROJECT_LEVEL", _JournalProjectLevelProperty)
                    SaveDefault(cmd, "FORCE_JOURNAL_PROJECT", _ForceJournalProjectProperty, True)
                    SaveDefault(cmd, "JOURNAL_ANALYSIS_LEVEL", _JournalAnalysisCodeLevelProperty)
                    SaveDefault(cmd, "FORCE_JOURNAL_ANALYSIS", _ForceJournalAnalysisCodeProperty, True)
                    SaveDefault(cmd, "JOURNAL_SALES_REP_LEVEL", _JournalSalesRepLevelProperty)
                    SaveDefault(cmd, "FORCE_JOURNAL_SALES_REP", _ForceJournalSalesRepProperty, True)
                    SaveDefault(cmd, "WITHHOLDING_METHOD", _WithholdingAmountWithheldMethodProperty)
                    SaveDefault(cmd, "WITHHOLDING_RATE", _WithholdingAmountWithheldRateProperty)
                    SaveDefault(cmd, "WITHHOLDING_MINIMUM", _WithholdingAmountWithheldMinimumThresholdProperty)
                    SaveDefault(cmd, "WITHHOLDING_MAXIMUM", _WithholdingAmountWithheldMaximumThresholdProperty)
                    SaveDefault(cmd, "SALES_MARGIN_WARNING", _AcceptableMinimumSalesMarginWarningProperty)
                    SaveDefault(cmd, "SALES_MARKUP_WARNING", _AcceptableMinimumSalesMarkupWarningProperty)
                    SaveDefault(cmd, "STOCK_ALLOCATION_ON_ORDERS", _StockAllocationOnOrdersProperty, True)

                    SaveDefault(cmd, "BACK_TO_BACK_ORDERING", _BackToBackOrderingProperty)
                    SaveDefault(cmd, "BACK_TO_BACK_ORDERING_SAVE_ORDERS", _BackToBackOrderingSaveOrdersProperty)
                    SaveDefault(cmd, "BACK_TO_BACK_ORDERING_ANALYSIS_CODE", _BackToBackOrderingAnalysisCodeProperty)
                    SaveDefault(cmd, "BACK_TO_BACK_ORDERING_PROJECT", _BackToBackOrderingProjectProperty)
                    SaveDefault(cmd, "BACK_TO_BACK_ORDERING_PRODUCE_DOCUMENTS", _BackToBackOrderingProduceDocumentsProperty)
                    SaveDefault(cmd, "BACK_TO_BACK_ORDERING_OVERRIDE_PREVIEW", _BackToBackOrderingOverRidePreviewProperty)
                    SaveDefault(cmd, "BACK_TO_BACK_ORDERING_CREATE_REMINDERS", _BackToBackOrderingCreateRemindersProperty)
                    SaveDefault(cmd, "BACK_TO_BACK_ORDERING_REMINDER_USERS", _BackToBackOrderingReminderUsersProperty)
                    SaveDefault(cmd, "BACK_TO_BACK_ORDERING_USE_ALT_LOCATION", _BackToBackOrderingUseAltLocationProperty)

                    SaveDefault(cmd, "ALWAYS_USE_SPECIAL_PRICES", _AlwaysUseSpecialPricesProperty, True)
                    SaveDefault(cmd, "WARN_ON_TRADING_TERMS_EXCEEDED", _WarnOnTradingTermsExceededProperty)
                    SaveDefault(cmd, "WARN_ON_CREDIT_LIMIT_EXCEEDED", _WarnOnCreditLimitExceededProperty)
                    SaveDefault(cmd, "USE_PICKING_SLIPS", _UsePickingSlipsProperty)

                    ' Saves managed child objects such as the pay process defaults list after all
                    ' options are merged, inside the same transaction.
                    FieldManager.UpdateChildren()

                    ' Logged against Id 1, the single settings record.
                    ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Edit)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes one option through the merge procedure when the field is dirty or ForceSave is
        ''' set. Because it uses Or rather than OrElse, IsFieldDirty is evaluated even when
        ''' ForceSave is True.
        ''' </summary>
        Private Sub SaveDefault(cm As SqlCommand, ByVal OptionKey As String, ByVal optionValue As IPropertyInfo, Optional ByVal ForceSave As Boolean = False)
            If Me.FieldManager.IsFieldDirty(optionValue) Or ForceSave Then
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("@OptionKey", OptionKey)
                ' Booleans are sent as their ToString text ("True" or "False") so that
                ' Boolean.TryParse in DataPortal_Fetch reads them back. Other types are passed as
                ' their own values.
                cm.Parameters.AddWithValue("@OptionValue", If(optionValue.Type Is GetType(Boolean), Me.ReadProperty(optionValue).ToString(), Me.ReadProperty(optionValue)))
                cm.ExecuteNonQuery()
            End If
        End Sub

        ''' <summary>
        ''' Deletion is refused. The settings record is never removed through this object.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete()
            Throw New NotImplementedException("Cannot delete this object")
        End Sub

#End Region

#Region " ILockableObject Implementation "

        ''' <summary>
        ''' Text shown for this object by the locking mechanism.
        ''' </summary>
        Private ReadOnly Property Description() As String Implements ILockableObject.Description
            Get
                Return "Debtor Defaults"
            End Get
        End Property

        ''' <summary>
        ''' Always 1, matching Id, so every instance locks the same record.
        ''' </summary>
        Private ReadOnly Property LockId() As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property

#End Region

    End Class

End Namespace
