' Loads one row of debtor default settings from the platform database into a read-only CSLA object
' and keeps a single shared copy for reuse. Callers in the assembly go through GetObject, which
' first asks InvalidateCache whether the cached copy is out of date against its retrieval time,
' then calls GetCachedObject, which fetches through the CSLA data portal only when nothing is
' cached. DataPortal_Fetch reads the first row of the defaults view, parses each column from text
' into the registered properties, and forces several settings off according to the licensed
' modules. The properties have no setters, so the values change only when a fresh object is
' fetched.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Licensing

Namespace Debtors

    ''' <summary>
    ''' Serializable lets the CSLA data portal move the fetched object between its client and server
    ''' sides. Every public value lives in the CSLA field manager through the registered
    ''' PropertyInfo fields, except the retrieval time, which is a plain field.
    ''' </summary>
    <Serializable()> _
    Public Class DefaultInfo
        Inherits ReadOnlyBase(Of DefaultInfo)

#Region "Properties"

        ''' <summary>
        ''' Tax code identifiers are held as integers. Each is parsed from the view's text column
        ''' and becomes 0 when the text does not parse, so 0 stands for both a stored 0 and an empty
        ''' or unparseable value.
        ''' </summary>
        Public ReadOnly Property TaxableTaxCode As Integer
            Get
                Return GetProperty(_TaxableTaxCodeProperty)
            End Get
        End Property
        ''' <summary>
        ''' Registering through a lambda ties the PropertyInfo to the property's name. GetProperty
        ''' and LoadProperty both go through this shared instance, which is created once when the
        ''' type is initialised.
        ''' </summary>
        Private Shared ReadOnly _TaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxableTaxCode)

        Public ReadOnly Property NonTaxableTaxCode As Integer
            Get
                Return GetProperty(_NonTaxableTaxCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _NonTaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NonTaxableTaxCode)

        Public ReadOnly Property ExportTaxCode As Integer
            Get
                Return GetProperty(_ExportTaxCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ExportTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ExportTaxCode)

        ''' <summary>
        ''' The Level and Force pairs follow one pattern: the level is an enum converted from the
        ''' stored integer, and the Force flag is a boolean. The project pairs, both here and for
        ''' journals, are reset to None and False when the licence lacks project maintenance,
        ''' whatever the database holds.
        ''' </summary>
        Public ReadOnly Property ProjectLevel As Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_ProjectLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of Enumerations.TransactionLevelMethod) = RegisterProperty(Of Enumerations.TransactionLevelMethod)(Function(c) c.ProjectLevel)

        Public ReadOnly Property ForceProject As Boolean
            Get
                Return GetProperty(_ForceProjectProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceProject)

        ''' <summary>
        ''' Analysis code and sales rep levels are loaded without a licence check, so they always
        ''' reflect the stored values. An unparseable level is converted from 0.
        ''' </summary>
        Public ReadOnly Property AnalysisCodeLevel As Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_AnalysisCodeLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of Enumerations.TransactionLevelMethod) = RegisterProperty(Of Enumerations.TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)

        Public ReadOnly Property ForceAnalysisCode As Boolean
            Get
                Return GetProperty(_ForceAnalysisCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)

        Public ReadOnly Property SalesRepLevel As Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_SalesRepLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesRepLevelProperty As PropertyInfo(Of Enumerations.TransactionLevelMethod) = RegisterProperty(Of Enumerations.TransactionLevelMethod)(Function(c) c.SalesRepLevel)

        Public ReadOnly Property ForceSalesRep As Boolean
            Get
                Return GetProperty(_ForceSalesRepProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForceSalesRepProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceSalesRep)

        ''' <summary>
        ''' The journal variants mirror the transaction settings above but come from their own
        ''' columns, so the two sets can differ.
        ''' </summary>
        Public ReadOnly Property JournalProjectLevel As Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_JournalProjectLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _JournalProjectLevelProperty As PropertyInfo(Of Enumerations.TransactionLevelMethod) = RegisterProperty(Of Enumerations.TransactionLevelMethod)(Function(c) c.JournalProjectLevel)

        Public ReadOnly Property ForceJournalProject As Boolean
            Get
                Return GetProperty(_ForceJournalProjectProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForceJournalProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalProject)

        Public ReadOnly Property JournalAnalysisCodeLevel As Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_JournalAnalysisCodeLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _JournalAnalysisCodeLevelProperty As PropertyInfo(Of Enumerations.TransactionLevelMethod) = RegisterProperty(Of Enumerations.TransactionLevelMethod)(Function(c) c.JournalAnalysisCodeLevel)

        Public ReadOnly Property ForceJournalAnalysisCode As Boolean
            Get
                Return GetProperty(_ForceJournalAnalysisCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForceJournalAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalAnalysisCode)

        Public ReadOnly Property JournalSalesRepLevel As Enumerations.TransactionLevelMethod
            Get
                Return GetProperty(_JournalSalesRepLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _JournalSalesRepLevelProperty As PropertyInfo(Of Enumerations.TransactionLevelMethod) = RegisterProperty(Of Enumerations.TransactionLevelMethod)(Function(c) c.JournalSalesRepLevel)

        Public ReadOnly Property ForceJournalSalesRep As Boolean
            Get
                Return GetProperty(_ForceJournalSalesRepProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForceJournalSalesRepProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceJournalSalesRep)

        Public ReadOnly Property ShowAutoPostingScreen As Boolean
            Get
                Return GetProperty(_ShowAutoPostingScreenProperty)
            End Get
        End Property
        Private Shared ReadOnly _ShowAutoPostingScreenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAutoPostingScreen)

        ''' <summary>
        ''' The trading term is parsed with Integer.TryParse, so a decimal string such as "30.5"
        ''' fails and yields 0 rather than being rounded.
        ''' </summary>
        Public ReadOnly Property TradingTerm As Integer
            Get
                Return GetProperty(_TradingTermProperty)
            End Get
        End Property
        Private Shared ReadOnly _TradingTermProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TradingTerm)

        ''' <summary>
        ''' Decimal values are parsed with the current culture's number format. A column returned as
        ''' "2.5" reads as 2.5 under a culture with a point separator, but it can read differently,
        ''' or fail and give 0, under one that uses a comma.
        ''' </summary>
        Public ReadOnly Property PromptPaymentDiscount As Decimal
            Get
                Return GetProperty(_PromptPaymentDiscountProperty)
            End Get
        End Property
        Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)

        ''' <summary>
        ''' Prompt payment text is stored exactly as the reader returns it, without parsing.
        ''' </summary>
        Public ReadOnly Property PromptPaymentText As String
            Get
                Return GetProperty(_PromptPaymentTextProperty)
            End Get
        End Property
        Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)

        Public ReadOnly Property InterestRate As Decimal
            Get
                Return GetProperty(_InterestRateProperty)
            End Get
        End Property
        Private Shared ReadOnly _InterestRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InterestRate)

        ''' <summary>
        ''' The price scale is parsed as an integer, and no range check is applied to it here.
        ''' </summary>
        Public ReadOnly Property PriceScale As Integer
            Get
                Return GetProperty(_PriceScaleProperty)
            End Get
        End Property
        Private Shared ReadOnly _PriceScaleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScale)

        ''' <summary>
        ''' The withholding method is converted from its integer column to the enumeration. The rate
        ''' and both thresholds that follow are independent decimals, and nothing in this class
        ''' relates the minimum to the maximum.
        ''' </summary>
        Public ReadOnly Property WithholdingAmountWithheldMethod As Enumerations.WithholdingAmountWithheldMethod
            Get
                Return GetProperty(_WithholdingAmountWithheldMethodProperty)
            End Get
        End Property
        Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of Enumerations.WithholdingAmountWithheldMethod) = RegisterProperty(Of Enumerations.WithholdingAmountWithheldMethod)(Function(c) c.WithholdingAmountWithheldMethod)

        ''' <summary>
        ''' The rate is stored as parsed, with no scaling, so a column holding "15" is held as 15,
        ''' not 0.15.
        ''' </summary>
        Public ReadOnly Property WithholdingAmountWithheldRate As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldRateProperty)
            End Get
        End Property
        Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldRate)

        Public ReadOnly Property WithholdingAmountWithheldMinimumThreshold As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
            End Get
        End Property
        Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)

        Public ReadOnly Property WithholdingAmountWithheldMaximumThreshold As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
            End Get
        End Property
        Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)

        ''' <summary>
        ''' The margin and markup warning levels are loaded as plain decimals, and nothing in this
        ''' class compares anything against them.
        ''' </summary>
        Public ReadOnly Property AcceptableMinimumSalesMarginWarning As Decimal
            Get
                Return GetProperty(_AcceptableMinimumSalesMarginWarningProperty)
            End Get
        End Property
        Private Shared ReadOnly _AcceptableMinimumSalesMarginWarningProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AcceptableMinimumSalesMarginWarning)

        Public ReadOnly Property AcceptableMinimumSalesMarkupWarning As Decimal
            Get
                Return GetProperty(_AcceptableMinimumSalesMarkupWarningProperty)
            End Get
        End Property
        Private Shared ReadOnly _AcceptableMinimumSalesMarkupWarningProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AcceptableMinimumSalesMarkupWarning)

        ''' <summary>
        ''' This is True when more than 100,000 active customers exist. It is computed by a separate
        ''' count query at fetch time rather than read from the defaults view, so it changes only
        ''' when the whole object is fetched again. Being Overridable lets a subclass supply its own
        ''' rule.
        ''' </summary>
        Public Overridable ReadOnly Property CustomerLookupPerformanceStateEnabled As Boolean
            Get
                Return GetProperty(_CustomerLookupPerformanceStateEnabledProperty)
            End Get
        End Property
        Private Shared ReadOnly _CustomerLookupPerformanceStateEnabledProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CustomerLookupPerformanceStateEnabled)

        ''' <summary>
        ''' This is the time the defaults were retrieved, which InvalidateCache compares to decide
        ''' whether the cached copy is stale. It starts as the construction time and is overwritten
        ''' from the view's RetrieveDate column during the fetch. It is a plain field, not a
        ''' registered property.
        ''' </summary>
        Private _retrievedOn As Date = Date.Now

        ''' <summary>
        ''' The stock allocation and special price flags are read straight from their columns, with
        ''' no licence check.
        ''' </summary>
        Public ReadOnly Property StockAllocationOnOrders As Boolean
            Get
                Return GetProperty(_StockAllocationOnOrdersProperty)
            End Get
        End Property
        Private Shared ReadOnly _StockAllocationOnOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StockAllocationOnOrders)

        Public ReadOnly Property AlwaysUseSpecialPrices As Boolean
            Get
                Return GetProperty(_AlwaysUseSpecialPricesProperty)
            End Get
        End Property
        Private Shared ReadOnly _AlwaysUseSpecialPricesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AlwaysUseSpecialPrices)

        ''' <summary>
        ''' Only the text True or False, in any letter case, parses as a boolean. Text such as "1"
        ''' therefore leaves this flag, and every other boolean here, False.
        ''' </summary>
        Public ReadOnly Property WarnOnTradingTermsExceeded As Boolean
            Get
                Return GetProperty(_WarnOnTradingTermsExceededProperty)
            End Get
        End Property
        Private Shared ReadOnly _WarnOnTradingTermsExceededProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.WarnOnTradingTermsExceeded)

        Public ReadOnly Property WarnOnCreditLimitExceeded As Boolean
            Get
                Return GetProperty(_WarnOnCreditLimitExceededProperty)
            End Get
        End Property
        Private Shared ReadOnly _WarnOnCreditLimitExceededProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.WarnOnCreditLimitExceeded)

        Public ReadOnly Property PayAndProcessEnabled As Boolean
            Get
                Return GetProperty(_PayAndProcessEnabledProperty)
            End Get
        End Property
        Private Shared ReadOnly _PayAndProcessEnabledProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PayAndProcessEnabled)

        ''' <summary>
        ''' Picking slips are on only when the stored flag is True and the licence includes both
        ''' inventory ledger maintenance and sales orders.
        ''' </summary>
        Public ReadOnly Property UsePickingSlips As Boolean
            Get
                Return GetProperty(_UsePickingSlipsProperty)
            End Get
        End Property
        Private Shared ReadOnly _UsePickingSlipsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UsePickingSlips)

        'back to back ordering defaults fields
        Public ReadOnly Property BackToBackOrdering As Boolean
            Get
                Return GetProperty(_BackToBackOrderingProperty)
            End Get
        End Property
        ''' <summary>
        ''' Only this master back-to-back flag is licence-gated, and it needs sales orders, purchase
        ''' orders and inventory ledger maintenance together. The dependent settings below are
        ''' loaded whatever the licence, so they may hold values while this flag is False.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrdering)

        Public ReadOnly Property BackToBackOrderingSaveOrders() As Boolean
            Get
                Return GetProperty(_BackToBackOrderingSaveOrdersProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingSaveOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingSaveOrders)

        ''' <summary>
        ''' The analysis code and project for back-to-back orders are integer identifiers, and each
        ''' is 0 when its column is empty or not a whole number.
        ''' </summary>
        Public ReadOnly Property BackToBackOrderingAnalysisCode() As Integer
            Get
                Return GetProperty(_BackToBackOrderingAnalysisCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingAnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BackToBackOrderingAnalysisCode)

        Public ReadOnly Property BackToBackOrderingProject() As Integer
            Get
                Return GetProperty(_BackToBackOrderingProjectProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BackToBackOrderingProject)

        ''' <summary>
        ''' The document, preview and reminder flags for back-to-back orders are plain booleans read
        ''' from their own columns.
        ''' </summary>
        Public ReadOnly Property BackToBackOrderingProduceDocuments() As Boolean
            Get
                Return GetProperty(_BackToBackOrderingProduceDocumentsProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingProduceDocumentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingProduceDocuments)

        Public ReadOnly Property BackToBackOrderingOverRidePreview() As Boolean
            Get
                Return GetProperty(_BackToBackOrderingOverRidePreviewProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingOverRidePreviewProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingOverRidePreview)

        Public ReadOnly Property BackToBackOrderingCreateReminders() As Boolean
            Get
                Return GetProperty(_BackToBackOrderingCreateRemindersProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingCreateRemindersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingCreateReminders)

        ''' <summary>
        ''' Reminder users come back as a single string exactly as stored, with no splitting or
        ''' validation done here.
        ''' </summary>
        Public ReadOnly Property BackToBackOrderingReminderUsers() As String
            Get
                Return GetProperty(_BackToBackOrderingReminderUsersProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingReminderUsersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BackToBackOrderingReminderUsers)

        ''' <summary>
        ''' The alternate location flag is loaded like the other back-to-back booleans and is not
        ''' licence-gated.
        ''' </summary>
        Public ReadOnly Property BackToBackOrderingUseAltLocation() As Boolean
            Get
                Return GetProperty(_BackToBackOrderingUseAltLocationProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingUseAltLocationProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BackToBackOrderingUseAltLocation)


        'Payments boolean settings
        Public ReadOnly Property CashPaymentExists As Boolean
            Get
                Return GetProperty(_CashPaymentExistsProperty)
            End Get
        End Property
        ''' <summary>
        ''' The payment flags record which payment methods exist in the cash receipts setup. Each is
        ''' read from its own column of the same view row.
        ''' </summary>
        Private Shared _CashPaymentExistsProperty As PropertyInfo(Of Boolean) = _
                    RegisterProperty(Of Boolean)(Function(c) c.CashPaymentExists)

        Public ReadOnly Property ChequePaymentExists As Boolean
            Get
                Return GetProperty(_ChequePaymentExistsProperty)
            End Get
        End Property
        Private Shared _ChequePaymentExistsProperty As PropertyInfo(Of Boolean) = _
                    RegisterProperty(Of Boolean)(Function(c) c.ChequePaymentExists)

        Public ReadOnly Property CreditPaymentExists As Boolean
            Get
                Return GetProperty(_CreditPaymentExistsProperty)
            End Get
        End Property
        Private Shared _CreditPaymentExistsProperty As PropertyInfo(Of Boolean) = _
                    RegisterProperty(Of Boolean)(Function(c) c.CreditPaymentExists)

        Public ReadOnly Property EftposPaymentExists As Boolean
            Get
                Return GetProperty(_EftposPaymentExistsProperty)
            End Get
        End Property
        Private Shared _EftposPaymentExistsProperty As PropertyInfo(Of Boolean) = _
                    RegisterProperty(Of Boolean)(Function(c) c.EftposPaymentExists)

        Public ReadOnly Property OtherPaymentExists As Boolean
            Get
                Return GetProperty(_OtherPaymentExistsProperty)
            End Get
        End Property
        Private Shared _OtherPaymentExistsProperty As PropertyInfo(Of Boolean) = _
                    RegisterProperty(Of Boolean)(Function(c) c.OtherPaymentExists)

        Public ReadOnly Property AccountPaymentExists As Boolean
            Get
                Return GetProperty(_AccountPaymentExistsProperty)
            End Get
        End Property
        Private Shared _AccountPaymentExistsProperty As PropertyInfo(Of Boolean) = _
                    RegisterProperty(Of Boolean)(Function(c) c.AccountPaymentExists)

        Public ReadOnly Property GiftCardPaymentExists As Boolean
            Get
                Return GetProperty(_GiftCardPaymentExistsProperty)
            End Get
        End Property
        Private Shared _GiftCardPaymentExistsProperty As PropertyInfo(Of Boolean) = _
                    RegisterProperty(Of Boolean)(Function(c) c.GiftCardPaymentExists)

        Public ReadOnly Property DepositPaymentExists As Boolean
            Get
                Return GetProperty(_DepositPaymentExistsProperty)
            End Get
        End Property
        Private Shared _DepositPaymentExistsProperty As PropertyInfo(Of Boolean) = _
                    RegisterProperty(Of Boolean)(Function(c) c.DepositPaymentExists)

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' One instance is held per application domain and shared by every caller. Nothing means
        ''' the next GetCachedObject call must fetch.
        ''' </summary>
        Private Shared cachedObject As DefaultInfo = Nothing

        ''' <summary>
        ''' Returns the cached defaults, fetching through the data portal on first use or after
        ''' InvalidateCache has cleared the cache. It does not check staleness itself; only
        ''' GetObject does that. If the fetch throws, for example DoesNotExistException on an empty
        ''' view, nothing is assigned and the next call tries again.
        ''' </summary>
        Friend Shared Function GetCachedObject() As DefaultInfo
            If cachedObject Is Nothing Then
                ' DataPortal.Fetch creates a new instance, runs its DataPortal_Fetch, and returns
                ' the loaded object.
                cachedObject = DataPortal.Fetch(Of DefaultInfo)()
            End If

            Return cachedObject
        End Function

        ''' <summary>
        ''' Get the current defaults, or refresh.
        ''' </summary>
        Friend Shared Function GetObject() As DefaultInfo
            'Refresh the defaults if the user has updated them.
            InvalidateCache(False)
            ' Because the invalidation step runs first, a stale instance is dropped and
            ' GetCachedObject immediately loads a replacement. The caller therefore gets an object
            ' checked against the refresh rule at call time.
            Return GetCachedObject()
        End Function

        ''' <summary>
        ''' Clears the cached object only when one exists and CacheHelper.RefreshRequired reports
        ''' true for the DebtorDefaults key and the stored retrieval time. When nothing is cached,
        ''' the call does nothing.
        ''' </summary>
        Friend Shared Sub InvalidateCache(Optional ByVal Force As Boolean = False)
            If cachedObject IsNot Nothing Then
                ' Once a fetch has completed, the time passed here is the RetrieveDate read from
                ' the view, not the time the object was built.
                If CacheHelper.RefreshRequired("DebtorDefaults", cachedObject._retrievedOn) Then
                    cachedObject = Nothing
                End If
            End If
        End Sub

#End Region

#Region "Data Portal"

        ''' <summary>
        ''' The CSLA data portal calls this; nothing calls it directly. It opens a platform company
        ''' connection, reads the defaults view and loads every property from the first row only.
        ''' Further rows are ignored, and an empty result throws DoesNotExistException, so no partly
        ''' filled object is returned.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            ' The nested Using blocks dispose the reader, command and connection manager in
            ' reverse order, even when a parse or query step throws.
            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' SELECT * is used because every column below is looked up by name, so column
                    ' order in the view does not matter.
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[dr].[DefaultsExpanded]") 'Just in case the user expects that we pick up the latest defaults 
                    ' Every column is read with GetString and parsed from text, so a column's
                    ' database type matters only through its string form.
                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        If reader.Read() Then
                            With reader

                                ' _Integer, and later boolValue and _Decimal, are reused for every
                                ' column. This works because TryParse always assigns its result, 0
                                ' or False on failure, so no value carries over from the previous
                                ' column. For example, TaxableTaxCodeId of "12" gives 12, then
                                ' NonTaxableTaxCodeId of "" gives 0, not 12.
                                Dim _Integer As Integer
                                Integer.TryParse(.GetString("TaxableTaxCodeId"), _Integer)
                                LoadProperty(_TaxableTaxCodeProperty, _Integer)
                                Integer.TryParse(.GetString("NonTaxableTaxCodeId"), _Integer)
                                LoadProperty(_NonTaxableTaxCodeProperty, _Integer)
                                Integer.TryParse(.GetString("ExportTaxCodeId"), _Integer)
                                LoadProperty(_ExportTaxCodeProperty, _Integer)

                                Integer.TryParse(.GetString("AnalysisCodeLevel"), _Integer)
                                ' LoadPropertyConvert converts the parsed integer into
                                ' TransactionLevelMethod before storing it.
                                LoadPropertyConvert(Of Enumerations.TransactionLevelMethod, Integer)(_AnalysisCodeLevelProperty, _Integer)
                                Dim boolValue As Boolean
                                Boolean.TryParse(.GetString("ForceAnalysisCode"), boolValue)
                                LoadProperty(_ForceAnalysisCodeProperty, boolValue)
                                Integer.TryParse(.GetString("SalesRepLevel"), _Integer)
                                LoadPropertyConvert(Of Enumerations.TransactionLevelMethod, Integer)(_SalesRepLevelProperty, _Integer)
                                Boolean.TryParse(.GetString("ForceSalesRep"), boolValue)
                                LoadProperty(_ForceSalesRepProperty, boolValue)

                                ' Without the project maintenance module, the project columns are
                                ' not read at all, and the four project settings are forced to
                                ' None and False.
                                If LicenseRights.ModuleRights.HasProjectMaintenance Then
                                    Integer.TryParse(.GetString("ProjectLevel"), _Integer)
                                    LoadPropertyConvert(Of Enumerations.TransactionLevelMethod, Integer)(_ProjectLevelProperty, _Integer)
                                    Boolean.TryParse(.GetString("ForceProject"), boolValue)
                                    LoadProperty(_ForceProjectProperty, boolValue)
                                    Integer.TryParse(.GetString("JournalProjectLevel"), _Integer)
                                    LoadPropertyConvert(Of Enumerations.TransactionLevelMethod, Integer)(_JournalProjectLevelProperty, _Integer)
                                    Boolean.TryParse(.GetString("ForceJournalProject"), boolValue)
                                    LoadProperty(_ForceJournalProjectProperty, boolValue)
                                Else
                                    LoadProperty(_ProjectLevelProperty, Enumerations.TransactionLevelMethod.None)
                                    LoadProperty(_ForceProjectProperty, False)
                                    LoadProperty(_JournalProjectLevelProperty, Enumerations.TransactionLevelMethod.None)
                                    LoadProperty(_ForceJournalProjectProperty, False)
                                End If
                                Integer.TryParse(.GetString("JournalAnalysisCodeLevel"), _Integer)
                                LoadPropertyConvert(Of Enumerations.TransactionLevelMethod, Integer)(_JournalAnalysisCodeLevelProperty, _Integer)
                                Boolean.TryParse(.GetString("ForceJournalAnalysisCode"), boolValue)
                                LoadProperty(_ForceJournalAnalysisCodeProperty, boolValue)
                                Integer.TryParse(.GetString("JournalSalesRepLevel"), _Integer)
                                LoadPropertyConvert(Of Enumerations.TransactionLevelMethod, Integer)(_JournalSalesRepLevelProperty, _Integer)
                                Boolean.TryParse(.GetString("ForceJournalSalesRep"), boolValue)
                                LoadProperty(_ForceJournalSalesRepProperty, boolValue)

                                Boolean.TryParse(.GetString("ShowAutoPostingScreen"), boolValue)
                                LoadProperty(_ShowAutoPostingScreenProperty, boolValue)

                                Integer.TryParse(.GetString("TradingTerm"), _Integer)
                                LoadProperty(_TradingTermProperty, _Integer)

                                Dim _Decimal As Decimal
                                Decimal.TryParse(.GetString("PromptPaymentDiscount"), _Decimal)
                                LoadProperty(_PromptPaymentDiscountProperty, _Decimal)
                                LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))
                                Integer.TryParse(.GetString("PriceScale"), _Integer)
                                LoadProperty(_PriceScaleProperty, _Integer)
                                Decimal.TryParse(.GetString("InterestRate"), _Decimal)
                                LoadProperty(_InterestRateProperty, _Decimal)

                                ' The withholding method goes through the same integer-to-enum
                                ' conversion as the level settings.
                                Integer.TryParse(.GetString("WithholdingAmountWithheldMethod"), _Integer)
                                LoadPropertyConvert(Of Enumerations.WithholdingAmountWithheldMethod, Integer)(_WithholdingAmountWithheldMethodProperty, _Integer)
                                Decimal.TryParse(.GetString("WithholdingAmountWithheldRate"), _Decimal)
                                LoadProperty(_WithholdingAmountWithheldRateProperty, _Decimal)
                                Decimal.TryParse(.GetString("WithholdingAmountWithheldMinimumThreshold"), _Decimal)
                                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, _Decimal)
                                Decimal.TryParse(.GetString("WithholdingAmountWithheldMaximumThreshold"), _Decimal)
                                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, _Decimal)

                                Decimal.TryParse(.GetString("AcceptableMinimumSalesMarginWarning"), _Decimal)
                                LoadProperty(_AcceptableMinimumSalesMarginWarningProperty, _Decimal)
                                Decimal.TryParse(.GetString("AcceptableMinimumSalesMarkupWarning"), _Decimal)
                                LoadProperty(_AcceptableMinimumSalesMarkupWarningProperty, _Decimal)

                                ' A second query against the customer table runs while the
                                ' defaults reader is still open. The result is True only for
                                ' counts above 100,000, so exactly 100,000 active customers gives
                                ' False and 100,001 gives True.
                                LoadProperty(_CustomerLookupPerformanceStateEnabledProperty, ScalarCommand.Execute(Of Integer)(
                                                String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = 1",
                                                              "[dr].[Customer]",
                                                              "IsActive")
                                            ) > 100000)

                                'Sets the retrieve date of this class.
                                _retrievedOn = .GetDateTime("RetrieveDate")

                                Boolean.TryParse(.GetString("StockAllocationOnOrders"), boolValue)
                                LoadProperty(_StockAllocationOnOrdersProperty, boolValue)
                                Boolean.TryParse(.GetString("AlwaysUseSpecialPrices"), boolValue)
                                LoadProperty(_AlwaysUseSpecialPricesProperty, boolValue)

                                'back to back ordering defaults
                                If LicenseRights.ModuleRights.HasSalesOrders AndAlso LicenseRights.ModuleRights.HasPurchaseOrders AndAlso LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                                    ' This runs only when sales orders, purchase orders and
                                    ' inventory ledger maintenance are all licensed; otherwise the
                                    ' flag is forced False.
                                    Boolean.TryParse(.GetString("BackToBackOrdering"), boolValue)
                                    LoadProperty(_BackToBackOrderingProperty, boolValue)
                                Else
                                    LoadProperty(_BackToBackOrderingProperty, False)
                                End If
                                ' From here on, the back-to-back settings are read regardless of
                                ' licence.
                                Boolean.TryParse(.GetString("BackToBackOrderingSaveOrders"), boolValue)
                                LoadProperty(_BackToBackOrderingSaveOrdersProperty, boolValue)

                                Integer.TryParse(.GetString("BackToBackOrderingAnalysisCode"), _Integer)
                                LoadProperty(_BackToBackOrderingAnalysisCodeProperty, _Integer)

                                Integer.TryParse(.GetString("BackToBackOrderingProject"), _Integer)
                                LoadProperty(_BackToBackOrderingProjectProperty, _Integer)
                                Boolean.TryParse(.GetString("BackToBackOrderingProduceDocuments"), boolValue)
                                LoadProperty(_BackToBackOrderingProduceDocumentsProperty, boolValue)
                                Boolean.TryParse(.GetString("BackToBackOrderingOverRidePreview"), boolValue)
                                LoadProperty(_BackToBackOrderingOverRidePreviewProperty, boolValue)
                                Boolean.TryParse(.GetString("BackToBackOrderingCreateReminders"), boolValue)
                                LoadProperty(_BackToBackOrderingCreateRemindersProperty, boolValue)
                                LoadProperty(_BackToBackOrderingReminderUsersProperty, .GetString("BackToBackOrderingReminderUsers"))
                                Boolean.TryParse(.GetString("BackToBackOrderingUseAltLocation"), boolValue)
                                LoadProperty(_BackToBackOrderingUseAltLocationProperty, boolValue)

                                Boolean.TryParse(.GetString("WarnOnTradingTermsExceeded"), boolValue)
                                LoadProperty(_WarnOnTradingTermsExceededProperty, boolValue)
                                Boolean.TryParse(.GetString("WarnOnCreditLimitExceeded"), boolValue)
                                LoadProperty(_WarnOnCreditLimitExceededProperty, boolValue)

                                Boolean.TryParse(.GetString("PayAndProcessEnabled"), boolValue)
                                LoadProperty(_PayAndProcessEnabledProperty, boolValue)

                                ' The stored flag is combined with two licence checks, so a True
                                ' column still loads False when either module is missing.
                                Boolean.TryParse(reader.GetString("UsePickingSlips"), boolValue)
                                LoadProperty(_UsePickingSlipsProperty, boolValue AndAlso
                                                                       Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance AndAlso
                                                                       Licensing.LicenseRights.ModuleRights.HasSalesOrders)

                                'Boolean properties from the Cash Receipts default setup
                                Boolean.TryParse(reader.GetString("PayAndProcessEnabled"), boolValue)
                                LoadProperty(_PayAndProcessEnabledProperty, boolValue)
                                '   Payment methods that exists in Cash receipt
                                Boolean.TryParse(reader.GetString("CashPaymentExists"), boolValue)
                                ' Each payment-method flag is independent, so a missing or
                                ' non-boolean value loads False for that method alone.
                                LoadProperty(_CashPaymentExistsProperty, boolValue)
                                Boolean.TryParse(reader.GetString("ChequePaymentExists"), boolValue)
                                LoadProperty(_ChequePaymentExistsProperty, boolValue)
                                Boolean.TryParse(reader.GetString("CreditPaymentExists"), boolValue)
                                LoadProperty(_CreditPaymentExistsProperty, boolValue)
                                Boolean.TryParse(reader.GetString("EftposPaymentExists"), boolValue)
                                LoadProperty(_EftposPaymentExistsProperty, boolValue)
                                Boolean.TryParse(reader.GetString("OtherPaymentExists"), boolValue)
                                LoadProperty(_OtherPaymentExistsProperty, boolValue)
                                Boolean.TryParse(reader.GetString("AccountPaymentExists"), boolValue)
                                LoadProperty(_AccountPaymentExistsProperty, boolValue)
                                Boolean.TryParse(reader.GetString("GiftCardPaymentExists"), boolValue)
                                LoadProperty(_GiftCardPaymentExistsProperty, boolValue)
                                Boolean.TryParse(reader.GetString("DepositPaymentExists"), boolValue)
                                LoadProperty(_DepositPaymentExistsProperty, boolValue)

                            End With
                        Else
                            ' This is raised when the view returns no rows. GetCachedObject then
                            ' caches nothing, so every later request runs the query again.
                            Throw New DoesNotExistException(Me.GetType())
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
