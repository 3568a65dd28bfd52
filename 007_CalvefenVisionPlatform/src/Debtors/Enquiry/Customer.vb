Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Enquiry
Imports System.Text

Namespace Debtors.Enquiry

    ''' <summary>
    ''' Read-only customer enquiry. The core fields come from one stored procedure call in
    ''' DataPortal_Fetch. Most related lists and histories are fetched separately on first read of
    ''' their property and then kept for the life of the instance.
    ''' </summary>
    <Serializable()>
    Public Class Customer
        Inherits CalvefenReadOnlyBase(Of Customer)
        Implements ICustomViewData

#Region "Property Registration"

        ''' <summary>
        ''' Registrations are Shared, so they run once for the type rather than per instance. Each
        ''' lambda supplies the registered name of the property that reads the field, and that name
        ''' is what CallbackMethod passes to OnPropertyChanged for Documents. A field registered
        ''' here but never loaded by DataPortal_Fetch or by a getter simply stays absent from
        ''' FieldManager.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Code is stored exactly as read from the Code column, with no formatting. FullName places
        ''' it in brackets after Name, so changing how Code is loaded also changes FullName.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Private Shared ReadOnly _TradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingName)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _ProspectiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Prospective)
        Private Shared ReadOnly _ReferenceNumberRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReferenceNumberRequired)
        Private Shared ReadOnly _Telephone1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone1)
        Private Shared ReadOnly _Telephone2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone2)
        Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)
        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
        Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalAddress)
        Private Shared ReadOnly _PostalAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalAddress)
        Private Shared ReadOnly _DeliveryAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryAddress)
        Private Shared ReadOnly _DeliveryInstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryInstructions)
        ''' <summary>
        ''' GroupId keeps the raw integer key, while the Group field registered next holds formatted
        ''' text. Code that needs to compare or look up groups should use GroupId rather than parse
        ''' Group.
        ''' </summary>
        Private Shared ReadOnly _GroupIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupId)
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
        ''' <summary>
        ''' CustomerDetails is the first of the fields that DataPortal_Fetch leaves unset. Its
        ''' getter fills it through a separate factory call keyed by Id on first read.
        ''' </summary>
        Private Shared ReadOnly _CustomerDetailsProperty As PropertyInfo(Of CustomerDetailInfo) = RegisterProperty(Of CustomerDetailInfo)(Function(c) c.CustomerDetails)
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territory)
        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industry)
        ''' <summary>
        ''' CreatedOn and LastModifiedOn are registered as String, not Date, because the fetch
        ''' stores the user name and the short date as one piece of text. The raw date values are
        ''' not kept anywhere in this class.
        ''' </summary>
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Private Shared ReadOnly _WebsiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Website)
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        ''' <summary>
        ''' Documents has two writers: its own getter, and CallbackMethod. CallbackMethod loads
        ''' whatever result object it receives into this same field and then raises a change
        ''' notification for it.
        ''' </summary>
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentInfoList) = RegisterProperty(Of DocumentInfoList)(Function(c) c.Documents)
        ''' <summary>
        ''' DocumentFolder is the lookup key for Documents. Every other lazily loaded field in this
        ''' class is keyed by Id instead.
        ''' </summary>
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Private Shared ReadOnly _OutlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OutlookFolder)
        Private Shared ReadOnly _ContactsProperty As PropertyInfo(Of ContactInfoList) = RegisterProperty(Of ContactInfoList)(Function(c) c.Contacts)
        ''' <summary>
        ''' JournalHistory and CashbookHistory are the two histories whose factory calls take a
        ''' second Boolean argument. Their getters pass False for it.
        ''' </summary>
        Private Shared ReadOnly _JournalHistoryProperty As PropertyInfo(Of JournalHistory) = RegisterProperty(Of JournalHistory)(Function(c) c.JournalHistory)
        Private Shared ReadOnly _QuoteHistoryProperty As PropertyInfo(Of SalesQuoteHistory) = RegisterProperty(Of SalesQuoteHistory)(Function(c) c.QuoteHistory)
        Private Shared ReadOnly _OrderHistoryProperty As PropertyInfo(Of SalesOrderHistory) = RegisterProperty(Of SalesOrderHistory)(Function(c) c.OrderHistory)
        Private Shared _SalesPickHistoryProperty As PropertyInfo(Of SalesPickHistory) = RegisterProperty(Of SalesPickHistory)(Function(c) c.SalesPickHistory)
        Private Shared ReadOnly _DeliveryHistoryProperty As PropertyInfo(Of SalesDeliveryHistory) = RegisterProperty(Of SalesDeliveryHistory)(Function(c) c.DeliveryHistory)
        Private Shared ReadOnly _InvoiceHistoryProperty As PropertyInfo(Of SalesInvoiceHistory) = RegisterProperty(Of SalesInvoiceHistory)(Function(c) c.InvoiceHistory)
        ''' <summary>
        ''' This field is registered under the name AllocateStock, which differs from the
        ''' AllocateStockHistory type it holds. Its getter is the only one here that uses
        ''' GetObjectByCustomer.
        ''' </summary>
        Private Shared ReadOnly _AllocateStockProperty As PropertyInfo(Of AllocateStockHistory) = RegisterProperty(Of AllocateStockHistory)(Function(c) c.AllocateStock)
        Private Shared ReadOnly _TransactionHistoryProperty As PropertyInfo(Of TransactionHistory) = RegisterProperty(Of TransactionHistory)(Function(c) c.TransactionHistory)
        Private Shared ReadOnly _CashbookHistoryProperty As PropertyInfo(Of CashbookHistory) = RegisterProperty(Of CashbookHistory)(Function(c) c.CashbookHistory)
        Private Shared ReadOnly _ContractEnquiryProperty As PropertyInfo(Of ContractEnquiry) = RegisterProperty(Of ContractEnquiry)(Function(c) c.ContractEnquiry)
        Private Shared ReadOnly _FinancialProperty As PropertyInfo(Of FinancialInfo) = RegisterProperty(Of FinancialInfo)(Function(c) c.Financial)
        Private Shared ReadOnly _PricesProperty As PropertyInfo(Of SpecialPriceInfoList) = RegisterProperty(Of SpecialPriceInfoList)(Function(c) c.Prices)
        Private Shared ReadOnly _ChartsProperty As PropertyInfo(Of ChartInfo) = RegisterProperty(Of ChartInfo)(Function(c) c.Charts)
        ''' <summary>
        ''' CreditHold stores the formatted text from FormatCreditHold, not the individual stop
        ''' flags.
        ''' </summary>
        Private Shared ReadOnly _CreditHoldProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreditHold)
        ''' <summary>
        ''' CreditHoldReason is loaded from its own column, apart from the five stop flags. It can
        ''' therefore hold a reason while CreditHold reads None, or be empty while activities are
        ''' stopped.
        ''' </summary>
        Private Shared ReadOnly _CreditHoldReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreditHoldReason)
        Private Shared ReadOnly _OffsetProperty As PropertyInfo(Of Offset) = RegisterProperty(Of Offset)(Function(c) c.Offset)
        Private Shared ReadOnly _PeriodicBillsProperty As PropertyInfo(Of PeriodicBills) = RegisterProperty(Of PeriodicBills)(Function(c) c.PeriodicBills)
        ''' <summary>
        ''' This field and the seven withholding and voluntary fields after it are copied straight
        ''' from the main row. Nothing in this class derives one of them from another or compares
        ''' the minimum and maximum thresholds.
        ''' </summary>
        Private Shared ReadOnly _WithholdingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WithholdingMethod)
        Private Shared ReadOnly _WithholdingRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingRate)
        Private Shared ReadOnly _WithholdingMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingMinimumThreshold)
        Private Shared ReadOnly _WithholdingMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingMaximumThreshold)
        Private Shared ReadOnly _VoluntaryUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.VoluntaryUsed)
        Private Shared ReadOnly _VoluntaryRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryRate)
        Private Shared ReadOnly _VoluntaryMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryMinimumThreshold)
        Private Shared ReadOnly _VoluntaryMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryMaximumThreshold)
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyInfoList) = RegisterProperty(Of ExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of ReminderInfoList) = RegisterProperty(Of ReminderInfoList)(Function(c) c.Reminders)
        Private Shared ReadOnly _StatementsProperty As PropertyInfo(Of StatementArchive) = RegisterProperty(Of StatementArchive)(Function(c) c.Statements)
        Private Shared ReadOnly _SavedTransactionHistoryProperty As PropertyInfo(Of SalesSavedTransactionHistory) = RegisterProperty(Of SalesSavedTransactionHistory)(Function(c) c.SavedTransactionHistory)
        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)
        ''' <summary>
        ''' The field name says ChangeLog, but its lambda registers the name ChangeLogHistory.
        ''' ClearChangeLogHistory, ChangeLog and ChangeLogHistory all read this single field.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of ChangeLogInfoList) = RegisterProperty(Of ChangeLogInfoList)(Function(c) c.ChangeLogHistory)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _DefaultSalesLocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DefaultSalesLocation)
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentative)
        ''' <summary>
        ''' CustomerBranches is the only object-typed field loaded inside DataPortal_Fetch. Every
        ''' fetch therefore runs the branch query, even when the branches are never read.
        ''' </summary>
        Private Shared ReadOnly _CustomerBranchesProperty As PropertyInfo(Of CustomerBranchInfoList) = RegisterProperty(Of CustomerBranchInfoList)(Function(c) c.CustomerBranches)
        Private Shared ReadOnly _DeliveryAccountRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DeliveryAccountRequired)
        Private Shared ReadOnly _InvoiceAccountRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.InvoiceAccountRequired)
        ''' <summary>
        ''' A HeadOfficeId of 0 makes the fetch store an empty string in HeadOffice instead of a
        ''' formatted code and name.
        ''' </summary>
        Private Shared ReadOnly _HeadOfficeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.HeadOfficeId)
        Private Shared ReadOnly _HeadOfficeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.HeadOffice)
        Private Shared ReadOnly _ActivityHistoryProperty As PropertyInfo(Of ActivityHistory) = RegisterProperty(Of ActivityHistory)(Function(c) c.ActivityHistory)
        Private Shared ReadOnly _CaseFileHistoryProperty As PropertyInfo(Of CaseFileHistory) = RegisterProperty(Of CaseFileHistory)(Function(c) c.CaseFileHistory)
        Private Shared ReadOnly _ServiceHistoryProperty As PropertyInfo(Of ServiceHistory) = RegisterProperty(Of ServiceHistory)(Function(c) c.ServiceHistory)
        Private Shared ReadOnly _SaleHistoryProperty As PropertyInfo(Of SaleHistory) = RegisterProperty(Of SaleHistory)(Function(c) c.SaleHistory)
        Private Shared ReadOnly _CustomerAppointmentsProperty As PropertyInfo(Of CustomerSchedulerEnquiry) = RegisterProperty(Of CustomerSchedulerEnquiry)(Function(c) c.CustomerAppointments)
        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of ProductInfoList) = RegisterProperty(Of ProductInfoList)(Function(c) c.Products)
        ''' <summary>
        ''' Every object-typed field registered in this region, except CustomerBranches, is filled
        ''' by its own getter on first read. Each does this through FieldExists followed by
        ''' LoadProperty.
        ''' </summary>
        Private Shared ReadOnly _DeliveryMethodsProperty As PropertyInfo(Of DeliveryMethodInfoList) = RegisterProperty(Of DeliveryMethodInfoList)(Function(c) c.DeliveryMethods)

#End Region

#Region "Properties"
#Region "Data Properties"


#Disable Warning BC42510
        ''' <summary>
        ''' Id overrides the base member and is read by every lazy loader, so it must be loaded
        ''' before any of them run.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' The value comes from the CustomerId column of the fetched row. Because
                ' DataPortal_Fetch throws when there is no row, a returned Customer never reaches
                ' callers without this field being loaded.
                Return GetProperty(_IdProperty)
            End Get
        End Property
#Enable Warning BC42510


        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

        ''' <summary>
        ''' FullName has no registered field. It is rebuilt from Name and Code on every read, so it
        ''' always matches those two values.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                ' Combines the two loaded fields as "Name (Code)". For example, Name North Depot
                ' and Code ND1 give "North Depot (ND1)".
                Return String.Format("{0} ({1})", Name, Code)
            End Get
        End Property

        Public ReadOnly Property TradingName() As String
            Get
                Return GetProperty(_TradingNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Active and Prospective come from the separate IsActive and IsProspective columns. This
        ''' class sets no rule that links the two flags.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Public ReadOnly Property Prospective() As Boolean
            Get
                Return GetProperty(_ProspectiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' The value is read from the ReferenceNumberRequired column as a plain Boolean. Nothing in
        ''' this class acts on it.
        ''' </summary>
        Public ReadOnly Property ReferenceNumberRequired() As Boolean
            Get
                Return GetProperty(_ReferenceNumberRequiredProperty)
            End Get
        End Property

        Public ReadOnly Property Telephone1() As String
            Get
                Return GetProperty(_Telephone1Property)
            End Get
        End Property

        Public ReadOnly Property Telephone2() As String
            Get
                Return GetProperty(_Telephone2Property)
            End Get
        End Property

        Public ReadOnly Property Fax() As String
            Get
                Return GetProperty(_FaxProperty)
            End Get
        End Property

        Public ReadOnly Property Email() As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
        End Property

        Public ReadOnly Property PhysicalAddress() As String
            Get
                Return GetProperty(_PhysicalAddressProperty)
            End Get
        End Property

        Public ReadOnly Property PostalAddress() As String
            Get
                Return GetProperty(_PostalAddressProperty)
            End Get
        End Property

        ''' <summary>
        ''' DeliveryAddress is not a single address. It is the text built from every row of the
        ''' second result set: each delivery code with its address, and a blank line after each
        ''' entry.
        ''' </summary>
        Public ReadOnly Property DeliveryAddress() As String
            Get
                Return GetProperty(_DeliveryAddressProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryInstructions() As String
            Get
                Return GetProperty(_DeliveryInstructionsProperty)
            End Get
        End Property

        Public ReadOnly Property GroupId() As Integer
            Get
                Return GetProperty(_GroupIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Group holds the output of FormatCodeAndDescription applied to the group code and
        ''' description columns, not the bare code.
        ''' </summary>
        Public ReadOnly Property Group() As String
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Public ReadOnly Property CustomerDetails As CustomerDetailInfo
            Get
                ' Lazy load: FieldExists is false until the first read, so each lazy property in
                ' this class costs one fetch per instance. Later reads return the cached object
                ' even if the database has changed since.
                If Not FieldManager.FieldExists(_CustomerDetailsProperty) Then
                    ' Id is read here, so this and every other Id-keyed getter relies on
                    ' DataPortal_Fetch having loaded _IdProperty first.
                    LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(Id))
                End If
                Return GetProperty(_CustomerDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' SortCode holds formatted code-and-description text, not just the sort code column. Code
        ''' that needs the bare code cannot recover it from this field alone.
        ''' </summary>
        Public ReadOnly Property SortCode() As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Territory and Industry hold only the description columns. Group, SortCode and
        ''' AnalysisCode, by contrast, combine code and description.
        ''' </summary>
        Public ReadOnly Property Territory() As String
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
        End Property

        Public ReadOnly Property Industry() As String
            Get
                Return GetProperty(_IndustryProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedOn() As String
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        Public ReadOnly Property Website() As String
            Get
                Return GetProperty(_WebsiteProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedOn() As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Public ReadOnly Property Documents() As DocumentInfoList
            Get
                ' Once CallbackMethod has loaded this field, FieldExists is already true here.
                ' This getter then returns that result without calling DocumentInfoList.GetList.
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    ' Documents depend on DocumentFolder, not Id. DocumentFolder is loaded in the
                    ' fetch, so it is set before this can run.
                    LoadProperty(_DocumentsProperty, DocumentInfoList.GetList(DocumentFolder))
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

        Public ReadOnly Property OutlookFolder() As String
            Get
                Return GetProperty(_OutlookFolderProperty)
            End Get
        End Property

        Public ReadOnly Property Contacts As ContactInfoList
            Get
                If Not FieldManager.FieldExists(_ContactsProperty) Then
                    ' If GetList throws, LoadProperty is never reached, so the field stays absent
                    ' and the next read tries the fetch again. The same holds for every lazily
                    ' loaded getter in this class.
                    LoadProperty(_ContactsProperty, ContactInfoList.GetList(Id))
                End If
                Return GetProperty(_ContactsProperty)
            End Get
        End Property

        Public ReadOnly Property JournalHistory() As JournalHistory
            Get
                If Not FieldManager.FieldExists(_JournalHistoryProperty) Then
                    ' The False argument is passed through unchanged; what it selects is decided
                    ' inside JournalHistory.GetObject. Whatever result first loads this field is
                    ' the one kept for this instance.
                    LoadProperty(_JournalHistoryProperty, JournalHistory.GetObject(Id, False))
                End If
                Return GetProperty(_JournalHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property QuoteHistory() As SalesQuoteHistory
            Get
                If Not FieldManager.FieldExists(_QuoteHistoryProperty) Then
                    ' Quote, order, pick, delivery and invoice histories are each fetched
                    ' independently. Reading one does not load any of the others.
                    LoadProperty(_QuoteHistoryProperty, SalesQuoteHistory.GetObject(Id))
                End If
                Return GetProperty(_QuoteHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property OrderHistory() As SalesOrderHistory
            Get
                If Not FieldManager.FieldExists(_OrderHistoryProperty) Then
                    LoadProperty(_OrderHistoryProperty, SalesOrderHistory.GetObject(Id))
                End If
                Return GetProperty(_OrderHistoryProperty)
            End Get
        End Property


        Public ReadOnly Property SalesPickHistory As SalesPickHistory
            Get
                If Not FieldManager.FieldExists(_SalesPickHistoryProperty) Then
                    ' Like the other sales histories, this field is keyed by Id and filled by a
                    ' single GetObject call the first time the property is read.
                    LoadProperty(_SalesPickHistoryProperty, SalesPickHistory.GetObject(Id))
                End If
                Return GetProperty(_SalesPickHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryHistory() As SalesDeliveryHistory
            Get
                If Not FieldManager.FieldExists(_DeliveryHistoryProperty) Then
                    LoadProperty(_DeliveryHistoryProperty, SalesDeliveryHistory.GetObject(Id))
                End If
                Return GetProperty(_DeliveryHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property InvoiceHistory() As SalesInvoiceHistory
            Get
                If Not FieldManager.FieldExists(_InvoiceHistoryProperty) Then
                    LoadProperty(_InvoiceHistoryProperty, SalesInvoiceHistory.GetObject(Id))
                End If
                Return GetProperty(_InvoiceHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property AllocateStock() As AllocateStockHistory
            Get
                If Not FieldManager.FieldExists(_AllocateStockProperty) Then
                    ' Stock allocation is looked up by customer through GetObjectByCustomer rather
                    ' than GetObject.
                    LoadProperty(_AllocateStockProperty, AllocateStockHistory.GetObjectByCustomer(Id))
                End If
                Return GetProperty(_AllocateStockProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionHistory() As TransactionHistory
            Get
                If Not FieldManager.FieldExists(_TransactionHistoryProperty) Then
                    ' TransactionHistory is cached after its first read. Transactions posted later
                    ' are not shown until a new Customer is fetched through GetObject.
                    LoadProperty(_TransactionHistoryProperty, TransactionHistory.GetObject(Id))
                End If
                Return GetProperty(_TransactionHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property CashbookHistory() As CashbookHistory
            Get
                If Not FieldManager.FieldExists(_CashbookHistoryProperty) Then
                    ' As with JournalHistory, the second Boolean argument is passed as False. Its
                    ' meaning lies in CashbookHistory.GetObject.
                    LoadProperty(_CashbookHistoryProperty, CashbookHistory.GetObject(Id, False))
                End If
                Return GetProperty(_CashbookHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property ContractEnquiry() As ContractEnquiry
            Get
                If Not FieldManager.FieldExists(_ContractEnquiryProperty) Then
                    LoadProperty(_ContractEnquiryProperty, ContractEnquiry.GetObject(Id))
                End If
                Return GetProperty(_ContractEnquiryProperty)
            End Get
        End Property

        Public ReadOnly Property Financial() As FinancialInfo
            Get
                If Not FieldManager.FieldExists(_FinancialProperty) Then
                    ' Financial figures are taken at the time of the first read of this property,
                    ' not at the time of the fetch. Two reads on one instance always return the
                    ' same cached object.
                    LoadProperty(_FinancialProperty, FinancialInfo.GetObject(Id))
                End If
                Return GetProperty(_FinancialProperty)
            End Get
        End Property

        Public ReadOnly Property Prices() As SpecialPriceInfoList
            Get
                If Not FieldManager.FieldExists(_PricesProperty) Then
                    ' Prices is a list keyed by the customer Id. It is loaded through GetList
                    ' rather than GetObject, like Contacts and Products.
                    LoadProperty(_PricesProperty, SpecialPriceInfoList.GetList(Id))
                End If
                Return GetProperty(_PricesProperty)
            End Get
        End Property

        Public ReadOnly Property Charts As ChartInfo
            Get
                If Not FieldManager.FieldExists(_ChartsProperty) Then
                    ' Charts is loaded by its own factory call keyed by Id, independently of
                    ' Financial and TransactionHistory.
                    LoadProperty(_ChartsProperty, ChartInfo.GetObject(Id))
                End If
                Return GetProperty(_ChartsProperty)
            End Get
        End Property

        Public ReadOnly Property CreditHold() As String
            Get
                ' CreditHold is never empty after a fetch, because FormatCreditHold returns None
                ' when no flag is set and otherwise a comma-separated list of stopped activities.
                Return GetProperty(_CreditHoldProperty)
            End Get
        End Property

        Public ReadOnly Property CreditHoldReason() As String
            Get
                Return GetProperty(_CreditHoldReasonProperty)
            End Get
        End Property


        Public ReadOnly Property Offset() As Offset
            Get
                If Not FieldManager.FieldExists(_OffsetProperty) Then
                    ' Offset is keyed by Id and cached after the first read, like the other lazily
                    ' loaded objects.
                    LoadProperty(_OffsetProperty, Offset.GetObject(Id))
                End If
                Return GetProperty(_OffsetProperty)
            End Get
        End Property

        Public ReadOnly Property PeriodicBills() As PeriodicBills
            Get
                If Not FieldManager.FieldExists(_PeriodicBillsProperty) Then
                    ' The type is qualified with its Platform.Debtors namespace in this call.
                    LoadProperty(_PeriodicBillsProperty, PeriodicBills.GetObject(Id))
                End If
                Return GetProperty(_PeriodicBillsProperty)
            End Get
        End Property

        Public ReadOnly Property WithholdingMethod() As String
            Get
                ' WithholdingMethod is the raw text of the WithholdingMethod column. The rate and
                ' threshold values that follow are stored as Decimal without rounding.
                Return GetProperty(_WithholdingMethodProperty)
            End Get
        End Property

        Public ReadOnly Property WithholdingRate() As Decimal
            Get
                Return GetProperty(_WithholdingRateProperty)
            End Get
        End Property

        Public ReadOnly Property WithholdingMinimumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingMinimumThresholdProperty)
            End Get
        End Property

        Public ReadOnly Property WithholdingMaximumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingMaximumThresholdProperty)
            End Get
        End Property

        Public ReadOnly Property VoluntaryUsed() As Boolean
            Get
                ' VoluntaryUsed is a separate flag. The voluntary rate and thresholds are loaded
                ' whether or not it is set.
                Return GetProperty(_VoluntaryUsedProperty)
            End Get
        End Property

        Public ReadOnly Property VoluntaryRate() As Decimal
            Get
                Return GetProperty(_VoluntaryRateProperty)
            End Get
        End Property

        Public ReadOnly Property VoluntaryMinimumThreshold() As Decimal
            Get
                Return GetProperty(_VoluntaryMinimumThresholdProperty)
            End Get
        End Property

        Public ReadOnly Property VoluntaryMaximumThreshold() As Decimal
            Get
                Return GetProperty(_VoluntaryMaximumThresholdProperty)
            End Get
        End Property


        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyInfoList
            Get
                If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    ' The extended property list is keyed only by the customer Id. It is loaded
                    ' with the same check-then-load pattern as the other lists.
                    LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyInfoList.GetList(Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Public ReadOnly Property Reminders() As ReminderInfoList
            Get
                If Not FieldManager.FieldExists(_RemindersProperty) Then
                    ' Only reminders of the Customer reminder type are loaded for this id.
                    LoadProperty(_RemindersProperty, ReminderInfoList.GetList(Id, Platform.Core.Enumerations.ReminderType.Customer))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property

        Public ReadOnly Property Statements() As StatementArchive
            Get
                If Not FieldManager.FieldExists(_StatementsProperty) Then
                    ' The statement archive is fetched once per instance. Statements produced
                    ' later appear only after a new fetch.
                    LoadProperty(_StatementsProperty, StatementArchive.GetObject(Id))
                End If
                Return GetProperty(_StatementsProperty)
            End Get
        End Property

        Public ReadOnly Property SavedTransactionHistory() As SalesSavedTransactionHistory
            Get
                If Not FieldManager.FieldExists(_SavedTransactionHistoryProperty) Then
                    ' This getter loads the saved sales transactions for this Id, separately from
                    ' TransactionHistory.
                    LoadProperty(_SavedTransactionHistoryProperty, SalesSavedTransactionHistory.GetObject(Id))
                End If
                Return GetProperty(_SavedTransactionHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentStore As DocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    ' This passes the Platform.Debtors.Customer type, not this enquiry class,
                    ' which is also named Customer.
                    LoadProperty(_DocumentStoreProperty, DocumentStoreInfoList.GetList(Id, GetType(Platform.Debtors.Customer)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property

        Public ReadOnly Property ClearChangeLogHistory As String
            Get
                ' ClearChangeLogHistory, ChangeLog and ChangeLogHistory share one field, so
                ' whichever is read first loads the list for all three.
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If
                ' This returns one member of the shared change-log list, not the list itself.
                ' Reading it first still loads the whole list for ChangeLog and ChangeLogHistory.
                Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory
            End Get
        End Property

        Public ReadOnly Property ChangeLog As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If
                ' Returns the log as text with the entries in descending order.
                Return GetProperty(_ChangeLogProperty).GetLog(ChangeLogInfoList.ChangeLogOrder.Descending)
            End Get
        End Property

        Public ReadOnly Property ChangeLogHistory As ChangeLogInfoList
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If
                ' This returns the same list object that ClearChangeLogHistory and ChangeLog read
                ' from, so all three reflect one fetch.
                Return GetProperty(_ChangeLogProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCode() As String
            Get
                ' AnalysisCode holds formatted text built from the analysis code and description
                ' columns during the fetch.
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Public ReadOnly Property DefaultSalesLocation() As String
            Get
                Return GetProperty(_DefaultSalesLocationProperty)
            End Get
        End Property

        Public ReadOnly Property SalesRepresentative() As String
            Get
                ' SalesRepresentative pairs the representative code with the name column rather
                ' than a description column.
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' This has no lazy load because DataPortal_Fetch always fills it.
        ''' </summary>
        Public ReadOnly Property CustomerBranches As CustomerBranchInfoList
            Get
                Return GetProperty(_CustomerBranchesProperty)
            End Get
        End Property
        Public ReadOnly Property DeliveryAccountRequired() As Boolean
            Get
                ' The delivery and invoice account flags are plain Booleans from the main row.
                ' They do not depend on the branch list loaded in the same fetch.
                Return GetProperty(_DeliveryAccountRequiredProperty)
            End Get
        End Property

        Public ReadOnly Property InvoiceAccountRequired() As Boolean
            Get
                Return GetProperty(_InvoiceAccountRequiredProperty)
            End Get
        End Property

        Public ReadOnly Property HeadOfficeId() As Integer
            Get
                Return GetProperty(_HeadOfficeIdProperty)
            End Get
        End Property

        Public ReadOnly Property HeadOffice() As String
            Get
                ' HeadOffice is empty when HeadOfficeId is 0. Otherwise it holds the formatted
                ' head office code and name.
                Return GetProperty(_HeadOfficeProperty)
            End Get
        End Property

        Public ReadOnly Property ActivityHistory() As ActivityHistory
            Get
                If Not FieldManager.FieldExists(_ActivityHistoryProperty) Then
                    ' Activity, case file, service and sale histories are separate objects. Each
                    ' one is loaded only when its own property is read.
                    LoadProperty(_ActivityHistoryProperty, ActivityHistory.GetObject(Id))
                End If
                Return GetProperty(_ActivityHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property CaseFileHistory() As CaseFileHistory
            Get
                If Not FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                    LoadProperty(_CaseFileHistoryProperty, CaseFileHistory.GetObject(Id))
                End If
                Return GetProperty(_CaseFileHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property ServiceHistory() As ServiceHistory
            Get
                If Not FieldManager.FieldExists(_ServiceHistoryProperty) Then
                    LoadProperty(_ServiceHistoryProperty, ServiceHistory.GetObject(Id))
                End If
                Return GetProperty(_ServiceHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property SaleHistory() As SaleHistory
            Get
                If Not FieldManager.FieldExists(_SaleHistoryProperty) Then
                    LoadProperty(_SaleHistoryProperty, SaleHistory.GetObject(Id))
                End If
                Return GetProperty(_SaleHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property CustomerAppointments As CustomerSchedulerEnquiry
            Get
                If Not FieldManager.FieldExists(_CustomerAppointmentsProperty) Then
                    ' Appointments come from a scheduler enquiry keyed by the customer Id and
                    ' cached like the histories.
                    LoadProperty(_CustomerAppointmentsProperty, CustomerSchedulerEnquiry.GetObject(Id))
                End If
                Return GetProperty(_CustomerAppointmentsProperty)
            End Get
        End Property

        Public ReadOnly Property Products As ProductInfoList
            Get
                If Not FieldManager.FieldExists(_ProductsProperty) Then
                    LoadProperty(_ProductsProperty, ProductInfoList.GetList(Id))
                End If
                Return GetProperty(_ProductsProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryMethods As DeliveryMethodInfoList
            Get
                If Not FieldManager.FieldExists(_DeliveryMethodsProperty) Then
                    ' DeliveryMethods is the last lazily loaded list. It follows the same check,
                    ' load and return steps as the others.
                    LoadProperty(_DeliveryMethodsProperty, DeliveryMethodInfoList.GetList(Id))
                End If
                Return GetProperty(_DeliveryMethodsProperty)
            End Get
        End Property
#End Region
#End Region

#Region "Methods"

        ''' <summary>
        ''' Per-instance cache of custom view results, keyed only by the viewer name.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)

        ''' <summary>
        ''' e.Object is typed as T, not DocumentInfoList, so the property info is cast to
        ''' IPropertyInfo to select the untyped LoadProperty overload.
        ''' </summary>
        Private Sub CallbackMethod(Of T)(sender As Object, e As Csla.DataPortalResult(Of T))

            ' Only the Documents field is set here, whatever T is.
            LoadProperty(DirectCast(_DocumentsProperty, Csla.Core.IPropertyInfo), e.Object)
            'Need to fire the property changed event to get the grid to refresh. 
            OnPropertyChanged(_DocumentsProperty.Name)

        End Sub

        ''' <summary>
        ''' The data portal can still create instances through this non-public constructor before it
        ''' calls DataPortal_Fetch. Outside code must go through GetObject.
        ''' </summary>
        Private Sub New()
            ' require use of Factory methods
        End Sub

        ''' <summary>
        ''' This is the only way to get an instance, since the constructor is private. The id is
        ''' wrapped in a SingleCriteria so the data portal routes the call to DataPortal_Fetch.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As Customer
            ' A missing customer reaches the caller as an exception from this call, not as
            ' Nothing. CSLA normally wraps exceptions raised in DataPortal_Fetch in a
            ' DataPortalException.
            Return DataPortal.Fetch(Of Customer)(New SingleCriteria(Of Customer, Integer)(Id))
        End Function

        ''' <summary>
        ''' Runs on the data portal side. Fields are loaded with LoadProperty, which bypasses
        ''' authorization and rules, as suits a read-only object.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Customer, Integer))

            ' The connection is chosen by the Platform connection type, so the stored procedure is
            ' run against that database.
            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    ' The procedure returns two result sets: the customer row first, then its
                    ' delivery addresses.
                    cmd.CommandText = "[dr].[getCustomerEnquiry]"

                    ' AddWithValue infers the SQL type from the Integer value of criteria.Value,
                    ' so the parameter is sent as an int.
                    cmd.Parameters.AddWithValue("@CustomerId", criteria.Value)

                    ' The reader, command and connection manager are all disposed by these nested
                    ' Using blocks, even when the missing-row exception is thrown.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Inside this With block every Get call reads the current row of this
                        ' reader. After NextResult, the same calls read the delivery address rows.
                        With dr

                            ' A customer id with no row in the first result set raises
                            ' DoesNotExistException, so callers never get a Customer with a zero
                            ' Id and blank fields.
                            If Not .Read Then Throw New DoesNotExistException(GetType(Customer))

                            ' Id is set from the CustomerId column of the row, not copied from
                            ' criteria.Value. The branch list call and all later lazy loads use
                            ' this loaded value.
                            LoadProperty(_IdProperty, .GetInteger("CustomerId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_NameProperty, .GetString("Name"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            ' DocumentFolder must be loaded here because the Documents getter
                            ' reads it instead of Id.
                            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                            LoadProperty(_OutlookFolderProperty, .GetString("OutlookFolder"))
                            LoadProperty(_RemarksProperty, .GetString("Remarks"))
                            ' GroupId is loaded as a number here, and Group is built from separate
                            ' code and description columns a few lines below.
                            LoadProperty(_GroupIdProperty, .GetInteger("GroupId"))
                            ' Industry and Territory take only their description columns, with no
                            ' code part.
                            LoadProperty(_IndustryProperty, .GetString("IndustryDescription"))
                            LoadProperty(_TerritoryProperty, .GetString("TerritoryDescription"))
                            ' Group, sort code, analysis code, sales location, sales
                            ' representative and head office are stored already formatted from
                            ' code and description, so no separate code field exists for them
                            ' here.
                            LoadProperty(_GroupProperty, CommonCommands.FormatCodeAndDescription(.GetString("GroupCode"), .GetString("GroupDescription")))
                            LoadProperty(_SortCodeProperty, CommonCommands.FormatCodeAndDescription(.GetString("SortCodeCode"), .GetString("SortCodeDescription")))
                            LoadProperty(_DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                            LoadProperty(_Telephone1Property, .GetString("Telephone1"))
                            LoadProperty(_Telephone2Property, .GetString("Telephone2"))
                            LoadProperty(_FaxProperty, .GetString("Fax"))
                            LoadProperty(_EmailProperty, .GetString("Email"))
                            LoadProperty(_TradingNameProperty, .GetString("TradingName"))
                            ' The IsActive and IsProspective columns feed the Active and
                            ' Prospective properties.
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_ProspectiveProperty, .GetBoolean("IsProspective"))
                            LoadProperty(_WebsiteProperty, .GetString("Website"))

                            ' The withholding and voluntary values are copied as stored, with
                            ' Decimal keeping the precision returned by the reader.
                            LoadProperty(_WithholdingMethodProperty, .GetString("WithholdingMethod"))
                            LoadProperty(_WithholdingRateProperty, .GetDecimal("WithholdingRate"))
                            LoadProperty(_WithholdingMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                            LoadProperty(_WithholdingMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))
                            LoadProperty(_VoluntaryUsedProperty, .GetBoolean("VoluntaryUsed"))
                            LoadProperty(_VoluntaryRateProperty, .GetDecimal("VoluntaryRate"))
                            LoadProperty(_VoluntaryMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                            LoadProperty(_VoluntaryMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))

                            ' ReferenceNumberRequired is read as a Boolean column and not used
                            ' elsewhere in this class.
                            LoadProperty(_ReferenceNumberRequiredProperty, .GetBoolean("ReferenceNumberRequired"))

                            ' The physical and postal addresses are each stored as one formatted
                            ' string from five columns.
                            LoadProperty(_PhysicalAddressProperty, CommonCommands.FormatAddress(.GetString("PhysicalStreet"), .GetString("PhysicalSuburb"), .GetString("PhysicalState"), .GetString("PhysicalPostCode"), .GetString("PhysicalCountry")))
                            LoadProperty(_PostalAddressProperty, CommonCommands.FormatAddress(.GetString("PostalStreet"), .GetString("PostalSuburb"), .GetString("PostalState"), .GetString("PostalPostCode"), .GetString("PostalCountry")))

                            ' The five stop flags are passed in a fixed order, and that order sets
                            ' the order of the words in the CreditHold text.
                            LoadProperty(_CreditHoldProperty, FormatCreditHold(.GetBoolean("StopOrders"), .GetBoolean("StopInvoices"), .GetBoolean("StopDeliveries"), .GetBoolean("StopJobs"), .GetBoolean("StopService")))
                            ' The reason is loaded on its own, so its text does not depend on
                            ' which stop flags are set.
                            LoadProperty(_CreditHoldReasonProperty, .GetString("CreditHoldReason"))

                            LoadProperty(_AnalysisCodeProperty, CommonCommands.FormatCodeAndDescription(.GetString("AnalysisCodeCode"), .GetString("AnalysisCodeDescription")))
                            LoadProperty(_DefaultSalesLocationProperty, CommonCommands.FormatCodeAndDescription(.GetString("SalesLocationCode"), .GetString("SalesLocationDescription")))
                            ' The representative uses the SalesRepresentativeName column as the
                            ' description part of the formatted text.
                            LoadProperty(_SalesRepresentativeProperty, CommonCommands.FormatCodeAndDescription(.GetString("SalesRepresentativeCode"), .GetString("SalesRepresentativeName")))
                            LoadProperty(_DeliveryAccountRequiredProperty, .GetBoolean("DeliveryAccountRequired"))
                            LoadProperty(_InvoiceAccountRequiredProperty, .GetBoolean("InvoiceAccountRequired"))
                            ' A HeadOfficeId of 0 here causes the next statement to skip
                            ' formatting and store an empty HeadOffice.
                            LoadProperty(_HeadOfficeIdProperty, .GetInteger("HeadOfficeId"))
                            ' This reads the HeadOfficeId property, so it must stay below the line
                            ' that loads that field; moved above it, HeadOfficeId would still be 0
                            ' and HeadOffice would always be empty. A HeadOfficeId of 0 gives an
                            ' empty string rather than a formatted code and name.
                            LoadProperty(_HeadOfficeProperty, If(HeadOfficeId = 0, String.Empty, CommonCommands.FormatCodeAndDescription(.GetString("HeadOfficeCode"), .GetString("HeadOfficeName"))))

                            ' Branches are loaded here during the fetch, not on first read like
                            ' the other lists, so CustomerBranches needs no existence check. The
                            ' call reads the Id property, so it must come after CustomerId is
                            ' loaded.
                            LoadProperty(_CustomerBranchesProperty, CustomerBranchInfoList.GetList(Id))
                            ' Gives "creator - date", with the date in the current culture's short
                            ' date pattern, so the text depends on the culture of the thread that
                            ' runs the fetch.
                            LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                            ' Same "user - short date" form as CreatedOn.
                            LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))

                            ' The second result set holds one row per delivery address. If it has
                            ' no rows, DeliveryAddress is an empty string.
                            .NextResult()
                            ' A single builder collects every delivery row. It is converted and
                            ' loaded only after the loop, so DeliveryAddress is set once.
                            Dim result As New StringBuilder

                            ' Rows are appended in the order the procedure returns them; no
                            ' sorting is done here.
                            While .Read()
                                ' Trim makes an address of only spaces or line breaks count as
                                ' empty, so only the delivery code is written for that entry.
                                Dim address As String = CommonCommands.FormatAddress(.GetString("Street"), .GetString("Suburb"), .GetString("State"), .GetString("PostCode"), .GetString("Country")).Trim()
                                ' Each entry is the delivery code, then the address if there is
                                ' one, then a blank line. For example, a code MAIN with an address
                                ' and a code DOCK with none give "MAIN", the address, a blank
                                ' line, "DOCK", and a blank line, so the text always ends with a
                                ' blank line.
                                result.AppendLine(.GetString("DeliveryCode"))
                                If Not String.IsNullOrEmpty(address) Then
                                    result.AppendLine(address)
                                End If
                                result.AppendLine()
                            End While
                            ' This is loaded even when the loop ran zero times, so the field
                            ' always exists after a successful fetch and is then an empty string.
                            LoadProperty(_DeliveryAddressProperty, result.ToString())

                        End With

                    End Using

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Builds a comma-separated list of the stopped activities in the order Orders, Invoices,
        ''' Deliveries, Jobs, Service. For example, only stopInvoices and stopJobs set gives
        ''' "Invoices, Jobs", and all five set gives "Orders, Invoices, Deliveries, Jobs, Service".
        ''' </summary>
        Private Function FormatCreditHold(ByVal stopOrders As Boolean, ByVal stopInvoices As Boolean, ByVal stopDeliveries As Boolean, stopJobs As Boolean, stopService As Boolean) As String
            ' The builder's current content decides, before each later append, whether a separator
            ' is needed.
            Dim creditHold As New StringBuilder
            ' Orders is written first and needs no separator test, because the builder is always
            ' empty at this point.
            If stopOrders Then
                creditHold.Append("Orders")
            End If
            If stopInvoices Then
                ' The separator is added only when something is already written, so there is never
                ' a leading comma whatever flags are set.
                creditHold.AppendFormat("{0}Invoices", If(String.IsNullOrEmpty(creditHold.ToString), String.Empty, ", "))
            End If
            ' For example, with stopOrders and stopDeliveries set, the builder already holds
            ' Orders, so this appends a comma and Deliveries, giving "Orders, Deliveries".
            If stopDeliveries Then
                creditHold.AppendFormat("{0}Deliveries", If(String.IsNullOrEmpty(creditHold.ToString), String.Empty, ", "))
            End If
            If stopJobs Then
                creditHold.AppendFormat("{0}Jobs", If(String.IsNullOrEmpty(creditHold.ToString), String.Empty, ", "))
            End If
            ' Service is always last, so with only stopJobs and stopService set the result is
            ' "Jobs, Service".
            If stopService Then
                creditHold.AppendFormat("{0}Service", If(String.IsNullOrEmpty(creditHold.ToString), String.Empty, ", "))
            End If
            ' With no flag set the result is "None", never an empty string.
            If creditHold.Length = 0 Then
                ' This is reached only when all five flags are False, since each True flag appends
                ' a non-empty word.
                creditHold.Append("None")
            End If
            Return creditHold.ToString
        End Function

        ''' <summary>
        ''' Each viewer name is fetched once per Customer instance. A later call with the same Name
        ''' returns the cached DataSet even if other members of info differ.
        ''' </summary>
        Public Function GetCustomViewData(info As ExternalDataViewerInfo) As DataSet Implements ICustomViewData.GetCustomViewData
            ' Keys use the default comparer, which is case-sensitive, so names that differ only in
            ' case are fetched and cached separately. A Name of Nothing makes ContainsKey throw.
            If Not _customViewData.ContainsKey(info.Name) Then
                ' If CustomView.GetCustomViewData throws, nothing is added and the next call with
                ' that name tries again. Any value it returns, including Nothing, is cached.
                _customViewData.Add(info.Name, CustomView.GetCustomViewData(info, Id))
            End If
            ' Every caller gets the same cached DataSet object, so changes one caller makes to it
            ' are seen by later calls on this instance.
            Return _customViewData(info.Name)
        End Function

#End Region

    End Class

End Namespace
