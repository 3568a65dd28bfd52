' Read-only enquiry object for one service model, fetched by its integer Id through the CSLA data
' portal. GetObject routes to DataPortal_Fetch, which runs one stored procedure and fills the
' scalar fields from the first row. It then fills the bulletin, error and product lists from the
' next three result sets, in that order. Most other child lists and enquiries are not loaded at
' fetch time: each getter fetches its own data, keyed on Id, the first time it is read. The field
' manager keeps the result for later reads. Custom view data sets are cached per instance in a
' dictionary keyed by viewer name.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Service.Enquiry

    ''' <summary>
    ''' Marked serializable so the object and its loaded fields can be moved by the CSLA data
    ''' portal. It also implements ICustomViewData, so external data viewers can ask it for data
    ''' sets tied to this service model's Id.
    ''' </summary>
    <Serializable()> _
    Public Class ServiceModel
        Inherits CalvefenReadOnlyBase(Of ServiceModel)
        Implements Calvefen.Vision.Platform.Enquiry.ICustomViewData

#Region " Business Methods "

        ''' <summary>
        ''' Overrides the base Id. It is set only by DataPortal_Fetch, from the ServiceModelId
        ''' column. Every lazily loaded child below passes this value as its key, so it must be
        ''' loaded before any of them is read.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds display text, not a DateTime. DataPortal_Fetch builds it from the CreatedBy and
        ''' CreatedOn columns, so callers cannot sort or compare it as a date.
        ''' </summary>
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As String
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built the same way as CreatedOn, from the LastModifiedBy and LastModifiedOn columns.
        ''' </summary>
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _MakeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Make)
        Public ReadOnly Property Make() As String
            Get
                Return GetProperty(_MakeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, so a missing year stays Nothing. DataPortal_Fetch reads it with
        ''' GetNullableInteger rather than GetInteger.
        ''' </summary>
        Private Shared ReadOnly _YearProperty As PropertyInfo(Of System.Nullable(Of Integer)) = RegisterProperty(Of System.Nullable(Of Integer))(Function(c) c.Year)
        Public ReadOnly Property Year() As System.Nullable(Of Integer)
            Get
                Return GetProperty(_YearProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ModelExtendedPropertyInfoList) = RegisterProperty(Of ModelExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
        Public ReadOnly Property ExtendedProperties() As ModelExtendedPropertyInfoList
            Get
                ' Lazy load: FieldExists is false until LoadProperty has stored a value. So only
                ' the first read calls ModelExtendedPropertyInfoList.GetList with this object's
                ' Id, and later reads return the stored list with no new fetch. The list is not
                ' refreshed while this instance lives. The other lazy getters below follow the
                ' same check, load and return order.
                If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    LoadProperty(_ExtendedPropertiesProperty, ModelExtendedPropertyInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#Region " ChangeLogHistory "

        ''' <summary>
        ''' One backing field is shared by ClearChangeLogHistory, ChangeLog and ChangeLogHistory.
        ''' Whichever of the three is read first triggers the single fetch, and the other two reuse
        ''' that list.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of ServiceModelChangeLogInfoList) = RegisterProperty(Of ServiceModelChangeLogInfoList)(Function(c) c.ChangeLogHistory)

        Public ReadOnly Property ClearChangeLogHistory() As String
            Get
                ' Loads the shared change log list if no other change log property has done so
                ' yet.
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList(Of ServiceModelChangeLogInfoList).GetList(Me.Id))
                End If
                ' Returns the string from the loaded list's own ClearChangeLogHistory member. This
                ' getter only reads the list; it does not change the stored field.
                Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory
            End Get

        End Property

        Public ReadOnly Property ChangeLog() As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList(Of ServiceModelChangeLogInfoList).GetList(Me.Id))
                End If
                ' Asks the list for its log text with entries in descending order, rather than
                ' returning the list itself as ChangeLogHistory does.
                Return GetProperty(_ChangeLogProperty).GetLog(ChangeLogInfoList(Of ServiceModelChangeLogInfoList).ChangeLogOrder.Descending)
            End Get

        End Property

        Public ReadOnly Property ChangeLogHistory() As ServiceModelChangeLogInfoList
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    ' Same load-once call as the other two change log getters, so all three return
                    ' data from one list instance.
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList(Of ServiceModelChangeLogInfoList).GetList(Me.Id))
                End If
                Return GetProperty(_ChangeLogProperty)
            End Get

        End Property

#End Region

        Private Shared ReadOnly _ContractEnquiryProperty As PropertyInfo(Of ServiceModelContractEnquiry) = RegisterProperty(Of ServiceModelContractEnquiry)(Function(c) c.ContractEnquiry)
        Public ReadOnly Property ContractEnquiry() As ServiceModelContractEnquiry
            Get
                If Not FieldManager.FieldExists(_ContractEnquiryProperty) Then
                    ' Fetched by Id on first read, then held for the lifetime of this object.
                    LoadProperty(_ContractEnquiryProperty, ServiceModelContractEnquiry.GetObject(Me.Id))
                End If
                Return GetProperty(_ContractEnquiryProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceActionHistoryProperty As PropertyInfo(Of ServiceModelServiceActionHistory) = RegisterProperty(Of ServiceModelServiceActionHistory)(Function(c) c.ServiceActionHistory)
        Public ReadOnly Property ServiceActionHistory() As ServiceModelServiceActionHistory
            Get
                If Not FieldManager.FieldExists(_ServiceActionHistoryProperty) Then
                    LoadProperty(_ServiceActionHistoryProperty, ServiceModelServiceActionHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_ServiceActionHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _JournalHistoryProperty As PropertyInfo(Of ServiceModelJournalHistory) = RegisterProperty(Of ServiceModelJournalHistory)(Function(c) c.JournalHistory)
        Public ReadOnly Property JournalHistory() As ServiceModelJournalHistory
            Get
                If Not FieldManager.FieldExists(_JournalHistoryProperty) Then
                    LoadProperty(_JournalHistoryProperty, ServiceModelJournalHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_JournalHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuoteHistoryProperty As PropertyInfo(Of ServiceModelQuoteHistory) = RegisterProperty(Of ServiceModelQuoteHistory)(Function(c) c.QuoteHistory)
        ''' <summary>
        ''' QuoteHistory and Quotes have separate backing fields, so reading both runs two fetches
        ''' and gives two distinct objects. RequisitionHistory and Requisitions, OrderHistory and
        ''' Orders, DeliveryHistory and Deliverys, and InvoiceHistory and Invoices pair up the same
        ''' way.
        ''' </summary>
        Public ReadOnly Property QuoteHistory() As ServiceModelQuoteHistory
            Get
                If Not FieldManager.FieldExists(_QuoteHistoryProperty) Then
                    LoadProperty(_QuoteHistoryProperty, ServiceModelQuoteHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_QuoteHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequisitionHistoryProperty As PropertyInfo(Of ServiceModelRequisitionHistory) = RegisterProperty(Of ServiceModelRequisitionHistory)(Function(c) c.RequisitionHistory)
        ''' <summary>
        ''' Same fetch as Requisitions, but cached in its own field, so the two properties never
        ''' share an instance.
        ''' </summary>
        Public ReadOnly Property RequisitionHistory() As ServiceModelRequisitionHistory
            Get
                If Not FieldManager.FieldExists(_RequisitionHistoryProperty) Then
                    LoadProperty(_RequisitionHistoryProperty, ServiceModelRequisitionHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_RequisitionHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _OrderHistoryProperty As PropertyInfo(Of ServiceModelOrderHistory) = RegisterProperty(Of ServiceModelOrderHistory)(Function(c) c.OrderHistory)
        ''' <summary>
        ''' Same fetch as Orders but cached separately; see the note on QuoteHistory.
        ''' </summary>
        Public ReadOnly Property OrderHistory() As ServiceModelOrderHistory
            Get
                If Not FieldManager.FieldExists(_OrderHistoryProperty) Then
                    LoadProperty(_OrderHistoryProperty, ServiceModelOrderHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_OrderHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliveryHistoryProperty As PropertyInfo(Of ServiceModelDeliveryHistory) = RegisterProperty(Of ServiceModelDeliveryHistory)(Function(c) c.DeliveryHistory)
        ''' <summary>
        ''' Same fetch as Deliverys but cached separately; see the note on QuoteHistory.
        ''' </summary>
        Public ReadOnly Property DeliveryHistory() As ServiceModelDeliveryHistory
            Get
                If Not FieldManager.FieldExists(_DeliveryHistoryProperty) Then
                    LoadProperty(_DeliveryHistoryProperty, ServiceModelDeliveryHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_DeliveryHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _InvoiceHistoryProperty As PropertyInfo(Of ServiceModelInvoiceHistory) = RegisterProperty(Of ServiceModelInvoiceHistory)(Function(c) c.InvoiceHistory)
        ''' <summary>
        ''' Same fetch as Invoices but cached separately; see the note on QuoteHistory.
        ''' </summary>
        Public ReadOnly Property InvoiceHistory() As ServiceModelInvoiceHistory
            Get
                If Not FieldManager.FieldExists(_InvoiceHistoryProperty) Then
                    LoadProperty(_InvoiceHistoryProperty, ServiceModelInvoiceHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_InvoiceHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureInfoList) = RegisterProperty(Of PictureInfoList)(Function(c) c.Pictures)
        Public ReadOnly Property Pictures() As PictureInfoList
            Get
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    ' Pictures are looked up by Id together with the ServiceModel type from the
                    ' Service namespace, not this enquiry class. The picture list is therefore
                    ' selected by that type as well as by Id.
                    LoadProperty(_PicturesProperty, PictureInfoList.GetList(Me.Id, GetType(Calvefen.Vision.Platform.Service.ServiceModel)))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentInfoList) = RegisterProperty(Of DocumentInfoList)(Function(c) c.Documents)
        Public ReadOnly Property Documents() As DocumentInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    ' Unlike the other lazy lists, this one is keyed by DocumentFolder, not Id.
                    ' The folder value read at first access decides which documents are loaded.
                    LoadProperty(_DocumentsProperty, DocumentInfoList.GetList(Me.DocumentFolder))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        ''' <summary>
        ''' Read by Documents as the key for its first fetch. DataPortal_Fetch does not load a value
        ''' into it.
        ''' </summary>
        Public ReadOnly Property DocumentFolder() As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of ServiceModelDocumentStoreInfoList) = RegisterProperty(Of ServiceModelDocumentStoreInfoList)(Function(c) c.DocumentStore)
        Public ReadOnly Property DocumentStore() As ServiceModelDocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    ' Keyed the same way as Pictures: this object's Id plus the ServiceModel type
                    ' from the Service namespace.
                    LoadProperty(_DocumentStoreProperty, DocumentStoreInfoList(Of ServiceModelDocumentStoreInfoList).GetList(Me.Id, GetType(Calvefen.Vision.Platform.Service.ServiceModel)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property

        Private Shared ReadOnly _OutlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OutlookFolder)
        Public ReadOnly Property OutlookFolder() As String
            Get
                Return GetProperty(_OutlookFolderProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of ReminderInfoList) = RegisterProperty(Of ReminderInfoList)(Function(c) c.Reminders)
        Public ReadOnly Property Reminders() As ReminderInfoList
            Get
                If Not FieldManager.FieldExists(_RemindersProperty) Then
                    ' The ServiceModel reminder type restricts the list to reminders attached to
                    ' service models with this Id.
                    LoadProperty(_RemindersProperty, ReminderInfoList.GetList(Me.Id, Calvefen.Vision.Platform.Core.Enumerations.ReminderType.ServiceModel))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceItemsProperty As PropertyInfo(Of ServiceModelServiceItems) = RegisterProperty(Of ServiceModelServiceItems)(Function(c) c.ServiceItems)
        Public ReadOnly Property ServiceItems() As ServiceModelServiceItems
            Get
                If Not FieldManager.FieldExists(_ServiceItemsProperty) Then
                    ' Fetched by Id on first read, like the other child enquiries.
                    LoadProperty(_ServiceItemsProperty, ServiceModelServiceItems.GetObject(Me.Id))
                End If
                Return GetProperty(_ServiceItemsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceRequestsProperty As PropertyInfo(Of ServiceModelServiceRequests) = RegisterProperty(Of ServiceModelServiceRequests)(Function(c) c.ServiceRequests)
        Public ReadOnly Property ServiceRequests() As ServiceModelServiceRequests
            Get
                If Not FieldManager.FieldExists(_ServiceRequestsProperty) Then
                    LoadProperty(_ServiceRequestsProperty, ServiceModelServiceRequests.GetObject(Me.Id))
                End If
                Return GetProperty(_ServiceRequestsProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionHistoryProperty As PropertyInfo(Of ServiceModelTransactionHistory) = RegisterProperty(Of ServiceModelTransactionHistory)(Function(c) c.TransactionHistory)
        Public ReadOnly Property TransactionHistory() As ServiceModelTransactionHistory
            Get
                If Not FieldManager.FieldExists(_TransactionHistoryProperty) Then
                    ' Fetched by Id on first read and kept afterwards. Later data changes are not
                    ' reflected without a new ServiceModel instance.
                    LoadProperty(_TransactionHistoryProperty, ServiceModelTransactionHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_TransactionHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _SavedTransactionsProperty As PropertyInfo(Of ServiceModelSavedTransactionHistory) = RegisterProperty(Of ServiceModelSavedTransactionHistory)(Function(c) c.SavedTransactions)
        Public ReadOnly Property SavedTransactions() As ServiceModelSavedTransactionHistory
            Get
                If Not FieldManager.FieldExists(_SavedTransactionsProperty) Then
                    LoadProperty(_SavedTransactionsProperty, ServiceModelSavedTransactionHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_SavedTransactionsProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequisitionsProperty As PropertyInfo(Of ServiceModelRequisitionHistory) = RegisterProperty(Of ServiceModelRequisitionHistory)(Function(c) c.Requisitions)
        Public ReadOnly Property Requisitions() As ServiceModelRequisitionHistory
            Get
                If Not FieldManager.FieldExists(_RequisitionsProperty) Then
                    LoadProperty(_RequisitionsProperty, ServiceModelRequisitionHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_RequisitionsProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuotesProperty As PropertyInfo(Of ServiceModelQuoteHistory) = RegisterProperty(Of ServiceModelQuoteHistory)(Function(c) c.Quotes)
        Public ReadOnly Property Quotes() As ServiceModelQuoteHistory
            Get
                If Not FieldManager.FieldExists(_QuotesProperty) Then
                    LoadProperty(_QuotesProperty, ServiceModelQuoteHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_QuotesProperty)
            End Get
        End Property

        Private Shared ReadOnly _OrdersProperty As PropertyInfo(Of ServiceModelOrderHistory) = RegisterProperty(Of ServiceModelOrderHistory)(Function(c) c.Orders)
        Public ReadOnly Property Orders() As ServiceModelOrderHistory
            Get
                If Not FieldManager.FieldExists(_OrdersProperty) Then
                    LoadProperty(_OrdersProperty, ServiceModelOrderHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_OrdersProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliverysProperty As PropertyInfo(Of ServiceModelDeliveryHistory) = RegisterProperty(Of ServiceModelDeliveryHistory)(Function(c) c.Deliverys)
        Public ReadOnly Property Deliverys() As ServiceModelDeliveryHistory
            Get
                If Not FieldManager.FieldExists(_DeliverysProperty) Then
                    LoadProperty(_DeliverysProperty, ServiceModelDeliveryHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_DeliverysProperty)
            End Get
        End Property

        Private Shared ReadOnly _InvoicesProperty As PropertyInfo(Of ServiceModelInvoiceHistory) = RegisterProperty(Of ServiceModelInvoiceHistory)(Function(c) c.Invoices)
        Public ReadOnly Property Invoices() As ServiceModelInvoiceHistory
            Get
                If Not FieldManager.FieldExists(_InvoicesProperty) Then
                    LoadProperty(_InvoicesProperty, ServiceModelInvoiceHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_InvoicesProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        Private Shared ReadOnly _BulletinsProperty As PropertyInfo(Of ServiceModelBulletinInfoList) = RegisterProperty(Of ServiceModelBulletinInfoList)(Function(c) c.Bulletins)
        ''' <summary>
        ''' No lazy load here: the value exists only if DataPortal_Fetch loaded it from the second
        ''' result set. It is never fetched on demand.
        ''' </summary>
        Public ReadOnly Property Bulletins() As ServiceModelBulletinInfoList
            Get
                Return GetProperty(_BulletinsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of ServiceModelProductInfoList) = RegisterProperty(Of ServiceModelProductInfoList)(Function(c) c.Products)
        ''' <summary>
        ''' Filled only in DataPortal_Fetch, from the fourth result set, after bulletins and errors.
        ''' </summary>
        Public ReadOnly Property Products() As ServiceModelProductInfoList
            Get
                Return GetProperty(_ProductsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ErrorsProperty As PropertyInfo(Of ServiceModelErrorInfoList) = RegisterProperty(Of ServiceModelErrorInfoList)(Function(c) c.Errors)
        ''' <summary>
        ''' Filled only in DataPortal_Fetch, from the third result set, between bulletins and
        ''' products.
        ''' </summary>
        Public ReadOnly Property Errors() As ServiceModelErrorInfoList
            Get
                Return GetProperty(_ErrorsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceModelMetersProperty As PropertyInfo(Of ServiceModelMeterEnquiry) = RegisterProperty(Of ServiceModelMeterEnquiry)(Function(c) c.ServiceModelMeters)
        Public ReadOnly Property ServiceModelMeters() As ServiceModelMeterEnquiry
            Get
                If Not FieldManager.FieldExists(_ServiceModelMetersProperty) Then
                    ' Fetched by Id on first read. It is separate from the meter reading, billing
                    ' and servicing histories below, which each run their own fetch.
                    LoadProperty(_ServiceModelMetersProperty, ServiceModelMeterEnquiry.GetObject(Me.Id))
                End If
                Return GetProperty(_ServiceModelMetersProperty)
            End Get
        End Property

        Private Shared ReadOnly _MeterReadingsProperty As PropertyInfo(Of ServiceModelMeterReadingHistory) = RegisterProperty(Of ServiceModelMeterReadingHistory)(Function(c) c.MeterReadings)
        Public ReadOnly Property MeterReadings() As ServiceModelMeterReadingHistory
            Get
                If Not FieldManager.FieldExists(_MeterReadingsProperty) Then
                    LoadProperty(_MeterReadingsProperty, ServiceModelMeterReadingHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_MeterReadingsProperty)
            End Get
        End Property

        ''' <summary>
        ''' The field name is spelled _MeterBilingsProperty, but its lambda registers it for the
        ''' MeterBillings property.
        ''' </summary>
        Private Shared ReadOnly _MeterBilingsProperty As PropertyInfo(Of ServiceModelMeterBillingHistory) = RegisterProperty(Of ServiceModelMeterBillingHistory)(Function(c) c.MeterBillings)
        Public ReadOnly Property MeterBillings() As ServiceModelMeterBillingHistory
            Get
                If Not FieldManager.FieldExists(_MeterBilingsProperty) Then
                    LoadProperty(_MeterBilingsProperty, ServiceModelMeterBillingHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_MeterBilingsProperty)
            End Get
        End Property

        Private Shared ReadOnly _MeterServicesProperty As PropertyInfo(Of ServiceModelMeterServicingHistory) = RegisterProperty(Of ServiceModelMeterServicingHistory)(Function(c) c.MeterServices)
        Public ReadOnly Property MeterServices() As ServiceModelMeterServicingHistory
            Get
                If Not FieldManager.FieldExists(_MeterServicesProperty) Then
                    LoadProperty(_MeterServicesProperty, ServiceModelMeterServicingHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_MeterServicesProperty)
            End Get
        End Property

        Private Shared ReadOnly _TimeSheetsProperty As PropertyInfo(Of ServiceModelTimeSheetHistory) = RegisterProperty(Of ServiceModelTimeSheetHistory)(Function(c) c.TimeSheets)
        Public ReadOnly Property TimeSheets() As ServiceModelTimeSheetHistory
            Get
                If Not FieldManager.FieldExists(_TimeSheetsProperty) Then
                    LoadProperty(_TimeSheetsProperty, ServiceModelTimeSheetHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_TimeSheetsProperty)
            End Get
        End Property

        Private Shared ReadOnly _StockTransferHistoryProperty As PropertyInfo(Of ServiceModelStockTransferHistory) = RegisterProperty(Of ServiceModelStockTransferHistory)(Function(c) c.StockTransfers)
        Public ReadOnly Property StockTransfers() As ServiceModelStockTransferHistory
            Get
                If Not FieldManager.FieldExists(_StockTransferHistoryProperty) Then
                    LoadProperty(_StockTransferHistoryProperty, ServiceModelStockTransferHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_StockTransferHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Takes the result of a data portal call and stores its Object in the Documents field.
        ''' This replaces whatever the lazy getter loaded, and since the field then exists, the
        ''' getter will not fetch again. Raising PropertyChanged with the Documents property name
        ''' lets bound listeners re-read the new list.
        ''' </summary>
        Private Sub CallbackMethod(Of T)(ByVal sender As Object, ByVal e As DataPortalResult(Of T))
            LoadProperty(_DocumentsProperty, e.Object)
            Me.OnPropertyChanged(_DocumentsProperty.Name)
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so callers cannot create an unloaded instance and must go through GetObject and
        ''' the data portal.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Wraps the Id in SingleCriteria so the data portal dispatches to the DataPortal_Fetch
        ''' overload below.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As ServiceModel
            Return DataPortal.Fetch(Of ServiceModel)(New SingleCriteria(Of ServiceModel, Integer)(Id))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fills the object from one stored procedure call. The first result set must hold one row
        ''' of scalar columns, followed by three result sets for bulletins, errors and products.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceModel, Integer))

            ' The Using blocks dispose the reader, command and connection manager in reverse
            ' order, even when the missing-row exception is thrown.
            Using ctx = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The procedure's result set order must match the NextResult sequence below.
                    ' Otherwise the lists would be built from the wrong rows.
                    cmd.CommandText = "[sv].[getServiceModelEnquiry]"

                    ' The criteria value becomes the procedure's only parameter. The Id loaded
                    ' below comes back from the ServiceModelId column rather than from the
                    ' criteria.
                    cmd.Parameters.AddWithValue("@ServiceModelId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr

                            ' If the first result set has no row, no service model exists for the
                            ' Id. The fetch throws DoesNotExistException instead of returning an
                            ' empty object.
                            If Not .Read() Then
                                Throw New Calvefen.Vision.Platform.Core.Exception.DoesNotExistException(GetType(ServiceModel))
                            Else

                                LoadProperty(_IdProperty, .GetInteger("ServiceModelId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                ' The composite format joins the user name and the date with " -
                                ' ". The {1:d} specifier writes the date in the current culture's
                                ' short date pattern, dropping the time of day.
                                LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                                ' Same format as CreatedOn, applied to the last modifier and
                                ' modification date.
                                LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))
                                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                                LoadProperty(_MakeProperty, .GetString("Make"))
                                ' A null Year column becomes Nothing instead of zero.
                                LoadProperty(_YearProperty, .GetNullableInteger("Year"))

                                ' Moves to the second result set. Each GetList call reads from
                                ' whichever result set the reader is positioned on, so these three
                                ' steps must stay in this order. The Boolean returned by
                                ' NextResult is not checked.
                                .NextResult()
                                LoadProperty(_BulletinsProperty, ServiceModelBulletinInfoList.GetList(dr))

                                .NextResult()
                                ' Errors come from the third result set.
                                LoadProperty(_ErrorsProperty, ServiceModelErrorInfoList.GetList(dr))

                                .NextResult()
                                ' Products come from the fourth and last result set read.
                                LoadProperty(_ProductsProperty, ServiceModelProductInfoList.GetList(dr))

                            End If

                        End With
                    End Using
                End Using
            End Using
        End Sub
#End Region

#Region " Custom View Data "

        ''' <summary>
        ''' Per-instance cache of data sets, keyed by viewer name. It starts empty and only grows;
        ''' entries are never removed or refreshed.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)

        Public Function GetCustomViewData(info As Calvefen.Vision.Platform.Admin.ExternalDataViewerInfo) As DataSet Implements Calvefen.Vision.Platform.Enquiry.ICustomViewData.GetCustomViewData
            ' The first request for a name fetches the data set with this object's Id and stores
            ' it. Later calls with the same name reuse the stored set, even if the other fields of
            ' info differ. A null Name makes the dictionary lookup throw ArgumentNullException.
            If Not _customViewData.ContainsKey(info.Name) Then
                _customViewData.Add(info.Name, Calvefen.Vision.Platform.Enquiry.CustomView.GetCustomViewData(info, Me.Id))
            End If

            ' Returns the cached entry, so repeated calls for one name hand back the same DataSet
            ' instance.
            Return _customViewData(info.Name)
        End Function

#End Region

    End Class

End Namespace
