' Builds a read-only enquiry view of one service item on CSLA. GetObject goes through the data
' portal to DataPortal_Fetch, which runs one stored procedure and loads the header fields from its
' first row. Most related data is not fetched there: histories, pictures, documents, reminders,
' financials, meters and appointments each load on the first read of their property. That load is
' keyed by the Id set during the fetch, and the result is cached in the field manager. Instances
' therefore work only after a fetch, and the private constructor makes the data portal the only
' creator. Custom viewer data sets are cached separately, per viewer name.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception

Namespace Service.Enquiry
    ''' <summary>
    ''' Serializable so the data portal can move the object between tiers. A child already read is
    ''' part of the field manager's state. One never read stays absent and loads on first access,
    ''' wherever the object then lives.
    ''' </summary>
    <Serializable()>
    Public Class ServiceItem
        Inherits CalvefenReadOnlyBase(Of ServiceItem)
        Implements ICustomViewData

#Region "Fields"

        ''' <summary>
        ''' Each registration ties a property name to a slot in the CSLA field manager. The lambda
        ''' only names the public property and is not run to read a value. Every slot from here down
        ''' to Model is filled by DataPortal_Fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Private Shared ReadOnly _UniqueIdentifierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UniqueIdentifier)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        ''' <summary>
        ''' CreatedOn and LastModifiedOn are display strings, not dates, because the fetch merges a
        ''' user name and a date into one value. They can't be sorted or compared as dates.
        ''' </summary>
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
        ''' <summary>
        ''' CustomerId keeps the raw key, while Customer and InvoiceCustomer hold formatted
        ''' code-and-description text. Any lookup of the customer has to use this field.
        ''' </summary>
        Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)
        Private Shared ReadOnly _InvoiceCustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InvoiceCustomer)
        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Product)
        Private Shared ReadOnly _FixedAssetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAsset)
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)
        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)
        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
        Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalAddress)
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        Private Shared ReadOnly _ModelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Model)

        ''' <summary>
        ''' DocumentFolder, OutlookFolder and Notes are filled by the fetch. Every other slot from
        ''' here down is loaded by its own getter, so FieldManager.FieldExists stays false for it
        ''' until that getter first runs.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyInfoList) = RegisterProperty(Of ExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
        ''' <summary>
        ''' This one slot serves ChangeLog, ChangeLogHistory and ClearChangeLogHistory. Whichever of
        ''' them is read first does the single load, and the other two reuse it.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of ChangeLogInfoList) = RegisterProperty(Of ChangeLogInfoList)(Function(c) c.ChangeLogHistory)
        Private Shared ReadOnly _CaseFileHistoryProperty As PropertyInfo(Of CaseFileHistory) = RegisterProperty(Of CaseFileHistory)(Function(c) c.CaseFileHistory)
        Private Shared ReadOnly _ActivityHistoryProperty As PropertyInfo(Of ActivityHistory) = RegisterProperty(Of ActivityHistory)(Function(c) c.ActivityHistory)
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureInfoList) = RegisterProperty(Of PictureInfoList)(Function(c) c.Pictures)
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentInfoList) = RegisterProperty(Of DocumentInfoList)(Function(c) c.Documents)
        ''' <summary>
        ''' DocumentFolder is both a displayed value and the lookup key for Documents, so the fetch
        ''' must have loaded it before Documents is read.
        ''' </summary>
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)
        Private Shared ReadOnly _OutlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OutlookFolder)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of ReminderInfoList) = RegisterProperty(Of ReminderInfoList)(Function(c) c.Reminders)

        Private Shared ReadOnly _FinancialProperty As PropertyInfo(Of FinancialInfo) = RegisterProperty(Of FinancialInfo)(Function(c) c.Financial)
        Private Shared ReadOnly _TransactionHistoryProperty As PropertyInfo(Of TransactionHistory) = RegisterProperty(Of TransactionHistory)(Function(c) c.TransactionHistory)
        Private Shared ReadOnly _SavedTransactionsProperty As PropertyInfo(Of ServiceItemSavedTransactionHistory) = RegisterProperty(Of ServiceItemSavedTransactionHistory)(Function(c) c.SavedTransactions)
        Private Shared ReadOnly _QuoteHistoryProperty As PropertyInfo(Of ServiceItemQuoteHistory) = RegisterProperty(Of ServiceItemQuoteHistory)(Function(c) c.QuoteHistory)
        Private Shared ReadOnly _RequisitionHistoryProperty As PropertyInfo(Of ServiceItemRequisitionHistory) = RegisterProperty(Of ServiceItemRequisitionHistory)(Function(c) c.RequisitionHistory)
        Private Shared ReadOnly _OrderHistoryProperty As PropertyInfo(Of ServiceItemOrderHistory) = RegisterProperty(Of ServiceItemOrderHistory)(Function(c) c.OrderHistory)
        Private Shared ReadOnly _DeliveryHistoryProperty As PropertyInfo(Of ServiceItemDeliveryHistory) = RegisterProperty(Of ServiceItemDeliveryHistory)(Function(c) c.DeliveryHistory)
        Private Shared ReadOnly _InvoiceHistoryProperty As PropertyInfo(Of ServiceItemInvoiceHistory) = RegisterProperty(Of ServiceItemInvoiceHistory)(Function(c) c.InvoiceHistory)
        Private Shared ReadOnly _ServiceActionHistoryProperty As PropertyInfo(Of ServiceItemServiceActionHistory) = RegisterProperty(Of ServiceItemServiceActionHistory)(Function(c) c.ServiceActionHistory)
        Private Shared ReadOnly _JournalHistoryProperty As PropertyInfo(Of ServiceItemJournalHistory) = RegisterProperty(Of ServiceItemJournalHistory)(Function(c) c.JournalHistory)

        Private Shared ReadOnly _ContractEnquiryProperty As PropertyInfo(Of ContractEnquiry) = RegisterProperty(Of ContractEnquiry)(Function(c) c.ContractEnquiry)


        'Meters property
        Private Shared ReadOnly _ServiceItemMetersProperty As PropertyInfo(Of ServiceItemMeterEnquiry) = RegisterProperty(Of ServiceItemMeterEnquiry)(Function(c) c.ServiceItemMeters)

        'Service Requests
        Private Shared ReadOnly _ServiceRequestsProperty As PropertyInfo(Of ServiceItemServiceRequests) = RegisterProperty(Of ServiceItemServiceRequests)(Function(c) c.ServiceRequests)

        'Meter Billing History
        Private Shared ReadOnly _MeterReadingsProperty As PropertyInfo(Of ServiceItemMeterReadingHistory) = RegisterProperty(Of ServiceItemMeterReadingHistory)(Function(c) c.MeterReadings)
        Private Shared ReadOnly _MeterBillingsProperty As PropertyInfo(Of ServiceItemMeterBillingHistory) = RegisterProperty(Of ServiceItemMeterBillingHistory)(Function(c) c.MeterBillings)
        Private Shared ReadOnly _MeterServicesProperty As PropertyInfo(Of ServiceItemMeterServicingHistory) = RegisterProperty(Of ServiceItemMeterServicingHistory)(Function(c) c.MeterServices)

        'Time Sheets
        Private Shared ReadOnly _TimeSheetsProperty As PropertyInfo(Of ServiceItemTimeSheetHistory) = RegisterProperty(Of ServiceItemTimeSheetHistory)(Function(c) c.TimeSheets)

        'StockTransfer History
        Private Shared ReadOnly _StockTransferHistoryProperty As PropertyInfo(Of ServiceItemStockTransferHistory) = RegisterProperty(Of ServiceItemStockTransferHistory)(Function(c) c.StockTransfers)

        'Appointments
        Private Shared ReadOnly _ServiceItemAppointmentsProperty As PropertyInfo(Of ServiceItemSchedulerEnquiry) = RegisterProperty(Of ServiceItemSchedulerEnquiry)(Function(c) c.ServiceItemAppointments)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Overrides the base class's Id. Every lazy getter below passes this value as its lookup
        ''' key, except Documents, which uses DocumentFolder.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property UniqueIdentifier As String
            Get
                Return GetProperty(_UniqueIdentifierProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the IsActive column during the fetch.
        ''' </summary>
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedOn As String
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedOn As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the service group's code and description combined into one display string, not a
        ''' key.
        ''' </summary>
        Public ReadOnly Property Group As String
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Public ReadOnly Property CustomerId As Integer
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
        End Property

        Public ReadOnly Property Customer As String
            Get
                Return GetProperty(_CustomerProperty)
            End Get
        End Property

        Public ReadOnly Property InvoiceCustomer As String
            Get
                Return GetProperty(_InvoiceCustomerProperty)
            End Get
        End Property

        Public ReadOnly Property Product As String
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property


        Public ReadOnly Property FixedAsset As String
            Get
                Return GetProperty(_FixedAssetProperty)
            End Get
        End Property


        ''' <summary>
        ''' Filled from the ContactName column, so this is the contact's name, not the item's own
        ''' code or description.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property


        Public ReadOnly Property Telephone As String
            Get
                Return GetProperty(_TelephoneProperty)
            End Get
        End Property

        Public ReadOnly Property Mobile As String
            Get
                Return GetProperty(_MobileProperty)
            End Get
        End Property

        Public ReadOnly Property Email As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built during the fetch from five separate address columns by FormatAddress. The
        ''' individual parts are not kept on the object.
        ''' </summary>
        Public ReadOnly Property PhysicalAddress As String
            Get
                Return GetProperty(_PhysicalAddressProperty)
            End Get
        End Property

        Public ReadOnly Property SortCode As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        Public ReadOnly Property Model As String
            Get
                Return GetProperty(_ModelProperty)
            End Get
        End Property

        ''' <summary>
        ''' The lazy pattern used by every collection below. The first read checks FieldExists,
        ''' loads the child through its factory and stores it with LoadProperty. Later reads return
        ''' the cached instance with no further call.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties As ExtendedPropertyInfoList
            Get
                If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    ' LoadProperty fits a read-only object: it stores the value directly, without
                    ' the authorization and rule checks of SetProperty.
                    LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyInfoList.GetList(Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the ClearChangeLogHistory member of the cached change-log list, not the list
        ''' itself.
        ''' </summary>
        Public ReadOnly Property ClearChangeLogHistory As String
            Get
                ' If ChangeLog or ChangeLogHistory already loaded the change log, this check skips
                ' the load and reuses their list.
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If

                Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory
            End Get
        End Property

        Public ReadOnly Property ChangeLog As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If

                ' Asks the shared list for its log text in Descending order. Callers that need
                ' another order must work from ChangeLogHistory.
                Return GetProperty(_ChangeLogProperty).GetLog(ChangeLogInfoList.ChangeLogOrder.Descending)
            End Get
        End Property

        Public ReadOnly Property ChangeLogHistory As ChangeLogInfoList
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty)
            End Get
        End Property

        Public ReadOnly Property CaseFileHistory As CaseFileHistory
            Get
                If Not FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                    LoadProperty(_CaseFileHistoryProperty, CaseFileHistory.GetObject(Id))
                End If
                Return GetProperty(_CaseFileHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property ActivityHistory As ActivityHistory
            Get
                If Not FieldManager.FieldExists(_ActivityHistoryProperty) Then
                    LoadProperty(_ActivityHistoryProperty, ActivityHistory.GetObject(Id))
                End If
                Return GetProperty(_ActivityHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property Pictures As PictureInfoList
            Get
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    ' The type passed is the ServiceItem in the Service namespace, not this
                    ' enquiry class, so the list is selected by Id together with that type.
                    ' Replacing it with GetType(ServiceItem) here would name this enquiry class
                    ' instead.
                    LoadProperty(_PicturesProperty, PictureInfoList.GetList(Id, GetType(Global.Calvefen.Vision.Platform.Service.ServiceItem)))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property

        Public ReadOnly Property Documents As DocumentInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    ' Keyed by the folder string read in the fetch, not by Id. Two items with the
                    ' same DocumentFolder therefore get lists for the same folder.
                    LoadProperty(_DocumentsProperty, DocumentInfoList.GetList(DocumentFolder))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentFolder As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentStore As DocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    ' Uses the same key pair as Pictures: Id plus the ServiceItem type from the
                    ' Service namespace.
                    LoadProperty(_DocumentStoreProperty, DocumentStoreInfoList.GetList(Id, GetType(Global.Calvefen.Vision.Platform.Service.ServiceItem)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property

        Public ReadOnly Property OutlookFolder As String
            Get
                Return GetProperty(_OutlookFolderProperty)
            End Get
        End Property

        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Public ReadOnly Property Reminders As ReminderInfoList
            Get
                If Not FieldManager.FieldExists(_RemindersProperty) Then
                    ' The ServiceItem reminder type is passed with Id, so the list is selected by
                    ' both values.
                    LoadProperty(_RemindersProperty, ReminderInfoList.GetList(Id, Enumerations.ReminderType.ServiceItem))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Each property from here on costs a separate fetch on its first read. A screen that binds
        ''' many of them at once triggers one load per property.
        ''' </summary>
        Public ReadOnly Property Financial As FinancialInfo
            Get
                If Not FieldManager.FieldExists(_FinancialProperty) Then
                    LoadProperty(_FinancialProperty, FinancialInfo.GetObject(Id))
                End If
                Return GetProperty(_FinancialProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionHistory As TransactionHistory
            Get
                If Not FieldManager.FieldExists(_TransactionHistoryProperty) Then
                    LoadProperty(_TransactionHistoryProperty, TransactionHistory.GetObject(Id))
                End If
                Return GetProperty(_TransactionHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property SavedTransactions As ServiceItemSavedTransactionHistory
            Get
                If Not FieldManager.FieldExists(_SavedTransactionsProperty) Then
                    LoadProperty(_SavedTransactionsProperty, ServiceItemSavedTransactionHistory.GetObject(Id))
                End If

                Return GetProperty(_SavedTransactionsProperty)
            End Get
        End Property

        Public ReadOnly Property QuoteHistory As ServiceItemQuoteHistory
            Get
                If Not FieldManager.FieldExists(_QuoteHistoryProperty) Then
                    LoadProperty(_QuoteHistoryProperty, ServiceItemQuoteHistory.GetObject(Id))
                End If
                Return GetProperty(_QuoteHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property RequisitionHistory As ServiceItemRequisitionHistory
            Get
                If Not FieldManager.FieldExists(_RequisitionHistoryProperty) Then
                    LoadProperty(_RequisitionHistoryProperty, ServiceItemRequisitionHistory.GetObject(Id))
                End If
                Return GetProperty(_RequisitionHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property OrderHistory As ServiceItemOrderHistory
            Get
                If Not FieldManager.FieldExists(_OrderHistoryProperty) Then
                    LoadProperty(_OrderHistoryProperty, ServiceItemOrderHistory.GetObject(Id))
                End If
                Return GetProperty(_OrderHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryHistory As ServiceItemDeliveryHistory
            Get
                If Not FieldManager.FieldExists(_DeliveryHistoryProperty) Then
                    LoadProperty(_DeliveryHistoryProperty, ServiceItemDeliveryHistory.GetObject(Id))
                End If
                Return GetProperty(_DeliveryHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property InvoiceHistory As ServiceItemInvoiceHistory
            Get
                If Not FieldManager.FieldExists(_InvoiceHistoryProperty) Then
                    LoadProperty(_InvoiceHistoryProperty, ServiceItemInvoiceHistory.GetObject(Id))
                End If
                Return GetProperty(_InvoiceHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property ServiceActionHistory As ServiceItemServiceActionHistory
            Get
                If Not FieldManager.FieldExists(_ServiceActionHistoryProperty) Then
                    LoadProperty(_ServiceActionHistoryProperty, ServiceItemServiceActionHistory.GetObject(Id))
                End If

                Return GetProperty(_ServiceActionHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property JournalHistory As ServiceItemJournalHistory
            Get
                If Not FieldManager.FieldExists(_JournalHistoryProperty) Then
                    LoadProperty(_JournalHistoryProperty, ServiceItemJournalHistory.GetObject(Id))
                End If

                Return GetProperty(_JournalHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' The contract enquiry is fetched with the service item's Id, not with any contract key
        ''' held on this object.
        ''' </summary>
        Public ReadOnly Property ContractEnquiry As ContractEnquiry
            Get
                If Not FieldManager.FieldExists(_ContractEnquiryProperty) Then
                    LoadProperty(_ContractEnquiryProperty, ContractEnquiry.GetObject(Id))
                End If

                Return GetProperty(_ContractEnquiryProperty)
            End Get
        End Property

        Public ReadOnly Property ServiceItemMeters As ServiceItemMeterEnquiry
            Get
                If Not FieldManager.FieldExists(_ServiceItemMetersProperty) Then
                    LoadProperty(_ServiceItemMetersProperty, ServiceItemMeterEnquiry.GetObject(Id))
                End If

                Return GetProperty(_ServiceItemMetersProperty)
            End Get
        End Property

        Public ReadOnly Property ServiceRequests As ServiceItemServiceRequests
            Get
                If Not FieldManager.FieldExists(_ServiceRequestsProperty) Then
                    LoadProperty(_ServiceRequestsProperty, ServiceItemServiceRequests.GetObject(Id))
                End If

                Return GetProperty(_ServiceRequestsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Meter readings, billings and servicing each have their own slot and load, so reading one
        ''' does not load the others.
        ''' </summary>
        Public ReadOnly Property MeterReadings As ServiceItemMeterReadingHistory
            Get
                If Not FieldManager.FieldExists(_MeterReadingsProperty) Then
                    LoadProperty(_MeterReadingsProperty, ServiceItemMeterReadingHistory.GetObject(Id))
                End If

                Return GetProperty(_MeterReadingsProperty)
            End Get
        End Property

        Public ReadOnly Property MeterBillings As ServiceItemMeterBillingHistory
            Get
                If Not FieldManager.FieldExists(_MeterBillingsProperty) Then
                    LoadProperty(_MeterBillingsProperty, ServiceItemMeterBillingHistory.GetObject(Id))
                End If

                Return GetProperty(_MeterBillingsProperty)
            End Get
        End Property

        Public ReadOnly Property MeterServices As ServiceItemMeterServicingHistory
            Get
                If Not FieldManager.FieldExists(_MeterServicesProperty) Then
                    LoadProperty(_MeterServicesProperty, ServiceItemMeterServicingHistory.GetObject(Id))
                End If

                Return GetProperty(_MeterServicesProperty)
            End Get
        End Property

        Public ReadOnly Property TimeSheets As ServiceItemTimeSheetHistory
            Get
                If Not FieldManager.FieldExists(_TimeSheetsProperty) Then
                    LoadProperty(_TimeSheetsProperty, ServiceItemTimeSheetHistory.GetObject(Id))
                End If

                Return GetProperty(_TimeSheetsProperty)
            End Get
        End Property

        ''' <summary>
        ''' The slot is named _StockTransferHistoryProperty, but its registration lambda names
        ''' StockTransfers, and that is the property name the field manager uses.
        ''' </summary>
        Public ReadOnly Property StockTransfers As ServiceItemStockTransferHistory
            Get
                If Not FieldManager.FieldExists(_StockTransferHistoryProperty) Then
                    LoadProperty(_StockTransferHistoryProperty, ServiceItemStockTransferHistory.GetObject(Id))
                End If
                Return GetProperty(_StockTransferHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Appointments for this item, loaded on first read by Id like the other enquiry children.
        ''' </summary>
        Public ReadOnly Property ServiceItemAppointments As ServiceItemSchedulerEnquiry
            Get
                If Not FieldManager.FieldExists(_ServiceItemAppointmentsProperty) Then
                    LoadProperty(_ServiceItemAppointmentsProperty, ServiceItemSchedulerEnquiry.GetObject(Id))
                End If

                Return GetProperty(_ServiceItemAppointmentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Handler shaped for an asynchronous data-portal result. It puts e.Object into the
        ''' Documents slot and then notifies listeners that Documents changed.
        ''' </summary>
        Private Sub CallbackMethod(Of T)(sender As Object, e As DataPortalResult(Of T))
            ' Both arguments are cast to non-generic types so the untyped LoadProperty overload
            ' accepts a result of any T.
            LoadProperty(DirectCast(_DocumentsProperty, Csla.Core.IPropertyInfo), DirectCast(e.Object, Object))
            ' The notification is raised by hand because LoadProperty does not raise
            ' PropertyChanged itself. Without it, bound views would keep showing the old Documents
            ' value.
            OnPropertyChanged(_DocumentsProperty.Name)
        End Sub

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Private, so instances come only from the data portal through GetObject. The lazy getters
        ''' depend on the Id that the fetch loads.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Shared Methods"

        ''' <summary>
        ''' Wraps Id in a SingleCriteria so the data portal dispatches to the matching
        ''' DataPortal_Fetch overload. A missing item makes that method throw DoesNotExistException,
        ''' which reaches the caller through the data portal.
        ''' </summary>
        Public Shared Function GetObject(Id As Integer) As ServiceItem
            Return DataPortal.Fetch(Of ServiceItem)(New SingleCriteria(Of ServiceItem, Integer)(Id))
        End Function

#End Region

#Region "Data Access"

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ServiceItem, Integer))
            ' Opens the platform connection through the connection manager. The nested Using
            ' blocks dispose the reader, command and context in that order, including when the
            ' not-found exception is thrown.
            Using ctx = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The Get calls below read columns by name, so those names must match what
                    ' this procedure returns.
                    cmd.CommandText = "[sv].[getServiceItemEnquiry]"
                    cmd.Parameters.AddWithValue("@ServiceItemId", criteria.Value)

                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With reader
                            ' Only the first row is read. An empty result raises
                            ' DoesNotExistException, and any further rows are ignored.
                            If Not .Read Then Throw New DoesNotExistException(GetType(ServiceItem))

                            ' Id is loaded first among the fields because every lazy getter keys
                            ' its child on it.
                            LoadProperty(_IdProperty, .GetInteger("ServiceItemId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_UniqueIdentifierProperty, .GetString("UniqueIdentifier"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            ' Column names and property names differ here: ContactName feeds Name
                            ' and EmailAddress feeds Email, as IsActive fed Active above.
                            LoadProperty(_NameProperty, .GetString("ContactName"))
                            LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                            LoadProperty(_MobileProperty, .GetString("Mobile"))
                            LoadProperty(_EmailProperty, .GetString("EmailAddress"))


                            ' Produces text such as "<CreatedBy> - <short date>". The {1:d}
                            ' specifier uses the current culture's short date pattern and drops
                            ' the time of day. The last-modified value below uses the same format.
                            LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                            LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))
                            ' The raw customer key, kept beside the formatted Customer text loaded
                            ' further down.
                            LoadProperty(_CustomerIdProperty, .GetInteger("CustomerId"))
                            ' Stored during the fetch so that the Documents getter has its key
                            ' before it first runs.
                            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                            LoadProperty(_OutlookFolderProperty, .GetString("OutlookFolder"))
                            ' Street, Suburb, State, Postcode and Country are passed to
                            ' FormatAddress, and only its single result string is kept.
                            LoadProperty(_PhysicalAddressProperty, Commands.CommonCommands.FormatAddress(.GetString("Street"), .GetString("Suburb"), .GetString("State"), .GetString("Postcode"), .GetString("Country")))

                            ' Each lookup from here on is stored as one string made from a code
                            ' column and a description column. The separate codes are discarded,
                            ' so CustomerId is the only related key the object keeps.
                            LoadProperty(_GroupProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("ServiceGroupCode"), .GetString("ServiceGroupDescription")))
                            LoadProperty(_CustomerProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("CustomerCode"), .GetString("CustomerName")))
                            LoadProperty(_InvoiceCustomerProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("InvoiceCustomerCode"), .GetString("InvoiceCustomerName")))
                            LoadProperty(_ProductProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("ProductCode"), .GetString("ProductDescription")))
                            LoadProperty(_FixedAssetProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("FixedAssetCode"), .GetString("FixedAssetDescription")))
                            LoadProperty(_SortCodeProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("SortCodeCode"), .GetString("SortCodeDescription")))
                            LoadProperty(_ModelProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("ModelCode"), .GetString("ModelDescription")))


                        End With
                    End Using
                End Using
            End Using
        End Sub
#End Region

#Region "Custom View"

        ''' <summary>
        ''' Per-object cache of viewer data sets, keyed by viewer Name. It is a plain field, not a
        ''' registered property, so the field manager does not track it.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)
        ''' <summary>
        ''' Fetches the data set through CustomView only the first time a viewer Name is asked for
        ''' on this object. Later calls with the same Name get the cached set, even if the other
        ''' info settings differ.
        ''' </summary>
        Public Function GetCustomViewData(info As Admin.ExternalDataViewerInfo) As DataSet Implements ICustomViewData.GetCustomViewData
            ' A Nothing Name makes ContainsKey throw ArgumentNullException, since Dictionary keys
            ' can't be null.
            If Not _customViewData.ContainsKey(info.Name) Then
                _customViewData.Add(info.Name, CustomView.GetCustomViewData(info, Id))
            End If

            ' Returns the cached DataSet instance itself, so changes a caller makes to it are seen
            ' by later calls for the same Name.
            Return _customViewData(info.Name)
        End Function

#End Region
    End Class
End Namespace
