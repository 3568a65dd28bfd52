' Presents one service request as a read-only enquiry object built on the CSLA framework.
' GetObject passes an integer criteria through the data portal to DataPortal_Fetch. That method
' reads one row from a stored procedure and loads the scalar fields, many of them first combined
' into display strings. The related histories, lists and financial summary are not read then. Each
' of them is fetched through its own factory the first time its property is read, keyed by the Id
' loaded during the fetch, and the field manager keeps the result. Custom view data sets are
' cached per view name in a private dictionary.
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.ComponentModel.DataAnnotations

Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Commands

Namespace Service.Enquiry

    ''' <summary>
    ''' Summary Service Request object for use in a read only capacity.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public Class ServiceRequest
        Inherits CalvefenReadOnlyBase(Of ServiceRequest)
        Implements ICustomViewData

#Region " Shared Properties "

        ''' <summary>
        ''' Each PropertyInfo registered here is the key under which the CSLA field manager stores
        ''' one value, and the lambda supplies the property name. GetProperty and LoadProperty must
        ''' be given the matching PropertyInfo, or they read or write a different field.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _ServiceRequestNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestNumber)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Meter and the other code-and-description properties (request type, department, area,
        ''' status, priority, customer, invoice customer, service item, group and model) hold text
        ''' already combined during the fetch, not separate code fields.
        ''' </summary>
        Private Shared ReadOnly _MeterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Meter)
        Private Shared ReadOnly _RequestTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RequestType)
        Private Shared ReadOnly _DepartmentProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Department)
        Private Shared ReadOnly _AreaProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Area)
        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)
        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Priority)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
        Private Shared ReadOnly _ResolutionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Resolution)
        ''' <summary>
        ''' The integer keys CustomerId, InvoiceCustomerId and ServiceItemId come from their own
        ''' columns. They sit beside the display strings, so lookups can use the key without parsing
        ''' the combined text.
        ''' </summary>
        Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)
        Private Shared ReadOnly _InvoiceCustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.InvoiceCustomerId)
        Private Shared ReadOnly _InvoiceCustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InvoiceCustomer)
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)
        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)
        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
        ''' <summary>
        ''' Holds one address string built from five columns at fetch time, not the separate parts.
        ''' </summary>
        Private Shared _PhysicalAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalAddress)
        ''' <summary>
        ''' CreatedOn and LastModifiedOn are typed String rather than date, because the fetch stores
        ''' a user name and a short date together in one value.
        ''' </summary>
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        ''' <summary>
        ''' None of the child-object fields from here on are loaded by DataPortal_Fetch. Each stays
        ''' absent until its public property is first read, and that absence is what
        ''' FieldManager.FieldExists tests.
        ''' </summary>
        Private Shared ReadOnly _FinancialProperty As PropertyInfo(Of ServiceRequestFinancialInfo) = RegisterProperty(Of ServiceRequestFinancialInfo)(Function(c) c.Financial)
        Private Shared ReadOnly _TransactionHistoryProperty As PropertyInfo(Of ServiceRequestHistory) = RegisterProperty(Of ServiceRequestHistory)(Function(c) c.TransactionHistory)
        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)
        Private Shared ReadOnly _CaseFileHistoryProperty As PropertyInfo(Of ServiceRequestCaseFileHistory) = RegisterProperty(Of ServiceRequestCaseFileHistory)(Function(c) c.CaseFileHistory)
        Private Shared ReadOnly _ActivityHistoryProperty As PropertyInfo(Of ServiceRequestActivityHistory) = RegisterProperty(Of ServiceRequestActivityHistory)(Function(c) c.ActivityHistory)
        Private Shared ReadOnly _SavedTransactionsProperty As PropertyInfo(Of ServiceRequestSavedTransactionHistory) = RegisterProperty(Of ServiceRequestSavedTransactionHistory)(Function(c) c.SavedTransactions)
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of ServiceRequestPictureInfoList) = RegisterProperty(Of ServiceRequestPictureInfoList)(Function(c) c.Pictures)
        Private Shared ReadOnly _ServiceActionHistoryProperty As PropertyInfo(Of ServiceRequestServiceActionHistory) = RegisterProperty(Of ServiceRequestServiceActionHistory)(Function(c) c.ServiceActionHistory)
        Private Shared ReadOnly _JournalHistoryProperty As PropertyInfo(Of ServiceRequestJournalHistory) = RegisterProperty(Of ServiceRequestJournalHistory)(Function(c) c.JournalHistory)
        Private Shared ReadOnly _QuoteHistoryProperty As PropertyInfo(Of ServiceRequestQuoteHistory) = RegisterProperty(Of ServiceRequestQuoteHistory)(Function(c) c.QuoteHistory)
        Private Shared ReadOnly _RequisitionHistoryProperty As PropertyInfo(Of ServiceRequestRequisitionHistory) = RegisterProperty(Of ServiceRequestRequisitionHistory)(Function(c) c.RequisitionHistory)
        Private Shared ReadOnly _OrderHistoryProperty As PropertyInfo(Of ServiceRequestOrderHistory) = RegisterProperty(Of ServiceRequestOrderHistory)(Function(c) c.OrderHistory)
        Private Shared ReadOnly _DeliveryHistoryProperty As PropertyInfo(Of ServiceRequestDeliveryHistory) = RegisterProperty(Of ServiceRequestDeliveryHistory)(Function(c) c.DeliveryHistory)
        Private Shared ReadOnly _InvoiceHistoryProperty As PropertyInfo(Of ServiceRequestInvoiceHistory) = RegisterProperty(Of ServiceRequestInvoiceHistory)(Function(c) c.InvoiceHistory)
        ''' <summary>
        ''' Registered against ChangeLogHistory, but ClearChangeLogHistory and ChangeLog read this
        ''' same field. Whichever of the three is read first loads the list for all of them.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of ServiceRequestChangeLogInfoList) = RegisterProperty(Of ServiceRequestChangeLogInfoList)(Function(c) c.ChangeLogHistory)
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ServiceRequestExtendedPropertyInfoList) = RegisterProperty(Of ServiceRequestExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
        Private Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemId)
        Private Shared ReadOnly _ServiceItemProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItem)
        Private Shared ReadOnly _UniqueIdentifierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UniqueIdentifier)
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
        Private Shared ReadOnly _ModelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Model)
        Private Shared ReadOnly _TimeSheetsProperty As PropertyInfo(Of ServiceRequestTimeSheetHistory) = RegisterProperty(Of ServiceRequestTimeSheetHistory)(Function(c) c.TimeSheets)
        Private Shared ReadOnly _StockTransferHistoryProperty As PropertyInfo(Of ServiceRequestStockTransferHistory) = RegisterProperty(Of ServiceRequestStockTransferHistory)(Function(c) c.StockTransfers)
        ''' <summary>
        ''' The property is named ServiceRequestAppointments, but its type is a scheduler enquiry
        ''' object, which is loaded lazily like the other children.
        ''' </summary>
        Private Shared ReadOnly _ServiceRequestAppointmentsProperty As PropertyInfo(Of ServiceRequestSchedulerEnquiry) = RegisterProperty(Of ServiceRequestSchedulerEnquiry)(Function(c) c.ServiceRequestAppointments)

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Overrides the base class Id. Every lazily loaded child passes this value to its factory,
        ''' so it only identifies the request after DataPortal_Fetch has loaded it.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the ServiceRequestNumber column. It is display text, separate from the
        ''' integer Id.
        ''' </summary>
        Public ReadOnly Property ServiceRequestNumber() As String
            Get
                Return GetProperty(_ServiceRequestNumberProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the meter code and description as already combined by FormatCodeAndDescription
        ''' in the fetch.
        ''' </summary>
        Public ReadOnly Property Meter() As String
            Get
                Return GetProperty(_MeterProperty)
            End Get
        End Property

        Public ReadOnly Property RequestType() As String
            Get
                Return GetProperty(_RequestTypeProperty)
            End Get
        End Property

        Public ReadOnly Property Department() As String
            Get
                Return GetProperty(_DepartmentProperty)
            End Get
        End Property

        Public ReadOnly Property Area() As String
            Get
                Return GetProperty(_AreaProperty)
            End Get
        End Property

        ''' <summary>
        ''' Status is combined text, not a code. Code that compares status values gets the formatted
        ''' string here.
        ''' </summary>
        Public ReadOnly Property Status() As String
            Get
                Return GetProperty(_StatusProperty)
            End Get
        End Property

        Public ReadOnly Property Priority() As String
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property

        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property Issue() As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
        End Property

        Public ReadOnly Property Resolution() As String
            Get
                Return GetProperty(_ResolutionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The customer's key. Customer below is the display text for the same record, taken from
        ''' other columns of the same row.
        ''' </summary>
        Public ReadOnly Property CustomerId() As Integer
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
        End Property

        Public ReadOnly Property Customer() As String
            Get
                Return GetProperty(_CustomerProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from a column separate from CustomerId, so the invoice customer can be a different
        ''' record from the service customer.
        ''' </summary>
        Public ReadOnly Property InvoiceCustomerId() As Integer
            Get
                Return GetProperty(_InvoiceCustomerIdProperty)
            End Get
        End Property

        Public ReadOnly Property InvoiceCustomer() As String
            Get
                Return GetProperty(_InvoiceCustomerProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the ContactName column, not a customer name.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

        Public ReadOnly Property Telephone() As String
            Get
                Return GetProperty(_TelephoneProperty)
            End Get
        End Property

        Public ReadOnly Property Mobile() As String
            Get
                Return GetProperty(_MobileProperty)
            End Get
        End Property

        Public ReadOnly Property Email() As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the single string that FormatAddress built from street, suburb, state, postcode
        ''' and country.
        ''' </summary>
        Public ReadOnly Property PhysicalAddress() As String
            Get
                Return GetProperty(_PhysicalAddressProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the creator's name and the creation date as one string, formatted as described in
        ''' the fetch.
        ''' </summary>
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
        ''' On the first read the field does not exist, so the summary is fetched with
        ''' ServiceRequestFinancialInfo.GetObject(Id) and stored with LoadProperty. Later reads find
        ''' the field and return the same object without fetching again. If the factory throws,
        ''' LoadProperty is never reached and the field stays absent, so the next read tries again.
        ''' </summary>
        Public ReadOnly Property Financial As ServiceRequestFinancialInfo
            Get
                If Not FieldManager.FieldExists(_FinancialProperty) Then
                    LoadProperty(_FinancialProperty, ServiceRequestFinancialInfo.GetObject(Id))
                End If
                Return GetProperty(_FinancialProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the same load-on-first-read pattern, with the transaction history fetched through
        ''' its own GetObject factory for this Id.
        ''' </summary>
        Public ReadOnly Property TransactionHistory As ServiceRequestHistory
            Get
                If Not FieldManager.FieldExists(_TransactionHistoryProperty) Then
                    LoadProperty(_TransactionHistoryProperty, ServiceRequestHistory.GetObject(Id))
                End If
                Return GetProperty(_TransactionHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' The list is requested by Id together with the type
        ''' Calvefen.Vision.Platform.Service.ServiceRequest, which the Global prefix names. That is
        ''' not this enquiry class, so documents are looked up under that type.
        ''' </summary>
        Public ReadOnly Property DocumentStore As DocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    LoadProperty(_DocumentStoreProperty, DocumentStoreInfoList.GetList(Id, GetType(Global.Calvefen.Vision.Platform.Service.ServiceRequest)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. Case file history is fetched once per instance.
        ''' </summary>
        Public ReadOnly Property CaseFileHistory As ServiceRequestCaseFileHistory
            Get
                If Not FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                    LoadProperty(_CaseFileHistoryProperty, ServiceRequestCaseFileHistory.GetObject(Id))
                End If
                Return GetProperty(_CaseFileHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. Activity history is fetched once per instance.
        ''' </summary>
        Public ReadOnly Property ActivityHistory As ServiceRequestActivityHistory
            Get
                If Not FieldManager.FieldExists(_ActivityHistoryProperty) Then
                    LoadProperty(_ActivityHistoryProperty, ServiceRequestActivityHistory.GetObject(Id))
                End If
                Return GetProperty(_ActivityHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. Saved transactions are fetched once per instance.
        ''' </summary>
        Public ReadOnly Property SavedTransactions As ServiceRequestSavedTransactionHistory
            Get
                If Not FieldManager.FieldExists(_SavedTransactionsProperty) Then
                    LoadProperty(_SavedTransactionsProperty, ServiceRequestSavedTransactionHistory.GetObject(Id))
                End If
                Return GetProperty(_SavedTransactionsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Calls the generic PictureInfoList base with ServiceRequestPictureInfoList as its type
        ''' argument. The result is stored as that list type and keyed by the same Global
        ''' Service.ServiceRequest type as DocumentStore.
        ''' </summary>
        Public ReadOnly Property Pictures As ServiceRequestPictureInfoList
            Get
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    LoadProperty(_PicturesProperty, PictureInfoList(Of ServiceRequestPictureInfoList).GetList(Id, GetType(Global.Calvefen.Vision.Platform.Service.ServiceRequest)))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property
        ''' <summary>
        ''' Uses the load-on-first-read pattern. Service action history is fetched once per
        ''' instance.
        ''' </summary>
        Public ReadOnly Property ServiceActionHistory As ServiceRequestServiceActionHistory
            Get
                If Not FieldManager.FieldExists(_ServiceActionHistoryProperty) Then
                    LoadProperty(_ServiceActionHistoryProperty, ServiceRequestServiceActionHistory.GetObject(Id))
                End If
                Return GetProperty(_ServiceActionHistoryProperty)
            End Get
        End Property
        ''' <summary>
        ''' Uses the load-on-first-read pattern. Journal history is fetched once per instance.
        ''' </summary>
        Public ReadOnly Property JournalHistory As ServiceRequestJournalHistory
            Get
                If Not FieldManager.FieldExists(_JournalHistoryProperty) Then
                    LoadProperty(_JournalHistoryProperty, ServiceRequestJournalHistory.GetObject(Id))
                End If
                Return GetProperty(_JournalHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. Quote history is fetched once per instance.
        ''' </summary>
        Public ReadOnly Property QuoteHistory As ServiceRequestQuoteHistory
            Get
                If Not FieldManager.FieldExists(_QuoteHistoryProperty) Then
                    LoadProperty(_QuoteHistoryProperty, ServiceRequestQuoteHistory.GetObject(Id))
                End If
                Return GetProperty(_QuoteHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. Requisition history is fetched once per instance.
        ''' </summary>
        Public ReadOnly Property RequisitionHistory As ServiceRequestRequisitionHistory
            Get
                If Not FieldManager.FieldExists(_RequisitionHistoryProperty) Then
                    LoadProperty(_RequisitionHistoryProperty, ServiceRequestRequisitionHistory.GetObject(Id))
                End If
                Return GetProperty(_RequisitionHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. Order history is fetched once per instance.
        ''' </summary>
        Public ReadOnly Property OrderHistory As ServiceRequestOrderHistory
            Get
                If Not FieldManager.FieldExists(_OrderHistoryProperty) Then
                    LoadProperty(_OrderHistoryProperty, ServiceRequestOrderHistory.GetObject(Id))
                End If
                Return GetProperty(_OrderHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. Delivery history is fetched once per instance.
        ''' </summary>
        Public ReadOnly Property DeliveryHistory As ServiceRequestDeliveryHistory
            Get
                If Not FieldManager.FieldExists(_DeliveryHistoryProperty) Then
                    LoadProperty(_DeliveryHistoryProperty, ServiceRequestDeliveryHistory.GetObject(Id))
                End If
                Return GetProperty(_DeliveryHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. Invoice history is fetched once per instance.
        ''' </summary>
        Public ReadOnly Property InvoiceHistory As ServiceRequestInvoiceHistory
            Get
                If Not FieldManager.FieldExists(_InvoiceHistoryProperty) Then
                    LoadProperty(_InvoiceHistoryProperty, ServiceRequestInvoiceHistory.GetObject(Id))
                End If
                Return GetProperty(_InvoiceHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns a string, not the list. It loads the shared change-log list if needed, then
        ''' returns the value of that list's ClearChangeLogHistory member.
        ''' </summary>
        Public ReadOnly Property ClearChangeLogHistory As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList(Of ServiceRequestChangeLogInfoList).GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory
            End Get
        End Property

        ''' <summary>
        ''' Loads the shared change-log list if needed, then asks it for its log text in descending
        ''' order. The text itself is built by the list's GetLog.
        ''' </summary>
        Public ReadOnly Property ChangeLog As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList(Of ServiceRequestChangeLogInfoList).GetList(Id))
                End If
                ' The order argument is named through the generic ChangeLogInfoList type because
                ' ChangeLogOrder is declared inside it.
                Return GetProperty(_ChangeLogProperty).GetLog(Common.Enquiry.ChangeLogInfoList(Of ServiceRequestChangeLogInfoList).ChangeLogOrder.Descending)
            End Get
        End Property

        ''' <summary>
        ''' Returns the shared change-log list object itself, for callers that need the entries
        ''' rather than text.
        ''' </summary>
        Public ReadOnly Property ChangeLogHistory As ServiceRequestChangeLogInfoList
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList(Of ServiceRequestChangeLogInfoList).GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty)
            End Get
        End Property

        ''' <summary>
        ''' Follows the same pattern, but this list is built with GetList(Id) rather than GetObject.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties As ServiceRequestExtendedPropertyInfoList
            Get
                If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    LoadProperty(_ExtendedPropertiesProperty, ServiceRequestExtendedPropertyInfoList.GetList(Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded eagerly in the fetch, unlike the child collections.
        ''' </summary>
        Public ReadOnly Property ServiceItemId() As Integer
            Get
                Return GetProperty(_ServiceItemIdProperty)
            End Get
        End Property

        Public ReadOnly Property ServiceItem() As String
            Get
                Return GetProperty(_ServiceItemProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the UniqueIdentifier column as text. It is a separate value from the integer Id.
        ''' </summary>
        Public ReadOnly Property UniqueIdentifier() As String
            Get
                Return GetProperty(_UniqueIdentifierProperty)
            End Get
        End Property

        Public ReadOnly Property Group() As String
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Public ReadOnly Property Model() As String
            Get
                Return GetProperty(_ModelProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. Time sheets are fetched once per instance.
        ''' </summary>
        Public ReadOnly Property TimeSheets As ServiceRequestTimeSheetHistory
            Get
                If Not FieldManager.FieldExists(_TimeSheetsProperty) Then
                    LoadProperty(_TimeSheetsProperty, ServiceRequestTimeSheetHistory.GetObject(Id))
                End If
                Return GetProperty(_TimeSheetsProperty)
            End Get
        End Property

        ''' <summary>
        ''' The property is named StockTransfers but backed by the stock transfer history field. It
        ''' is fetched once per instance on first read.
        ''' </summary>
        Public ReadOnly Property StockTransfers As ServiceRequestStockTransferHistory
            Get
                If Not FieldManager.FieldExists(_StockTransferHistoryProperty) Then
                    LoadProperty(_StockTransferHistoryProperty, ServiceRequestStockTransferHistory.GetObject(Id))
                End If
                Return GetProperty(_StockTransferHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the load-on-first-read pattern. The scheduler enquiry for this request is fetched
        ''' once per instance.
        ''' </summary>
        Public ReadOnly Property ServiceRequestAppointments As ServiceRequestSchedulerEnquiry
            Get
                If Not FieldManager.FieldExists(_ServiceRequestAppointmentsProperty) Then
                    LoadProperty(_ServiceRequestAppointmentsProperty, ServiceRequestSchedulerEnquiry.GetObject(Id))
                End If
                Return GetProperty(_ServiceRequestAppointmentsProperty)
            End Get
        End Property
#End Region

#Region " Base Factory Methods "

#Region " Factory Methods "

        ''' <summary>
        ''' Summary Service Request object for use in a read only capacity.
        ''' </summary>
        ''' <param name="Id">The unique identifier for the Service Request entity to retrieve.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetObject(ByVal Id As Integer) As ServiceRequest

            ' SingleCriteria wraps the Id so that the data portal can choose the DataPortal_Fetch
            ' overload whose parameter type matches. If the Id has no row, the fetch throws
            ' DoesNotExistException instead of returning an empty object.
            Return DataPortal.Fetch(Of ServiceRequest)(New SingleCriteria(Of ServiceRequest, Integer)(Id))

        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances come from GetObject through the data portal rather than from New
        ''' in other code.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="ServiceRequest"/> object from the database, based on the
        ''' given criteria.
        ''' </summary>
        ''' <param name="criteria">The Criteria.</param>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceRequest, Integer))

            ' Opens the platform connection. The command and reader blocks inside it close before
            ' this block disposes the connection, so every read must happen within the innermost
            ' block.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Command = ctx.Connection.CreateCommand
                    ' Marks CommandText as a stored procedure name rather than SQL text.
                    Command.CommandType = CommandType.StoredProcedure

                    ' Assign the stored procedure to use.
                    Command.CommandText = "[sv].[getServiceRequestEnquiry]"
                    ' The parameter name must match the procedure's parameter. AddWithValue infers
                    ' the type from the Integer value in the criteria.
                    Command.Parameters.AddWithValue("@ServiceRequestId", criteria.Value)

                    ' Columns are read by name through the extended reader, so every name used
                    ' below must match a column the procedure returns.
                    Using dr As New Core.Data.ExtendedSafeDataReader(Command.ExecuteReader)
                        With dr
                            ' Only the first row is read, and any further rows are ignored. With
                            ' no row the method throws, so no object is returned with its fields
                            ' unset.
                            If Not .Read Then Throw New Core.Exception.DoesNotExistException(GetType(ServiceRequest))

                            ' Id comes from the ServiceRequestId column rather than from the
                            ' criteria, so the lazy children use the key the database returned.
                            LoadProperty(_IdProperty, .GetInteger("ServiceRequestId"))
                            LoadProperty(_ServiceRequestNumberProperty, .GetString("ServiceRequestNumber"))
                            ' Meter is stored as one string combining MeterCode and
                            ' MeterDescription through FormatCodeAndDescription.
                            LoadProperty(_MeterProperty, CommonCommands.FormatCodeAndDescription(.GetString("MeterCode"), .GetString("MeterDescription")))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ReferenceProperty, .GetString("Reference"))
                            LoadProperty(_IssueProperty, .GetString("Issue"))
                            LoadProperty(_ResolutionProperty, .GetString("Resolution"))
                            ' The ContactName column feeds the Name property.
                            LoadProperty(_NameProperty, .GetString("ContactName"))
                            LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                            LoadProperty(_MobileProperty, .GetString("Mobile"))
                            ' The EmailAddress column feeds the Email property.
                            LoadProperty(_EmailProperty, .GetString("EmailAddress"))
                            LoadProperty(_UniqueIdentifierProperty, .GetString("UniqueIdentifier"))
                            ' The format puts the CreatedBy name, then a spaced hyphen, then
                            ' CreatedOn in the short date pattern of the culture in effect during
                            ' the fetch, dropping the time. For example, a CreatedBy of admin
                            ' gives admin, then a spaced hyphen, then the short date.
                            LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                            ' Built the same way from LastModifiedBy and LastModifiedOn, so this
                            ' value also keeps only the date part.
                            LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))
                            LoadProperty(_CustomerIdProperty, .GetInteger("CustomerId"))
                            ' Invoice customer id is read separately from CustomerId, so the two
                            ' may differ.
                            LoadProperty(_InvoiceCustomerIdProperty, .GetInteger("InvoiceCustomerId"))
                            LoadProperty(_ServiceItemIdProperty, .GetInteger("ServiceItemId"))
                            ' FormatAddress receives the five columns in the order street, suburb,
                            ' state, postcode, country. Changing the argument order would change
                            ' the address text.
                            LoadProperty(_PhysicalAddressProperty, CommonCommands.FormatAddress(.GetString("Street"), .GetString("Suburb"), .GetString("State"), .GetString("Postcode"), .GetString("Country")))
                            ' Request type and the fields that follow each pass a code column and
                            ' a description column to FormatCodeAndDescription, code first.
                            LoadProperty(_RequestTypeProperty, CommonCommands.FormatCodeAndDescription(.GetString("RequestTypeCode"), .GetString("RequestTypeDescription")))
                            LoadProperty(_DepartmentProperty, CommonCommands.FormatCodeAndDescription(.GetString("DepartmentCode"), .GetString("DepartmentDescription")))
                            LoadProperty(_AreaProperty, CommonCommands.FormatCodeAndDescription(.GetString("AreaCode"), .GetString("AreaDescription")))
                            LoadProperty(_StatusProperty, CommonCommands.FormatCodeAndDescription(.GetString("StatusCode"), .GetString("StatusDescription")))
                            LoadProperty(_PriorityProperty, CommonCommands.FormatCodeAndDescription(.GetString("PriorityCode"), .GetString("PriorityDescription")))
                            ' For customers the description part is the CustomerName column.
                            LoadProperty(_CustomerProperty, CommonCommands.FormatCodeAndDescription(.GetString("CustomerCode"), .GetString("CustomerName")))
                            ' For invoice customers the description part is the
                            ' InvoiceCustomerName column.
                            LoadProperty(_InvoiceCustomerProperty, CommonCommands.FormatCodeAndDescription(.GetString("InvoiceCustomerCode"), .GetString("InvoiceCustomerName")))
                            LoadProperty(_ServiceItemProperty, CommonCommands.FormatCodeAndDescription(.GetString("ServiceItemCode"), .GetString("ServiceItemDescription")))
                            LoadProperty(_GroupProperty, CommonCommands.FormatCodeAndDescription(.GetString("GroupCode"), .GetString("GroupDescription")))
                            ' Model is the last scalar field loaded. All child collections stay
                            ' unloaded until their properties are read.
                            LoadProperty(_ModelProperty, CommonCommands.FormatCodeAndDescription(.GetString("ModelCode"), .GetString("ModelDescription")))
                        End With
                    End Using
                End Using
            End Using

        End Sub

#End Region

#End Region
        ''' <summary>
        ''' Per-instance cache of custom view data sets keyed by view name, starting empty. It is a
        ''' plain field rather than a registered property, so the field manager does not track it.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)
        ''' <summary>
        ''' The first call for a given info.Name builds the DataSet with
        ''' CustomView.GetCustomViewData(info, Id) and stores it. Later calls with the same name
        ''' return that same DataSet instance, even if other members of info differ. Changes a
        ''' caller makes to it are seen by later callers.
        ''' </summary>
        Public Function GetCustomViewData(info As Admin.ExternalDataViewerInfo) As DataSet Implements ICustomViewData.GetCustomViewData

            ' The dictionary uses the default string comparer, so names differing only in case are
            ' cached separately. A null name makes ContainsKey throw ArgumentNullException.
            If Not _customViewData.ContainsKey(info.Name) Then
                _customViewData.Add(info.Name, CustomView.GetCustomViewData(info, Id))
            End If
            ' Returns the cached entry. It exists at this point because the check above added it
            ' when missing.
            Return _customViewData(info.Name)
        End Function
    End Class
End Namespace
