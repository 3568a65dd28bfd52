' Loads the service requests raised against one service item as read-only rows for an enquiry
' screen. ServiceItemServiceRequestInfoList.GetList sends criteria through the data portal to its
' DataPortal_Fetch, which runs a stored procedure. For each result row it calls
' ServiceItemServiceRequestInfo.GetObject, whose Child_Fetch copies columns into registered
' properties. Each row also implements IEnquiryDetail, so generic enquiry code can treat it like
' other detail lines. Most of the transaction-related members of that interface return empty
' values here.
Imports Csla
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Enquiry

  ''' <summary>
  ''' One read-only service request row. Every value is loaded once in Child_Fetch, and no public
  ''' member changes it afterwards. The combined display properties are computed on each read and
  ''' are not stored.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class ServiceItemServiceRequestInfo
      Inherits CalvefenReadOnlyBase(Of ServiceItemServiceRequestInfo)
      Implements IEnquiryDetail

#Region " Properties "
      ''' <summary>
      ''' Id holds the ServiceRequestId column, so it identifies the service request rather than the
      ''' service item being queried.
      ''' </summary>
      Protected Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(x) x.Id)
      Public Overrides ReadOnly Property Id As Int32
          Get
              Return GetProperty(_IdProperty)
          End Get
      End Property

      Protected Shared ReadOnly _ObjectTypeProperty As Csla.PropertyInfo(Of Enumerations.ObjectType) = _
        RegisterProperty(Of Enumerations.ObjectType)(Function(x) x.ObjectType)
      Public ReadOnly Property ObjectType As Enumerations.ObjectType
          Get
              Return GetProperty(_ObjectTypeProperty)
          End Get
      End Property
      Public ReadOnly Property ObjectTypeName As String
          Get
              ' Builds a display name from the enum member name on each read, so it always follows
              ' the loaded ObjectType.
              Return ObjectType.ToString.ToFriendlyName()
          End Get
      End Property

      Protected Shared ReadOnly _ServiceRequestNumberProperty As Csla.PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(x) x.ServiceRequestNumber)
      Public ReadOnly Property ServiceRequestNumber As String
          Get
              Return GetProperty(_ServiceRequestNumberProperty)
          End Get
      End Property


      ''' <summary>
      ''' Filled from the reader's plain Description column, not from a column with the property's
      ''' own name.
      ''' </summary>
      Protected Shared ReadOnly _ServiceRequestDescriptionProperty As Csla.PropertyInfo(Of String) = _
       RegisterProperty(Of String)(Function(x) x.ServiceRequestDescription)
      Public ReadOnly Property ServiceRequestDescription As String
          Get
              Return GetProperty(_ServiceRequestDescriptionProperty)
          End Get
      End Property
      Protected Shared ReadOnly _RequestTypeCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.RequestTypeCode)
      Public ReadOnly Property RequestTypeCode As String
          Get
              Return GetProperty(_RequestTypeCodeProperty)
          End Get
      End Property

      Protected Shared ReadOnly _RequestTypeDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.RequestTypeDescription)
      Public ReadOnly Property RequestTypeDescription As String
          Get
              Return GetProperty(_RequestTypeDescriptionProperty)
          End Get
      End Property

      Public ReadOnly Property RequestType As String
          Get
              ' RequestType, Customer, InvoiceCustomer, Status and Priority are joined from their
              ' code and description pairs by the shared CommonCommands formatter. A change to
              ' that formatter changes all five displays.
              Return CommonCommands.FormatCodeAndDescription(RequestTypeCode, RequestTypeDescription)
          End Get
      End Property

      Protected Shared ReadOnly _CustomerCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.CustomerCode)
      Public ReadOnly Property CustomerCode As String
          Get
              Return GetProperty(_CustomerCodeProperty)
          End Get
      End Property

      Protected Shared ReadOnly _CustomerNameProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.CustomerName)
      Public ReadOnly Property CustomerName As String
          Get
              Return GetProperty(_CustomerNameProperty)
          End Get
      End Property

      Public ReadOnly Property Customer As String
          Get
              Return CommonCommands.FormatCodeAndDescription(CustomerCode, CustomerName)
          End Get
      End Property

      Protected Shared ReadOnly _InvoiceCustomerCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.InvoiceCustomerCode)
      Public ReadOnly Property InvoiceCustomerCode As String
          Get
              Return GetProperty(_InvoiceCustomerCodeProperty)
          End Get
      End Property

      Protected Shared ReadOnly _InvoiceCustomerNameProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.InvoiceCustomerName)
      Public ReadOnly Property InvoiceCustomerName As String
          Get
              Return GetProperty(_InvoiceCustomerNameProperty)
          End Get
      End Property

      Public ReadOnly Property InvoiceCustomer As String
          Get
              Return CommonCommands.FormatCodeAndDescription(InvoiceCustomerCode, InvoiceCustomerName)
          End Get
      End Property

      Protected Shared ReadOnly _ReferenceProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Reference)
      Public ReadOnly Property Reference As String
          Get
              Return GetProperty(_ReferenceProperty)
          End Get
      End Property

      Protected Shared ReadOnly _StatusCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.StatusCode)
      Public ReadOnly Property StatusCode As String
          Get
              Return GetProperty(_StatusCodeProperty)
          End Get
      End Property

      Protected Shared ReadOnly _StatusDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.StatusDescription)
      Public ReadOnly Property StatusDescription As String
          Get
              Return GetProperty(_StatusDescriptionProperty)
          End Get
      End Property

      Public ReadOnly Property Status As String
          Get
              Return CommonCommands.FormatCodeAndDescription(StatusCode, StatusDescription)
          End Get
      End Property

      Protected Shared ReadOnly _PriorityCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PriorityCode)
      Public ReadOnly Property PriorityCode As String
          Get
              Return GetProperty(_PriorityCodeProperty)
          End Get
      End Property

      Protected Shared ReadOnly _PriorityDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PriorityDescription)
      Public ReadOnly Property PriorityDescription As String
          Get
              Return GetProperty(_PriorityDescriptionProperty)
          End Get
      End Property

      Public ReadOnly Property Priority As String
          Get
              Return CommonCommands.FormatCodeAndDescription(PriorityCode, PriorityDescription)
          End Get
      End Property

      Protected Shared ReadOnly _ObjectIdProperty As Csla.PropertyInfo(Of Int32)

      ''' <summary>
      ''' The IEnquiryDetail members are Private, so they are reachable only through the interface
      ''' and stay off the class's public surface. A service request has no transaction line, so
      ''' LineNumber, TransactionId, SourceOrderId and SourceOrderLineId return 0, both transaction
      ''' types return Nothing, and AuditNo returns an empty string.
      ''' </summary>
      Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
          Get
              Return 0
          End Get
      End Property

      Private ReadOnly Property TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
          Get
              Return Nothing
          End Get
      End Property

      Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
          Get
              Return 0
          End Get
      End Property

      Private ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
          Get
              Return Nothing
          End Get
      End Property

      Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
          Get
              Return 0
          End Get
      End Property

      ''' <summary>
      ''' A separate private name is needed because the public ObjectType property already uses that
      ''' name; it simply passes through the loaded value.
      ''' </summary>
      Private ReadOnly Property EnquiryDetailObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
          Get
              Return ObjectType
          End Get
      End Property

      ''' <summary>
      ''' Reports the service request id as the object id, so enquiry code that opens the object by
      ''' id opens the request.
      ''' </summary>
      Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
          Get
              Return Id
          End Get
      End Property

      Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
          Get
              Return String.Empty
          End Get
      End Property

      Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
          Get
              Return 0
          End Get
      End Property

      Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
          Get
              Return 0
          End Get
      End Property

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "
      Protected Sub New()
      End Sub

      ''' <summary>
      ''' Called once per reader row by the list's fetch loop. FetchChild runs Child_Fetch on the
      ''' row where the reader currently sits, so the caller must already have called Read.
      ''' </summary>
      Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceItemServiceRequestInfo
          Return DataPortal.FetchChild(Of ServiceItemServiceRequestInfo)(dr)
      End Function

      ''' <summary>
      ''' Column names differ from property names in two places: ServiceRequestId loads Id, and
      ''' Description loads ServiceRequestDescription. Renaming a column in the procedure means
      ''' updating the matching string here.
      ''' </summary>
      Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
          LoadProperty(_IdProperty, edr.GetInteger("ServiceRequestId"))
          LoadProperty(_ObjectTypeProperty, edr.GetEnum(Of Enumerations.ObjectType)("ObjectType"))
          LoadProperty(_ServiceRequestDescriptionProperty, edr.GetString("Description"))
          LoadProperty(_RequestTypeCodeProperty, edr.GetString("RequestTypeCode"))
          LoadProperty(_RequestTypeDescriptionProperty, edr.GetString("RequestTypeDescription"))
          LoadProperty(_CustomerCodeProperty, edr.GetString("CustomerCode"))
          LoadProperty(_CustomerNameProperty, edr.GetString("CustomerName"))
          LoadProperty(_InvoiceCustomerCodeProperty, edr.GetString("InvoiceCustomerCode"))
          LoadProperty(_InvoiceCustomerNameProperty, edr.GetString("InvoiceCustomerName"))
          LoadProperty(_ServiceRequestNumberProperty, edr.GetString("ServiceRequestNumber"))
          LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
          LoadProperty(_StatusCodeProperty, edr.GetString("StatusCode"))
          LoadProperty(_StatusDescriptionProperty, edr.GetString("StatusDescription"))
          LoadProperty(_PriorityCodeProperty, edr.GetString("PriorityCode"))
          LoadProperty(_PriorityDescriptionProperty, edr.GetString("PriorityDescription"))
      End Sub

#End Region

  End Class

  ''' <summary>
  ''' Read-only list of the service request rows for a service item. Its only entry point is the
  ''' Friend GetList, which keeps construction inside the assembly.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class ServiceItemServiceRequestInfoList
      Inherits CalvefenReadOnlyListBase(Of ServiceItemServiceRequestInfoList, ServiceItemServiceRequestInfo)

#Region " Authorization Rules "

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

      Private Sub New()
          ' Prevent direct Creation
      End Sub

      ''' <summary>
      ''' The item id and date range are wrapped in a ServiceItemTransactionViewCriteria.
      ''' DataPortal.Fetch uses the criteria type to pick the matching DataPortal_Fetch overload.
      ''' </summary>
      Friend Shared Function GetList(ServiceItemId As Int32, startDate As Date, endDate As Date) As ServiceItemServiceRequestInfoList
          Return DataPortal.Fetch(Of ServiceItemServiceRequestInfoList)(New ServiceItemTransactionViewCriteria(ServiceItemId, startDate, endDate))
      End Function

      Private Overloads Sub DataPortal_Fetch(criteria As ServiceItemTransactionViewCriteria)

          ' A read-only CSLA list rejects Add while IsReadOnly is True, so the flag is lowered for
          ' the load and raised again once every row is in.
          IsReadOnly = False

          ' Turning off change notifications stops one ListChanged event per added row while the
          ' list fills.
          RaiseListChangedEvents = False
          ' The Using blocks dispose the reader, the command and the connection manager in reverse
          ' order as each block exits.
          Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
              Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                  cmd.CommandType = CommandType.StoredProcedure
                  ' Runs the stored procedure on the platform connection, passing the service item
                  ' id from the criteria as its only parameter.
                  cmd.CommandText = "[sv].[getServiceItemServiceRequests]"
                  cmd.Parameters.AddWithValue("@ServiceItemId", criteria.ServiceItemId)

                  Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                      ' Each Read moves to the next result row, and GetObject turns that row into
                      ' one child. If no rows come back, the list stays empty.
                      While edr.Read
                          Me.Add(ServiceItemServiceRequestInfo.GetObject(edr))
                      End While
                  End Using
              End Using
          End Using

          ' Restores read-only mode and change notification after loading, so consumers see a
          ' fixed, bindable list.
          IsReadOnly = True
          RaiseListChangedEvents = True

      End Sub

#End Region

  End Class

End Namespace
