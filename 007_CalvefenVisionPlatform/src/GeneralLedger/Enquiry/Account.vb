' Presents one general ledger account as a read-only enquiry object for display. GetObject sends
' an account id through the CSLA data portal to DataPortal_Fetch, which runs one stored procedure
' and loads the scalar account, tax, sort code, analysis, currency and bank details in a single
' pass. The history, document, reminder, change log and chart properties are not filled then. Each
' getter fetches its own data on first read, using the Id loaded by the fetch, and keeps it in the
' field manager for later reads. GetCustomViewData adds a separate per-name cache of external data
' sets.
Imports System.Text
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger.Enquiry

''' <summary>
''' Being serializable lets the data portal copy the object between tiers. Any lazily loaded lists
''' and the custom view cache travel with it once they have been filled.
''' </summary>
<Serializable()> _
Public Class Account
    Inherits CalvefenReadOnlyBase(Of Account)
    Implements ICustomViewData

#Region " Private Fields "

    ''' <summary>
    ''' Each PropertyInfo is registered once per type through a lambda naming its public property.
    ''' The field manager stores values under these keys, so every getter and LoadProperty call
    ''' below must use the matching field. Adding a property means registering a field here and
    ''' loading it in DataPortal_Fetch, or else lazily in its getter.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _AccountCodeAndDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCodeAndDescription)
    Private Shared ReadOnly _AccountCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)
    Private Shared ReadOnly _AccountDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription)
    Private Shared ReadOnly _IsActiveProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
    Private Shared ReadOnly _AccountTypeProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountType)
    Private Shared ReadOnly _AccountTypeNameProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypeName)
    Private Shared ReadOnly _AlternativeCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AlternativeCode)
    Private Shared ReadOnly _TaxCodeAndDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeAndDescription)
    Private Shared ReadOnly _AllowJournalsProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJournals)
    Private Shared ReadOnly _AllowPurchasesProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
    Private Shared ReadOnly _AllowSalesProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
    Private Shared ReadOnly _AllowJobsProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
    Private Shared ReadOnly _AllowServiceProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
    Private Shared ReadOnly _AllowAutoPostingProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowAutoPosting)
    Private Shared ReadOnly _SortCodeAndDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeAndDescription)
    ''' <summary>
    ''' CreatedOn and LastModifiedOn are registered as strings, not dates. The fetch stores them
    ''' already formatted as a user name and a short date, so callers cannot sort or compare them as
    ''' dates.
    ''' </summary>
    Private Shared ReadOnly _CreatedOnProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
    Private Shared ReadOnly _LastModifiedOnProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
    Private Shared ReadOnly _IsBankProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBank)
    Private Shared ReadOnly _BankBranchNumberProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankBranchNumber)
    Private Shared ReadOnly _AccountNumberProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
    Private Shared ReadOnly _AccountNameProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountName)
    Private Shared ReadOnly _BankNameProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankName)
    Private Shared ReadOnly _BranchNameProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BranchName)
    Private Shared ReadOnly _BankShortCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankShortCode)
    Private Shared ReadOnly _CurrencyCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyCode)
    Private Shared ReadOnly _CurrencyDescriptionAndCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyDescriptionAndCode)
    Private Shared ReadOnly _CurrencyValuationMethodProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyValuationMethod)
    ''' <summary>
    ''' The fields from here down mostly hold lists and history objects. They stay empty after the
    ''' fetch, and their getters load them on first use, so an account read only for its header
    ''' never pays for these queries.
    ''' </summary>
    Private Shared ReadOnly _DocumentsProperty As Csla.PropertyInfo(Of DocumentInfoList) = RegisterProperty(Of DocumentInfoList)(Function(c) c.Documents)
    Private Shared ReadOnly _DocumentFolderProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
    Private Shared ReadOnly _NotesProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    Private Shared ReadOnly _OrderHistoryProperty As Csla.PropertyInfo(Of OrderHistory) = RegisterProperty(Of OrderHistory)(Function(c) c.OrderHistory)
    Private Shared ReadOnly _JournalHistoryProperty As Csla.PropertyInfo(Of JournalHistory) = RegisterProperty(Of JournalHistory)(Function(c) c.JournalHistory)
    Private Shared ReadOnly _RequisitionHistoryProperty As Csla.PropertyInfo(Of RequisitionHistory) = RegisterProperty(Of RequisitionHistory)(Function(c) c.RequisitionHistory)
    Private Shared ReadOnly _PostingHistoryProperty As Csla.PropertyInfo(Of PostingHistory) = RegisterProperty(Of PostingHistory)(Function(c) c.PostingHistory)
    Private Shared ReadOnly _TransactionHistoryProperty As Csla.PropertyInfo(Of TransactionHistory) = RegisterProperty(Of TransactionHistory)(Function(c) c.TransactionHistory)
    Private Shared ReadOnly _CashbookHistoryProperty As Csla.PropertyInfo(Of CashbookHistory) = RegisterProperty(Of CashbookHistory)(Function(c) c.CashbookHistory)
    Private Shared ReadOnly _FinancialProperty As Csla.PropertyInfo(Of FinancialInfo) = RegisterProperty(Of FinancialInfo)(Function(c) c.Financial)
    Private Shared ReadOnly _ChartsProperty As Csla.PropertyInfo(Of ChartInfo) = RegisterProperty(Of ChartInfo)(Function(c) c.Charts)
    Private Shared ReadOnly _ExtendedPropertiesProperty As Csla.PropertyInfo(Of ExtendedPropertyInfoList) = RegisterProperty(Of ExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
    Private Shared ReadOnly _RemindersProperty As Csla.PropertyInfo(Of Common.Enquiry.ReminderInfoList) = RegisterProperty(Of Common.Enquiry.ReminderInfoList)(Function(c) c.Reminders)
    Private Shared ReadOnly _BankReconciliationProperty As Csla.PropertyInfo(Of BankReconciliationHistory) = RegisterProperty(Of BankReconciliationHistory)(Function(c) c.BankReconciliationHistory)
    Private Shared ReadOnly _BankTransactionHistoryProperty As Csla.PropertyInfo(Of BankTransactionHistory) = RegisterProperty(Of BankTransactionHistory)(Function(c) c.BankTransactionHistory)
    Private Shared ReadOnly _IBANProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IBAN)
    Private Shared ReadOnly _SWIFTProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SWIFT)
    ''' <summary>
    ''' The field is registered against ChangeLogHistory, but three properties read it:
    ''' ClearChangeLogHistory, ChangeLog and ChangeLogHistory. Whichever is read first loads the
    ''' list, and the others reuse it.
    ''' </summary>
    Private Shared ReadOnly _ChangeLogProperty As Csla.PropertyInfo(Of ChangeLogInfoList) = RegisterProperty(Of ChangeLogInfoList)(Function(c) c.ChangeLogHistory)
    Private Shared ReadOnly _DocumentStoreProperty As Csla.PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)
    Private Shared ReadOnly _ActivityHistoryProperty As Csla.PropertyInfo(Of ActivityHistory) = RegisterProperty(Of ActivityHistory)(Function(c) c.ActivityHistory)
    Private Shared ReadOnly _CaseFileHistoryProperty As Csla.PropertyInfo(Of CaseFileHistory) = RegisterProperty(Of CaseFileHistory)(Function(c) c.CaseFileHistory)
    Private Shared ReadOnly _SavedTransactionsProperty As Csla.PropertyInfo(Of AccountSavedTransactionHistory) = RegisterProperty(Of AccountSavedTransactionHistory)(Function(c) c.SavedTransactions)
    Private Shared ReadOnly _AnalysisCodeAndDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeAndDescription)
    Private Shared ReadOnly _ServiceActionHistoryProperty As Csla.PropertyInfo(Of AccountServiceActionHistory) = RegisterProperty(Of AccountServiceActionHistory)(Function(c) c.ServiceActions)
    Private Shared ReadOnly _InvoiceHistoryProperty As Csla.PropertyInfo(Of AccountInvoiceHistory) = RegisterProperty(Of AccountInvoiceHistory)(Function(c) c.InvoiceHistory)
    Private Shared ReadOnly _DeliveryHistoryProperty As Csla.PropertyInfo(Of AccountDeliveryHistory) = RegisterProperty(Of AccountDeliveryHistory)(Function(c) c.DeliveryHistory)
    Private Shared ReadOnly _QuoteHistoryProperty As Csla.PropertyInfo(Of AccountQuoteHistory) = RegisterProperty(Of AccountQuoteHistory)(Function(c) c.QuoteHistory)
    ''' <summary>
    ''' Holds one DataSet per custom view name for the life of this object. It is not a registered
    ''' property, so the field manager does not track it, and it is filled only through
    ''' GetCustomViewData.
    ''' </summary>
    Private _customViewData As New Dictionary(Of String, DataSet)

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Id comes from the AccountId column. Every lazy property below passes it as the key for its
    ''' own fetch, so those getters are only meaningful on an object built by GetObject.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Set at fetch time from the same two columns as AccountCode and AccountDescription, through
    ''' CommonCommands.FormatCodeAndDescription. It does not change if those values change.
    ''' </summary>
    Public ReadOnly Property AccountCodeAndDescription() As String
        Get
            Return GetProperty(_AccountCodeAndDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property AccountCode() As String
        Get
            Return GetProperty(_AccountCodeProperty)
        End Get
    End Property

    Public ReadOnly Property AccountDescription() As String
        Get
            Return GetProperty(_AccountDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return GetProperty(_IsActiveProperty)
        End Get
    End Property

    ''' <summary>
    ''' AccountType holds the numeric AccountTypeId, while AccountTypeName holds the display text
    ''' from a separate column. The two are loaded independently and are not cross-checked here.
    ''' </summary>
    Public ReadOnly Property AccountType() As Integer
        Get
            Return GetProperty(_AccountTypeProperty)
        End Get
    End Property

    Public ReadOnly Property AccountTypeName() As String
        Get
            Return GetProperty(_AccountTypeNameProperty)
        End Get
    End Property

    Public ReadOnly Property AlternativeCode() As String
        Get
            Return GetProperty(_AlternativeCodeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Only the combined tax code text is kept. The raw tax code and description are not exposed
    ''' separately.
    ''' </summary>
    Public ReadOnly Property TaxCodeAndDescription() As String
        Get
            Return GetProperty(_TaxCodeAndDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property AllowJournals() As Boolean
        Get
            Return GetProperty(_AllowJournalsProperty)
        End Get
    End Property

    Public ReadOnly Property AllowPurchases() As Boolean
        Get
            Return GetProperty(_AllowPurchasesProperty)
        End Get
    End Property

    Public ReadOnly Property AllowSales() As Boolean
        Get
            Return GetProperty(_AllowSalesProperty)
        End Get
    End Property

    Public ReadOnly Property AllowJobs() As Boolean
        Get
            Return GetProperty(_AllowJobsProperty)
        End Get
    End Property

    Public ReadOnly Property AllowService() As Boolean
        Get
            Return GetProperty(_AllowServiceProperty)
        End Get
    End Property

    Public ReadOnly Property AllowAutoPosting() As Boolean
        Get
            Return GetProperty(_AllowAutoPostingProperty)
        End Get
    End Property

    Public ReadOnly Property SortCodeAndDescription() As String
        Get
            Return GetProperty(_SortCodeAndDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property CreatedOn() As String
        Get
            Return GetProperty(_CreatedOnProperty)
        End Get
    End Property

    Public ReadOnly Property LastModifiedOn() As String
        Get
            Return GetProperty(_LastModifiedOnProperty)
        End Get
    End Property

    ''' <summary>
    ''' IsBank is loaded from the row like the bank fields below. The bank fields are read from the
    ''' row whether or not IsBank is set, so their values for non-bank accounts depend on what the
    ''' procedure returns.
    ''' </summary>
    Public ReadOnly Property IsBank() As Boolean
        Get
            Return GetProperty(_IsBankProperty)
        End Get
    End Property

    Public ReadOnly Property BankBranchNumber() As String
        Get
            Return GetProperty(_BankBranchNumberProperty)
        End Get
    End Property

    Public ReadOnly Property AccountNumber() As String
        Get
            Return GetProperty(_AccountNumberProperty)
        End Get
    End Property

    Public ReadOnly Property AccountName() As String
        Get
            Return GetProperty(_AccountNameProperty)
        End Get
    End Property

    Public ReadOnly Property BankName() As String
        Get
            Return GetProperty(_BankNameProperty)
        End Get
    End Property

    Public ReadOnly Property BranchName() As String
        Get
            Return GetProperty(_BranchNameProperty)
        End Get
    End Property

    Public ReadOnly Property BankShortCode() As String
        Get
            Return GetProperty(_BankShortCodeProperty)
        End Get
    End Property

    Public ReadOnly Property CurrencyCode() As String
        Get
            Return GetProperty(_CurrencyCodeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Built at fetch time as the description followed by the code in brackets. For example,
    ''' description Euro and code EUR give "Euro (EUR)".
    ''' </summary>
    Public ReadOnly Property CurrencyDescriptionAndCode() As String
        Get
            Return GetProperty(_CurrencyDescriptionAndCodeProperty)
        End Get
    End Property

    Public ReadOnly Property CurrencyValuationMethod() As String
        Get
            Return GetProperty(_CurrencyValuationMethodProperty)
        End Get
    End Property

    ''' <summary>
    ''' The document list is keyed by DocumentFolder, not by Id, so it depends on DocumentFolder
    ''' having been loaded by the fetch. FieldExists stays true once any value has been loaded, so
    ''' later reads reuse the first list. CallbackMethod can also fill this field.
    ''' </summary>
    Public ReadOnly Property Documents() As DocumentInfoList
        Get
            If Not FieldManager.FieldExists(_DocumentsProperty) Then
                LoadProperty(_DocumentsProperty, Common.Enquiry.DocumentInfoList(Of DocumentInfoList).GetList(DocumentFolder))
            End If

            Return GetProperty(_DocumentsProperty)
        End Get
    End Property

    Public ReadOnly Property DocumentFolder() As String
        Get
            Return GetProperty(_DocumentFolderProperty)
        End Get
    End Property

    Public ReadOnly Property Notes() As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
    End Property

    ''' <summary>
    ''' Lazy-load pattern shared by the history properties below. The first read fetches the object
    ''' for this Id and stores it, and every later read returns that stored instance. Newer database
    ''' changes are not seen until a new Account is fetched.
    ''' </summary>
    Public ReadOnly Property OrderHistory() As OrderHistory
        Get
            If Not FieldManager.FieldExists(_OrderHistoryProperty) Then
                LoadProperty(_OrderHistoryProperty, OrderHistory.GetObject(Me.Id))
            End If

            Return GetProperty(_OrderHistoryProperty)
        End Get
    End Property

    Public ReadOnly Property JournalHistory() As JournalHistory
        Get
            If Not FieldManager.FieldExists(_JournalHistoryProperty) Then
                LoadProperty(_JournalHistoryProperty, JournalHistory.GetObject(Me.Id))
            End If

            Return GetProperty(_JournalHistoryProperty)
        End Get
    End Property

    Public ReadOnly Property RequisitionHistory() As RequisitionHistory
        Get
            If Not FieldManager.FieldExists(_RequisitionHistoryProperty) Then
                LoadProperty(_RequisitionHistoryProperty, RequisitionHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_RequisitionHistoryProperty)
        End Get
    End Property

    Public ReadOnly Property PostingHistory() As PostingHistory
        Get
            If Not FieldManager.FieldExists(_PostingHistoryProperty) Then
                LoadProperty(_PostingHistoryProperty, PostingHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_PostingHistoryProperty)
        End Get
    End Property

    Public ReadOnly Property TransactionHistory() As TransactionHistory
        Get
            If Not FieldManager.FieldExists(_TransactionHistoryProperty) Then
                LoadProperty(_TransactionHistoryProperty, TransactionHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_TransactionHistoryProperty)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other histories, this fetch passes a second argument, False, together with the
    ''' Id.
    ''' </summary>
    Public ReadOnly Property CashbookHistory() As CashbookHistory
        Get
            If Not FieldManager.FieldExists(_CashbookHistoryProperty) Then
                LoadProperty(_CashbookHistoryProperty, CashbookHistory.GetObject(Me.Id, False))
            End If
            Return GetProperty(_CashbookHistoryProperty)
        End Get
    End Property

    ''' <summary>
    ''' Financial figures and charts are loaded separately with the same Id. Reading one does not
    ''' load the other.
    ''' </summary>
    Public ReadOnly Property Financial() As FinancialInfo
        Get
            If Not FieldManager.FieldExists(_FinancialProperty) Then
                LoadProperty(_FinancialProperty, FinancialInfo.GetObject(Me.Id))
            End If
            Return GetProperty(_FinancialProperty)
        End Get
    End Property

    Public ReadOnly Property Charts() As ChartInfo
        Get
            If Not FieldManager.FieldExists(_ChartsProperty) Then
                LoadProperty(_ChartsProperty, ChartInfo.GetObject(Me.Id))
            End If
            Return GetProperty(_ChartsProperty)
        End Get
    End Property

    ''' <summary>
    ''' Uses Id rather than Me.Id. Both refer to the same loaded account id.
    ''' </summary>
    Public ReadOnly Property ExtendedProperties As ExtendedPropertyInfoList
        Get
            If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyInfoList.GetList(Id))
            End If

            Return GetProperty(_ExtendedPropertiesProperty)
        End Get
    End Property

    ''' <summary>
    ''' Reminders are requested for this Id together with the GeneralLedger reminder type. The same
    ''' numeric id under another reminder type is a different key.
    ''' </summary>
    Public ReadOnly Property Reminders As Common.Enquiry.ReminderInfoList
        Get
            If Not FieldManager.FieldExists(_RemindersProperty) Then
                LoadProperty(_RemindersProperty, Common.Enquiry.ReminderInfoList.GetList(Me.Id, Enumerations.ReminderType.GeneralLedger))
            End If

            Return GetProperty(_RemindersProperty)
        End Get
    End Property

    Public ReadOnly Property BankReconciliationHistory As BankReconciliationHistory
        Get
            If Not FieldManager.FieldExists(_BankReconciliationProperty) Then
                LoadProperty(_BankReconciliationProperty, BankReconciliationHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_BankReconciliationProperty)
        End Get
    End Property

    Public ReadOnly Property BankTransactionHistory As BankTransactionHistory
        Get
            If Not FieldManager.FieldExists(_BankTransactionHistoryProperty) Then
                LoadProperty(_BankTransactionHistoryProperty, BankTransactionHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_BankTransactionHistoryProperty)
        End Get
    End Property

    Public ReadOnly Property IBAN As String
        Get
            Return GetProperty(_IBANProperty)
        End Get
    End Property

    Public ReadOnly Property SWIFT As String
        Get
            Return GetProperty(_SWIFTProperty)
        End Get
    End Property

    ''' <summary>
    ''' Reading this property loads the shared change log list if no other change log property has
    ''' done so. It then returns the string from the list's member of the same name.
    ''' </summary>
    Public ReadOnly Property ClearChangeLogHistory() As String
        Get
            If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                LoadProperty(_ChangeLogProperty, Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList).GetList(Me.Id))
            End If

            Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory
        End Get
    End Property

    ''' <summary>
    ''' Returns the change log as a single string, asking the list to render its entries in its
    ''' Descending order. Other properties share the cached list, so this never triggers a second
    ''' fetch.
    ''' </summary>
    Public ReadOnly Property ChangeLog() As String
        Get
            If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                LoadProperty(_ChangeLogProperty, Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList).GetList(Me.Id))
            End If

            Return GetProperty(_ChangeLogProperty).GetLog(Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList).ChangeLogOrder.Descending)
        End Get
    End Property

    Public ReadOnly Property ChangeLogHistory() As ChangeLogInfoList
        Get
            If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                LoadProperty(_ChangeLogProperty, Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList).GetList(Me.Id))
            End If

            Return GetProperty(_ChangeLogProperty)
        End Get
    End Property

    ''' <summary>
    ''' The document store is keyed by this Id together with the type GeneralLedger.Account, not
    ''' with this enquiry class. Entries are therefore looked up under that account type.
    ''' </summary>
    Public ReadOnly Property DocumentStore As DocumentStoreInfoList
        Get
            If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                LoadProperty(_DocumentStoreProperty, Common.Enquiry.DocumentStoreInfoList(Of DocumentStoreInfoList).GetList(Me.Id, GetType(GeneralLedger.Account)))
            End If

            Return GetProperty(_DocumentStoreProperty)
        End Get
    End Property

    Public ReadOnly Property ActivityHistory() As ActivityHistory
        Get
            If Not FieldManager.FieldExists(_ActivityHistoryProperty) Then
                LoadProperty(_ActivityHistoryProperty, ActivityHistory.GetObject(Me.Id))
            End If

            Return GetProperty(_ActivityHistoryProperty)
        End Get
    End Property

    ''' <summary>
    ''' Same first-read load as the other histories. The case file history is fetched for this Id
    ''' only once per object.
    ''' </summary>
    Public ReadOnly Property CaseFileHistory() As CaseFileHistory
        Get
            If Not FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                LoadProperty(_CaseFileHistoryProperty, CaseFileHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_CaseFileHistoryProperty)
        End Get
    End Property

    Public ReadOnly Property SavedTransactions() As AccountSavedTransactionHistory
        Get
            If Not FieldManager.FieldExists(_SavedTransactionsProperty) Then
                LoadProperty(_SavedTransactionsProperty, AccountSavedTransactionHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_SavedTransactionsProperty)
        End Get
    End Property

    ''' <summary>
    ''' Combined at fetch time from the AnalysisCode and AnalysisCodeDescription columns. Like the
    ''' other combined values, it is only a display string.
    ''' </summary>
    Public ReadOnly Property AnalysisCodeAndDescription() As String
        Get
            Return GetProperty(_AnalysisCodeAndDescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' The histories from here to the end of the region are service actions, invoices, deliveries
    ''' and quotes. Each makes its own separate call on first read, so opening several tabs costs
    ''' one fetch per tab.
    ''' </summary>
    Public ReadOnly Property ServiceActions() As AccountServiceActionHistory
        Get
            If Not FieldManager.FieldExists(_ServiceActionHistoryProperty) Then
                LoadProperty(_ServiceActionHistoryProperty, AccountServiceActionHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_ServiceActionHistoryProperty)
        End Get
    End Property

    Public ReadOnly Property InvoiceHistory() As AccountInvoiceHistory
        Get
            If Not FieldManager.FieldExists(_InvoiceHistoryProperty) Then
                LoadProperty(_InvoiceHistoryProperty, AccountInvoiceHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_InvoiceHistoryProperty)
        End Get
    End Property

    Public ReadOnly Property DeliveryHistory() As AccountDeliveryHistory
        Get
            If Not FieldManager.FieldExists(_DeliveryHistoryProperty) Then
                LoadProperty(_DeliveryHistoryProperty, AccountDeliveryHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_DeliveryHistoryProperty)
        End Get
    End Property

    Public ReadOnly Property QuoteHistory() As AccountQuoteHistory
        Get
            If Not FieldManager.FieldExists(_QuoteHistoryProperty) Then
                LoadProperty(_QuoteHistoryProperty, AccountQuoteHistory.GetObject(Me.Id))
            End If
            Return GetProperty(_QuoteHistoryProperty)
        End Get
    End Property

#End Region

#Region " Callback Methods "

    ''' <summary>
    ''' Has the shape of an asynchronous data portal completion handler. It stores e.Object as the
    ''' Documents value and raises PropertyChanged for that property so bound views re-read it. Once
    ''' it has run, the Documents getter sees the field as present and does not fetch again.
    ''' </summary>
    Private Sub CallbackMethod(Of T)(ByVal sender As Object, ByVal e As Csla.DataPortalResult(Of T))
        LoadProperty(_DocumentsProperty, e.Object)
        OnPropertyChanged(_DocumentsProperty.Name)
    End Sub

#End Region

#Region " Private Constructor "

    ''' <summary>
    ''' CSLA's data portal can still build the object through reflection, which is how GetObject
    ''' gets an instance before DataPortal_Fetch fills it.
    ''' </summary>
    Private Sub New()
        ' Require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Wraps the id in a SingleCriteria so the data portal routes the call to the DataPortal_Fetch
    ''' overload taking that criteria type. An id with no row makes the fetch throw
    ''' DoesNotExistException, so callers get either a filled account or an exception.
    ''' </summary>
    Public Shared Function GetObject(ByVal Id As Integer) As Account
        Return Csla.DataPortal.Fetch(Of Account)(New Csla.SingleCriteria(Of Account, Integer)(Id))
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads all scalar fields from the first row of the procedure's result. The lazy lists are not
    ''' touched here. Any field not loaded keeps its type's default when read.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of Account, Integer))

        ' The connection manager is obtained for the Platform connection type inside Using. It and
        ' the command are released when the fetch ends, including when the missing-row exception
        ' is thrown.
        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[gl].[getAccountEnquiry]"

                ' The criteria value is the id passed to GetObject and is sent as the only
                ' parameter.
                cmd.Parameters.AddWithValue("@AccountId", criteria.Value)
                Using sdr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    With sdr
                        ' Only the first row is read. If the procedure returns no rows, the
                        ' exception ends the fetch and the data portal returns no object.
                        If Not (.Read()) Then
                            Throw New Exception.DoesNotExistException(GetType(Account))
                        End If

                        LoadProperty(_IdProperty, .GetInteger("AccountId"))
                        LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                        LoadProperty(_AccountDescriptionProperty, .GetString("Description"))
                        ' The code and description columns are read twice, once for the separate
                        ' fields and once for this combined display value, so all three come from
                        ' the same row.
                        LoadProperty(_AccountCodeAndDescriptionProperty, CommonCommands.FormatCodeAndDescription(.GetString("AccountCode"), .GetString("Description")))
                        LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                        LoadProperty(_AccountTypeNameProperty, .GetString("AccountTypeName"))
                        LoadProperty(_AccountTypeProperty, .GetInteger("AccountTypeId"))
                        LoadProperty(_AlternativeCodeProperty, .GetString("AlternativeCode"))
                        ' Analysis, tax and sort code values are stored only in combined form,
                        ' using the shared formatter.
                        LoadProperty(_AnalysisCodeAndDescriptionProperty, CommonCommands.FormatCodeAndDescription(.GetString("AnalysisCode"), .GetString("AnalysisCodeDescription")))
                        LoadProperty(_TaxCodeAndDescriptionProperty, CommonCommands.FormatCodeAndDescription(.GetString("TaxCodeCode"), .GetString("TaxCodeDescription")))
                        LoadProperty(_AllowJournalsProperty, .GetBoolean("AllowJournal"))
                        LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
                        LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
                        LoadProperty(_AllowAutoPostingProperty, .GetBoolean("AllowAutoPosting"))
                        LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
                        LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
                        LoadProperty(_SortCodeAndDescriptionProperty, CommonCommands.FormatCodeAndDescription(.GetString("SortCodeCode"), .GetString("SortCodeDescription")))
                        LoadProperty(_NotesProperty, .GetString("Notes"))
                        LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                        ' Produces the user name, " - ", and the date in the current culture's
                        ' short date pattern. It uses the culture of the thread running the fetch,
                        ' which may be the server's.
                        LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                        LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))
                        LoadProperty(_IsBankProperty, .GetBoolean("IsBank"))
                        LoadProperty(_BankBranchNumberProperty, .GetString("BankBranchNumber"))
                        LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
                        LoadProperty(_AccountNameProperty, .GetString("AccountName"))
                        ' The currency description is loaded only inside this combined string,
                        ' while the code is also kept on its own below.
                        LoadProperty(_CurrencyDescriptionAndCodeProperty, String.Format("{0} ({1})", .GetString("CurrencyDescription"), .GetString("CurrencyCode")))
                        LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                        LoadProperty(_CurrencyValuationMethodProperty, .GetString("CurrencyValuationMethod"))
                        LoadProperty(_BankShortCodeProperty, .GetString("BankShortCode"))
                        LoadProperty(_BankNameProperty, .GetString("BankName"))
                        LoadProperty(_BranchNameProperty, .GetString("BranchName"))
                        LoadProperty(_AccountTypeProperty, .GetInteger("AccountTypeId"))
                        LoadProperty(_IBANProperty, .GetString("IBAN"))
                        LoadProperty(_SWIFTProperty, .GetString("SWIFT"))

                        sdr.NextResult()
                    End With
                End Using

            End Using

        End Using

    End Sub

#End Region

    ''' <summary>
    ''' Implements the custom view lookup with a cache keyed by info.Name. The first call for a name
    ''' fetches the data set for this Id and stores it, and later calls with the same name return
    ''' that DataSet even if other settings on info differ. If the fetch throws, nothing is added,
    ''' so the next call tries again.
    ''' </summary>
    Public Function GetCustomViewData(info As Admin.ExternalDataViewerInfo) As DataSet Implements ICustomViewData.GetCustomViewData
        If Not _customViewData.ContainsKey(info.Name) Then
            _customViewData.Add(info.Name, CustomView.GetCustomViewData(info, Me.Id))
        End If

        ' Always reads from the dictionary, so the caller gets the cached instance, and the
        ' DataSet returned for a name is the same object on every call.
        Return _customViewData(info.Name)
    End Function
End Class

End Namespace
