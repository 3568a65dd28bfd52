' Holds the settings for a debtors finance charge run and turns the matching outstanding
' transactions into one charge per customer. GetObject checks access and goes through the CSLA
' data portal to DataPortal_Create, which fills defaults and reads the audit log for the date of
' the last run. The caller then sets filters and options and calls BuildFinanceChargeWizardList,
' which fills SourceListAudit with the raw rows and SourceList with the per-customer charges.
' Validation rules check processing dates, ledger account, printer and numbering setup as
' properties change, and edits to SourceList items mark this object as changed.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation
Imports System.Security
Imports System.Drawing.Printing
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Transaction

    ''' <summary>
    ''' Serializable so the CSLA data portal can move the object between tiers. Through
    ''' ILockableObject every instance reports the same Id of 1 and the same description, so all
    ''' finance charge runs share one lock identity.
    ''' </summary>
    <Serializable()> _
    Public Class FinanceChargeWizard
        Inherits CalvefenGeneralBusinessBase(Of FinanceChargeWizard)
        Implements ILockableObject


#Region " Business Properties & Methods "


#Region "Enumerations"
        ''' <summary>
        ''' The value chosen here is passed to FinanceChargeWizardInfoList.GetList, so changing the
        ''' numbers changes what that query receives.
        ''' </summary>
        Public Enum AgeBalanceDetails
            Age1AndOver = 3
            Age2AndOver = 4
            Age3AndOver = 5
        End Enum

        Public Enum FinanceChargeMethods
            TaxExclusive = 1
            TaxInclusive = 2
        End Enum

        ''' <summary>
        ''' DataPortal_Create picks AutomaticFinanceChargeNumbering when the finance charge auto
        ''' generator is active, otherwise AutomaticInvoiceNumbering.
        ''' </summary>
        Public Enum TransactionNumbering
            AutomaticFinanceChargeNumbering = 0
            AutomaticInvoiceNumbering = 1
        End Enum


#End Region

#Region " Properties and Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        <Required()> _
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_TransactionDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Nothing when the audit log has no rows; otherwise the latest TransactionDate in the log
        ''' when the object was created. Writes are refused by CanWriteProperty, so only
        ''' LoadProperty sets it.
        ''' </summary>
        Private Shared ReadOnly _DateOfLastRunProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.DateOfLastRun)
        Public ReadOnly Property DateOfLastRun() As Nullable(Of Date)
            Get
                Return GetProperty(_DateOfLastRunProperty)
            End Get
        End Property

        ''' <summary>
        ''' Defaults to Age1AndOver and is one of the filters handed to GetList.
        ''' </summary>
        Private Shared ReadOnly _AgeBalanceProperty As PropertyInfo(Of AgeBalanceDetails) = RegisterProperty(Of AgeBalanceDetails)(Function(c) c.AgeBalance)
        <Required()> _
        Public Property AgeBalance() As AgeBalanceDetails
            Get
                Return GetProperty(_AgeBalanceProperty)
            End Get
            Set(ByVal Value As AgeBalanceDetails)
                SetProperty(_AgeBalanceProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to TaxExclusive and is passed to GetList along with the filters.
        ''' </summary>
        Private Shared ReadOnly _FinanceChargeMethodProperty As PropertyInfo(Of FinanceChargeMethods) = RegisterProperty(Of FinanceChargeMethods)(Function(c) c.FinanceChargeMethod)
        <Required()> _
        Public Property FinanceChargeMethod() As FinanceChargeMethods
            Get
                Return GetProperty(_FinanceChargeMethodProperty)
            End Get
            Set(ByVal Value As FinanceChargeMethods)
                SetProperty(_FinanceChargeMethodProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Zero switches the minimum off in BuildFinanceChargeWizardList; any other value drops
        ''' customers whose rounded charge is below it.
        ''' </summary>
        Private Shared ReadOnly _MinimumChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumCharge)
        <Range(0, 100000000)> _
        Public Property MinimumCharge() As Decimal
            Get
                Return GetProperty(_MinimumChargeProperty)
            End Get
            Set(ByVal Value As Decimal)
                SetProperty(_MinimumChargeProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of TransactionNumbering) = RegisterProperty(Of TransactionNumbering)(Function(c) c.TransactionNumber)
        <Required()> _
        Public Property TransactionNumber() As TransactionNumbering
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            Set(ByVal Value As TransactionNumbering)
                SetProperty(_TransactionNumberProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Like the other filter strings below, it starts as "-2" in DataPortal_Create and is
        ''' passed unchanged to GetList.
        ''' </summary>
        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        <Required()> _
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_CustomersProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        <Required()> _
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_GroupsProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        <Required()> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_SortCodesProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)
        <Required()> _
        Public Property Industries() As String
            Get
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_IndustriesProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)
        <Required()> _
        Public Property Territories() As String
            Get
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_TerritoriesProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerms)
        <Required()> _
        Public Property TradingTerms() As String
            Get
                Return GetProperty(_TradingTermsProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_TradingTermsProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Checked by the common transaction date and turnover year rules, and compared with
        ''' DateOfLastRun by ProcessingDateWarning.
        ''' </summary>
        Private Shared ReadOnly _ProcessingDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.ProcessingDate)
        <Required()> _
        Public Property ProcessingDate() As Date
            Get
                Return GetProperty(_ProcessingDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_ProcessingDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Each time the rule for this property runs, ValidLedgerAccount reloads
        ''' LedgerAccountDetails from this id.
        ''' </summary>
        Private Shared ReadOnly _LedgerAccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LedgerAccountId)
        <Required()> _
        Public Property LedgerAccountId() As Integer
            Get
                Return GetProperty(_LedgerAccountIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_LedgerAccountIdProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Filled only by ValidLedgerAccount, so it reflects the account as it was when the rule
        ''' last ran.
        ''' </summary>
        Private Shared ReadOnly _LedgerAccountDetailsProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.LedgerAccountDetails)
        Public ReadOnly Property LedgerAccountDetails() As AccountDetailInfo
            Get
                Return GetProperty(_LedgerAccountDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Zero means no project and fails ProjectRequired only while the debtor defaults force a
        ''' project.
        ''' </summary>
        Private Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProjectId)
        Public Property ProjectId() As Integer
            Get
                Return GetProperty(_ProjectIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_ProjectIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _AnalysisCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCodeId)
        Public Property AnalysisCodeId() As Integer
            Get
                Return GetProperty(_AnalysisCodeIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_AnalysisCodeIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _SalesRepresentativeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentativeId)
        Public Property SalesRepresentativeId() As Integer
            Get
                Return GetProperty(_SalesRepresentativeIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_SalesRepresentativeIdProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Starts as the non-taxable tax code from Defaults.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCodeId)
        <Required()> _
        Public Property TaxCodeId() As Integer
            Get
                Return GetProperty(_TaxCodeIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_TaxCodeIdProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Copied into every item that BuildFinanceChargeWizardList creates, so it must be set
        ''' before that call.
        ''' </summary>
        Private Shared ReadOnly _FinanceChargeMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FinanceChargeMessage)
        <Required(), StringLength(50)> _
        Public Property FinanceChargeMessage() As String
            Get
                Return GetProperty(_FinanceChargeMessageProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_FinanceChargeMessageProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _ArchiveDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ArchiveDocument)
        <Required()> _
        Public Property ArchiveDocument() As Boolean
            Get
                Return GetProperty(_ArchiveDocumentProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_ArchiveDocumentProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Set to the system default printer at creation; the PrinterChanged rule refreshes
        ''' PaperBin when this changes.
        ''' </summary>
        Private Shared ReadOnly _PrinterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Printer)
        Public Property Printer() As String
            Get
                Return GetProperty(_PrinterProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_PrinterProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _PaperBinProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PaperBin)
        Public Property PaperBin() As String
            Get
                Return GetProperty(_PaperBinProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_PaperBinProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _TemplateIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TemplateId)
        Public Property TemplateId() As Integer
            Get
                Return GetProperty(_TemplateIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_TemplateIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _TemplateDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TemplateDescription)
        Public Property TemplateDescription() As String
            Get
                Return GetProperty(_TemplateDescriptionProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_TemplateDescriptionProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Holds one summarised item per customer that qualifies, replaced as a whole by each
        ''' BuildFinanceChargeWizardList call. OnChildChanged uses this property's name when a child
        ''' changes.
        ''' </summary>
        Private Shared ReadOnly _FinanceChargeWizardListProperty As PropertyInfo(Of FinanceChargeWizardInfoList) = RegisterProperty(Of FinanceChargeWizardInfoList)(Function(c) c.SourceList)
        Public ReadOnly Property SourceList() As FinanceChargeWizardInfoList
            Get
                Return GetProperty(_FinanceChargeWizardListProperty)
            End Get
        End Property

        ''' <summary>
        ''' The unsummarised rows from GetList, kept next to SourceList so the per-customer totals
        ''' can be traced back to their rows.
        ''' </summary>
        Private Shared ReadOnly _SourceListAuditProperty As PropertyInfo(Of FinanceChargeWizardInfoList) = RegisterProperty(Of FinanceChargeWizardInfoList)(Function(c) c.SourceListAudit)
        Public ReadOnly Property SourceListAudit() As FinanceChargeWizardInfoList
            Get
                Return GetProperty(_SourceListAuditProperty)
            End Get
        End Property

        ''' <summary>
        ''' Number of rows in the finance charge audit log, read once in DataPortal_Create and used
        ''' only by ProcessingDateWarning.
        ''' </summary>
        Private Shared ReadOnly _TransactionCountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionCount)
        Private ReadOnly Property TransactionCount() As Integer
            Get
                Return GetProperty(_TransactionCountProperty)
            End Get
        End Property

        ''' <summary>
        ''' Copied into each summarised item, limited to 25 characters.
        ''' </summary>
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        <StringLength(25)>
        Public Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' CSLA calls this when a child changes. Without PropertyHasChanged, edits inside
        ''' SourceList would leave this object looking unchanged and its rules for that property
        ''' would not rerun.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf (e.ChildObject) Is FinanceChargeWizardInfoList OrElse TypeOf (e.ChildObject) Is FinanceChargeWizardInfo Then
                'child list has been modified, mark this object as updated to update the property
                PropertyHasChanged(_FinanceChargeWizardListProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Blocks DateOfLastRun by name so bound controls cannot edit it, while LoadProperty in
        ''' DataPortal_Create can still set it.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_DateOfLastRunProperty.Name) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' ProcessingDate carries three rules: the two common date rules and the last-run warning.
        ''' Each rule runs when SetProperty changes the property it is attached to.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of FinanceChargeWizard)(AddressOf Validation.CommonRules.ValidTransactionDate, _ProcessingDateProperty)
            ValidationRules.AddRule(Of FinanceChargeWizard)(AddressOf Validation.CommonRules.ValidTurnoverYear, _ProcessingDateProperty)

            ValidationRules.AddRule(Of FinanceChargeWizard)(AddressOf PrinterChanged, _PrinterProperty)
            ValidationRules.AddRule(Of FinanceChargeWizard)(AddressOf ProjectRequired, _ProjectIdProperty)
            ValidationRules.AddRule(Of FinanceChargeWizard)(AddressOf AnalysisCodeRequired, _AnalysisCodeIdProperty)
            ValidationRules.AddRule(Of FinanceChargeWizard)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeIdProperty)

            ValidationRules.AddRule(Of FinanceChargeWizard)(AddressOf ProcessingDateWarning, _ProcessingDateProperty)
            ValidationRules.AddRule(Of FinanceChargeWizard)(AddressOf ValidLedgerAccount, _LedgerAccountIdProperty)
            ValidationRules.AddRule(Of FinanceChargeWizard)(AddressOf ValidTransactionNumbering, _TransactionNumberProperty)
        End Sub


#Region "Validation Rules"
        ''' <summary>
        ''' Returns a warning, not an error, when the processing date equals the date of the last
        ''' run. Example: last run logged on 31 March and ProcessingDate set to 31 March gives the
        ''' warning, and the run can still go ahead. With an empty audit log it always passes.
        ''' </summary>
        Private Shared Function ProcessingDateWarning(target As FinanceChargeWizard, e As RuleArgs) As Boolean
            If target.TransactionCount = 0 Then
                Return True
            Else
                If target.ProcessingDate = target.DateOfLastRun Then
                    e.Description = "Some finance charges have already been generated for the entered date."
                    e.Severity = RuleSeverity.Warning
                    Return False
                Else
                    Return True
                End If
            End If

        End Function

        ''' <summary>
        ''' Reads the debtor defaults on every run; the project is demanded only when ForceProject
        ''' is set and the project level is not None. The description is set first but only shows
        ''' when the check returns False.
        ''' </summary>
        Private Shared Function ProjectRequired(ByVal target As FinanceChargeWizard, ByVal e As RuleArgs) As Boolean
            If (DefaultManager.GetManager().DR.ForceProject AndAlso DefaultManager.GetManager.DR.ProjectLevel <> TransactionLevelMethod.None) Then
                e.Description = "A project is required"
                Return target.ProjectId <> 0
            End If
            Return True
        End Function

        ''' <summary>
        ''' Same pattern as ProjectRequired, driven by the analysis code settings in the debtor
        ''' defaults.
        ''' </summary>
        Private Shared Function AnalysisCodeRequired(ByVal target As FinanceChargeWizard, ByVal e As RuleArgs) As Boolean
            If (DefaultManager.GetManager().DR.ForceAnalysisCode AndAlso DefaultManager.GetManager.DR.AnalysisCodeLevel <> TransactionLevelMethod.None) Then
                e.Description = "An analysis code is required"
                Return target.AnalysisCodeId <> 0
            End If
            Return True
        End Function

        ''' <summary>
        ''' Same pattern as ProjectRequired, driven by the sales rep settings in the debtor
        ''' defaults.
        ''' </summary>
        Private Shared Function SalesRepresentativeRequired(ByVal target As FinanceChargeWizard, ByVal e As RuleArgs) As Boolean
            If (DefaultManager.GetManager().DR.ForceSalesRep AndAlso DefaultManager.GetManager.DR.SalesRepLevel <> TransactionLevelMethod.None) Then
                e.Description = "A sales representative is required"
                Return target.SalesRepresentativeId <> 0
            End If
            Return True
        End Function

        ''' <summary>
        ''' Does nothing unless RuleState is ValidationRuleState.None, and it always returns True,
        ''' so it only keeps PaperBin in step with the printer. LoadProperty sets PaperBin without
        ''' triggering its own rules or change events.
        ''' </summary>
        Private Shared Function PrinterChanged(ByVal target As FinanceChargeWizard, ByVal e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True

            ' An empty printer name leaves PaperBin as it was.
            If Not String.IsNullOrEmpty(target.Printer) Then
                Dim printerSettings As New PrinterSettings With {
                    .PrinterName = target.Printer
                }
                ' Takes the printer's first paper source; a printer with no sources gets an empty
                ' bin.
                If printerSettings.PaperSources.Count >= 1 Then
                    target.LoadProperty(_PaperBinProperty, printerSettings.PaperSources(0).SourceName)
                Else
                    target.LoadProperty(_PaperBinProperty, "")
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reloads the account on every run, including when the id is 0. The checks are in order:
        ''' an invalid account fails before the sales check is reached.
        ''' </summary>
        Private Shared Function ValidLedgerAccount(target As FinanceChargeWizard, e As RuleArgs) As Boolean
            target.LoadProperty(_LedgerAccountDetailsProperty, AccountDetailInfo.GetObject(target.LedgerAccountId))
            If Not target.LedgerAccountDetails.IsValid Then
                e.Description = "This account is invalid"
                Return False
            End If

            If Not target.LedgerAccountDetails.AllowSales Then
                e.Description = "This account doesn't allow sales"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Passes when either the finance charge or the sales invoice auto generator is active; the
        ''' TransactionNumber value itself is not checked. When neither is active this is an error,
        ''' not a warning.
        ''' </summary>
        Private Shared Function ValidTransactionNumbering(target As FinanceChargeWizard, e As RuleArgs) As Boolean
            If TransactionAutoNumber.UseAutoGenerator(GetType(FinanceChargeWizard)) OrElse TransactionAutoNumber.UseAutoGenerator(GetType(SalesInvoice)) Then Return True

            e.Description = "Please activate auto numbering for finance charge"
            e.Severity = RuleSeverity.Error
            Return False
        End Function

#End Region

#End Region

#Region " Common Factory Methods "
        ''' <summary>
        ''' Private so the object is only made through GetObject and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub


        ''' <summary>
        ''' Throws SecurityException when CanAccess fails. The template id travels in the criteria
        ''' and becomes TemplateId.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal defaultTemplateId As Integer) As FinanceChargeWizard
            If Not CanAccess() Then
                Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(FinanceChargeWizard).Name))
            End If
            Return DataPortal.Create(Of FinanceChargeWizard)(New SingleCriteria(Of FinanceChargeWizard, Integer)(defaultTemplateId))
        End Function

        ''' <summary>
        ''' Fills the defaults for a new run; every value uses LoadProperty, so nothing is marked as
        ''' changed by the user here.
        ''' </summary>
        Private Overloads Sub DataPortal_Create(criteria As SingleCriteria(Of FinanceChargeWizard, Integer))
            ' Prefers finance charge numbering when its own generator is active.
            If TransactionAutoNumber.UseAutoGenerator(Me.GetType) Then
                LoadProperty(_TransactionNumberProperty, TransactionNumbering.AutomaticFinanceChargeNumbering)
            Else
                LoadProperty(_TransactionNumberProperty, TransactionNumbering.AutomaticInvoiceNumbering)
            End If

            ' Both dates start at the user's system date.
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            LoadProperty(_ProcessingDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            LoadProperty(_TradingTermsProperty, "-2")

            LoadProperty(_TaxCodeIdProperty, Defaults.GetObject().NonTaxableTaxCode)

            LoadProperty(_AgeBalanceProperty, AgeBalanceDetails.Age1AndOver)
            LoadProperty(_FinanceChargeMethodProperty, FinanceChargeMethods.TaxExclusive)

            ' Counts the audit log rows first. The latest date is read only when rows exist, and
            ' DateOfLastRun stays Nothing otherwise.
            LoadProperty(_TransactionCountProperty, ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT({0}.{1}) FROM {0}", "[dr].[FinanceChargeAuditLog]", "TransactionId")))
            If TransactionCount > 0 Then
                LoadProperty(_DateOfLastRunProperty, New Nullable(Of Date)(ScalarCommand.Execute(Of Date)(String.Format("SELECT TOP 1 {0}.{1} FROM {0} Order by {1} DESC", "[dr].[FinanceChargeAuditLog]", "TransactionDate"))))
            Else
                LoadProperty(_DateOfLastRunProperty, Nothing)
            End If

            'set default printer
            Dim printerSettings As New PrinterSettings

            ' Any exception while reading the default printer name leaves Printer empty instead of
            ' failing creation.
            Try
                LoadProperty(_PrinterProperty, printerSettings.PrinterName)
            Catch ex As System.Exception
                LoadProperty(_PrinterProperty, "")
            End Try


            LoadProperty(_TemplateIdProperty, criteria.Value)

            ' Called last, after all properties are loaded.
            MyBase.DataPortal_Create()

        End Sub


#End Region


#Region " Factory MEthods from and to XML"

        ''' <summary>
        ''' Needs TransactionDate, the filter strings, AgeBalance, FinanceChargeMethod,
        ''' MinimumCharge, FinanceChargeMessage and Reference set first. Example: a customer with
        ''' rows of 1000 at 2% and 500 at 1.5% gives 20 + 7.5 = 27.50 in a two-decimal currency;
        ''' with MinimumCharge 30 it is dropped, with 0 it is kept. Both lists are set with
        ''' SetProperty, so the object is marked changed.
        ''' </summary>
        Public Sub BuildFinanceChargeWizardList()

            'get the list of transactions for the given criteria (Audit)
            SetProperty(_SourceListAuditProperty, FinanceChargeWizardInfoList.GetList(Me.TransactionDate, Me.Customers, Me.Groups, Me.SortCodes, Me.Industries, Me.Territories, Me.TradingTerms, Me.AgeBalance, Me.FinanceChargeMethod))

            ' Groups the audit rows by customer; each group gives at most one summarised item.
            Dim groupedListOfTransactions = Me.SourceListAudit.GroupBy(Function(obj) obj.CustomerId).ToList
            Dim transactions As FinanceChargeWizardInfoList = FinanceChargeWizardInfoList.NewList()
            Dim chargeAmount As Decimal = 0
            For Each customerTransactions In groupedListOfTransactions
                ' Sums OsAmount times InterestRate over 100 for all of the customer's rows, then
                ' rounds the total once. It uses the decimals of the customer group's currency,
                ' with midpoint values rounded away from zero, so 27.505 becomes 27.51. It loads
                ' the customer and its group for every customer in the list.
                chargeAmount = Decimal.Round(Me.SourceListAudit.Where(Function(obj1) obj1.CustomerId = customerTransactions(0).CustomerId).Sum(Function(obj1) (obj1.OsAmount * obj1.InterestRate) / 100), CustomerGroupDetailInfo.GetObject(Customer.GetObject(customerTransactions(0).CustomerId).GroupId).Currency.Decimals, MidpointRounding.AwayFromZero)
                ' Zero or negative totals are never charged; MinimumCharge 0 turns off the
                ' threshold.
                If chargeAmount > 0 AndAlso (MinimumCharge = 0 OrElse (chargeAmount >= MinimumCharge)) Then
                    'add summarised object to main list
                    With customerTransactions(0)
                        ' Customer and output details come from the group's first row, while the
                        ' charge, message and reference come from this wizard.
                        transactions.Add(FinanceChargeWizardInfo.NewObject(.CustomerId, .AccountNumber, .AccountName, .EmailAddress, .PrintedOutput, .EmailedOutput, .Include, .Quantity, chargeAmount, Me.FinanceChargeMessage, .Project, .AnalysisCode, .SalesRepresentative, .TaxCodeId, Me.Reference))
                    End With
                End If
            Next
            ' Replaces SourceList, so any edits to the previous list's items are lost.
            SetProperty(_FinanceChargeWizardListProperty, transactions)
        End Sub

        ''' <summary>
        ''' The same fixed description for every instance.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description() As String Implements ILockableObject.Description
            Get
                Return "Finance Charge Processing"
            End Get
        End Property

        ''' <summary>
        ''' Always 1, so every finance charge run locks the same record.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property

#End Region

#Region " Common Methods "


        ''' <summary>
        ''' Stores a document through the trn.mergeDocumentArchive procedure with UpdateExisting off
        ''' and the user's system date, not the transaction's date. It returns an empty string on
        ''' success and a message on DataPortalException; other exceptions reach the caller.
        ''' </summary>
        Public Shared Function ArchiveTransactionDocument(ByVal transactionId As Integer, ByVal transactionType As TransactionType, ByVal archiveDocument As Byte(), ByVal description As String) As String
            Try
                ScalarCommand.ExecuteNonQuery("[trn].[mergeDocumentArchive]",
                                           New Dictionary(Of String, Object) From {
                                              {"@TransactionTypeId", Convert.ToInt32(transactionType)},
                                              {"@TransactionId", transactionId},
                                              {"@Description", description},
                                              {"@FileData", archiveDocument},
                                              {"@UpdateExisting", False},
                                              {"@TransactionDate", UserDefaultManager.GetManager().CM.SystemDate}}, False)
            Catch ex As DataPortalException
                Return String.Format("Unable To store document {0} In database due To {1}", description, ex.GetBaseException.Message)
            End Try
            Return String.Empty
        End Function
#End Region

    End Class

End Namespace
