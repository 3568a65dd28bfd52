' Holds the read-only service-request rows for a service model and the enquiry object that exposes
' them. When the LineList getter of ServiceModelServiceRequests finds nothing cached, it calls
' ServiceModelServiceRequestInfoList.GetList. That goes through the CSLA data portal to
' DataPortal_Fetch, which runs the stored procedure and turns each row into a
' ServiceModelServiceRequestInfo via GetObject, FetchChild and Child_Fetch. The fetched list is
' cached in a managed property until InvalidateData clears it, so the next read of LineList
' queries again. Each row also answers the IEnquiryDetail contract, giving real values only for
' object type and id.
#Region " Imports "

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Extensions

#End Region

Namespace Service.Enquiry

#Region " ServiceModelServiceRequestInfo "

    ''' <summary>
    ''' One read-only enquiry row for a service request. Every value is loaded once in Child_Fetch
    ''' and is only read after that; several properties pair a code with its description for
    ''' display.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelServiceRequestInfo
        Inherits CalvefenReadOnlyBase(Of ServiceModelServiceRequestInfo)
        Implements IEnquiryDetail

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Registered CSLA properties are read through GetProperty and written only through
        ''' LoadProperty in Child_Fetch, so none of them has a public setter.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceRequestNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ServiceRequestNumber)
        Public ReadOnly Property ServiceRequestNumber As String
            Get
                Return GetProperty(_ServiceRequestNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Core.Enumerations.ObjectType) = RegisterProperty(Of Core.Enumerations.ObjectType)(Function(p) p.ObjectType)
        Public ReadOnly Property ObjectType As Core.Enumerations.ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property
        ''' <summary>
        ''' Display text for ObjectType, made by passing the enum member's name through the
        ''' ToFriendlyName extension rather than showing the raw name.
        ''' </summary>
        Public ReadOnly Property ObjectTypeName As String
            Get
                Return ObjectType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _ServiceRequestDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ServiceRequestDescription)
        Public ReadOnly Property ServiceRequestDescription As String
            Get
                Return GetProperty(_ServiceRequestDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Service requests have no source order, so this member of the interface returns Nothing,
        ''' which an Integer reads as 0.
        ''' </summary>
        Private ReadOnly Property ISourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ISourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

        Protected Shared ReadOnly _RequestTypeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.RequestTypeCode)
        Public ReadOnly Property RequestTypeCode As String
            Get
                Return GetProperty(_RequestTypeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _RequestTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.RequestTypeDescription)
        Public ReadOnly Property RequestTypeDescription As String
            Get
                Return GetProperty(_RequestTypeDescriptionProperty)
            End Get
        End Property
        ''' <summary>
        ''' Code combined with description
        ''' </summary>
        Public ReadOnly Property RequestType As String
            Get
                Return CommonCommands.FormatCodeAndDescription(RequestTypeCode, RequestTypeDescription)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceItemCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ServiceItemCode)
        Public ReadOnly Property ServiceItemCode As String
            Get
                Return GetProperty(_ServiceItemCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceItemDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ServiceItemDescription)
        Public ReadOnly Property ServiceItemDescription As String
            Get
                Return GetProperty(_ServiceItemDescriptionProperty)
            End Get
        End Property
        ''' <summary>
        ''' Code combined with description
        ''' </summary>
        Public ReadOnly Property ServiceItemName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(ServiceItemCode, ServiceItemDescription)
            End Get
        End Property

        Protected Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CustomerCode)
        Public ReadOnly Property CustomerCode As String
            Get
                Return GetProperty(_CustomerCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CustomerName)
        Public ReadOnly Property CustomerName As String
            Get
                Return GetProperty(_CustomerNameProperty)
            End Get
        End Property
        ''' <summary>
        ''' Built from CustomerCode and CustomerName in the same way as the other
        ''' code-and-description pairs.
        ''' </summary>
        Public ReadOnly Property Customer As String
            Get
                Return CommonCommands.FormatCodeAndDescription(CustomerCode, CustomerName)
            End Get
        End Property

        Protected Shared ReadOnly _InvoiceCustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.InvoiceCustomerCode)
        Public ReadOnly Property InvoiceCustomerCode As String
            Get
                Return GetProperty(_InvoiceCustomerCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _InvoiceCustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.InvoiceCustomerName)
        Public ReadOnly Property InvoiceCustomerName As String
            Get
                Return GetProperty(_InvoiceCustomerNameProperty)
            End Get
        End Property
        ''' <summary>
        ''' InvoiceCustomerCode and InvoiceCustomerName are loaded separately from the customer
        ''' pair, so the two can differ.
        ''' </summary>
        Public ReadOnly Property InvoiceCustomer As String
            Get
                Return CommonCommands.FormatCodeAndDescription(InvoiceCustomerCode, InvoiceCustomerName)
            End Get
        End Property

        Protected Shared ReadOnly _UniqueIdentifierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.UniqueIdentifier)
        Public ReadOnly Property UniqueIdentifier As String
            Get
                Return GetProperty(_UniqueIdentifierProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StatusCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.StatusCode)
        Public ReadOnly Property StatusCode As String
            Get
                Return GetProperty(_StatusCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StatusDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.StatusDescription)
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

        Protected Shared ReadOnly _PriorityCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PriorityCode)
        Public ReadOnly Property PriorityCode As String
            Get
                Return GetProperty(_PriorityCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PriorityDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PriorityDescription)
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

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer)

#Region " IEnquiryDetail "

        ''' <summary>
        ''' The IEnquiryDetail members below are private, so they are only reachable through the
        ''' interface, and they do not widen the class's public surface.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing in a Nullable(Of TransactionType) means no value, so callers see no transaction
        ''' type. The two Integer transaction ids that follow give 0.
        ''' </summary>
        Private ReadOnly Property ITransactionType() As System.Nullable(Of Core.Enumerations.TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ITransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IAlternateTransactionType() As System.Nullable(Of Core.Enumerations.TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IAlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Object type and object id are the only interface members that return data. They let
        ''' enquiry code treat this row as the object it describes, with the id being
        ''' ServiceRequestId.
        ''' </summary>
        Private ReadOnly Property IObjectType() As Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Me.ObjectType
            End Get
        End Property

        Private ReadOnly Property IObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.Id
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string rather than Nothing, so callers that use the audit number as a
        ''' string need no null check.
        ''' </summary>
        Private ReadOnly Property IAuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

#End Region

#End Region

#Region " Fetch "

        ''' <summary>
        ''' CSLA's data portal creates the object through this parameterless constructor before it
        ''' calls Child_Fetch.
        ''' </summary>
        Protected Sub New()
            ' must have parameter-less constructor
        End Sub

        ''' <summary>
        ''' The caller passes a reader that is already on the current row. FetchChild hands the
        ''' reader on to Child_Fetch through the object array, so this method does not move the
        ''' reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As ServiceModelServiceRequestInfo

            Return DataPortal.FetchChild(Of ServiceModelServiceRequestInfo)(New Object() {dr})

        End Function

        ''' <summary>
        ''' Each column name read here must appear in the result set of
        ''' getServiceModelServiceRequests; a missing or renamed column fails at this point.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            ' Id comes from the ServiceRequestId column, and IEnquiryDetail.ObjectId also reports
            ' it.
            LoadProperty(_IdProperty, edr.GetInteger("ServiceRequestId"))

            ' The ObjectType column is turned into the ObjectType enum by the reader's GetEnum.
            LoadProperty(_ObjectTypeProperty, edr.GetEnum(Of Core.Enumerations.ObjectType)("ObjectType"))

            LoadProperty(_ServiceRequestDescriptionProperty, edr.GetString("Description"))
            LoadProperty(_RequestTypeCodeProperty, edr.GetString("RequestTypeCode"))
            LoadProperty(_RequestTypeDescriptionProperty, edr.GetString("RequestTypeDescription"))
            LoadProperty(_ServiceItemCodeProperty, edr.GetString("ServiceItemCode"))
            LoadProperty(_ServiceItemDescriptionProperty, edr.GetString("ServiceItemDescription"))
            LoadProperty(_CustomerCodeProperty, edr.GetString("CustomerCode"))
            LoadProperty(_CustomerNameProperty, edr.GetString("CustomerName"))
            LoadProperty(_InvoiceCustomerCodeProperty, edr.GetString("InvoiceCustomerCode"))
            LoadProperty(_InvoiceCustomerNameProperty, edr.GetString("InvoiceCustomerName"))

            LoadProperty(_ServiceRequestNumberProperty, edr.GetString("ServiceRequestNumber"))
            LoadProperty(_UniqueIdentifierProperty, edr.GetString("UniqueIdentifier"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))

            LoadProperty(_StatusCodeProperty, edr.GetString("StatusCode"))
            LoadProperty(_StatusDescriptionProperty, edr.GetString("StatusDescription"))

            LoadProperty(_PriorityCodeProperty, edr.GetString("PriorityCode"))
            LoadProperty(_PriorityDescriptionProperty, edr.GetString("PriorityDescription"))

        End Sub

#End Region

    End Class

#End Region

#Region " ServiceModelServiceRequestInfoList "

    ''' <summary>
    ''' A read-only collection of service-request rows. It is filled only by DataPortal_Fetch and is
    ''' locked against changes once loading ends.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelServiceRequestInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelServiceRequestInfoList, ServiceModelServiceRequestInfo)

#Region "Factory Methods"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Factory method. Loads a <see cref="ServiceModelServiceRequestInfoList"/> collection.
        ''' </summary>
        ''' <returns>A reference to the requested <see cref="ServiceModelServiceRequestInfoList"/> collection object.</returns>
        Friend Shared Function GetList(ByVal ServiceModelId As Integer, ByVal startDate As DateTime, ByVal endDate As Date) As ServiceModelServiceRequestInfoList
            ' The criteria carry the model id and the date range. DataPortal.Fetch sends them to
            ' DataPortal_Fetch below.
            Return DataPortal.Fetch(Of ServiceModelServiceRequestInfoList)(New ServiceModelTransactionViewCriteria(ServiceModelId, startDate, endDate))
        End Function

#End Region

#Region "Privates"

        Private Sub DataPortal_Fetch(ByVal criteria As ServiceModelTransactionViewCriteria)
            ' The list is read-only when it is not loading. Clearing IsReadOnly lets Add work, and
            ' turning off change events stops a notification for each row added.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Opens a Platform-type connection through the shared connection manager. The Using
            ' blocks dispose of the connection, the command and the reader when the loop ends.
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceModelServiceRequests]"
                    ' Only ServiceModelId is added as a parameter, so the stored procedure chooses
                    ' which rows to return.
                    cmd.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)

                    Using reader As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each Read moves to the next row before GetObject copies it, so the list
                        ' keeps the procedure's row order.
                        While reader.Read
                            Me.Add(ServiceModelServiceRequestInfo.GetObject(reader))
                        End While
                    End Using
                End Using
            End Using
            ' Restores the read-only state and change events once every row has been added.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

#Region " ServiceModelServiceRequests "

    ''' <summary>
    ''' Enquiry object for a service model that lazily exposes its service requests. The model id
    ''' and start and end dates come from the generic base it inherits.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelServiceRequests
        Inherits ServiceModelTransactionHistory(Of ServiceModelServiceRequests)

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Registered by an explicit name and owner type rather than by a lambda. LineList is the
        ''' name that the getter and InvalidateData share.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceModelServiceRequestInfoList) = _
                 RegisterProperty(Of ServiceModelServiceRequestInfoList)(GetType(ServiceModelServiceRequests), New PropertyInfo(Of ServiceModelServiceRequestInfoList)("LineList"))

        Public ReadOnly Property LineList() As ServiceModelServiceRequestInfoList
            Get
                ' Fetches only when the field has never been loaded or has been cleared to
                ' Nothing. The first read runs the query, later reads reuse the list, and a read
                ' after InvalidateData runs the query again.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse Me.ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceModelServiceRequestInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Sets the date range choice to LastYear on objects built through this constructor.
        ''' </summary>
        Private Sub New()
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastYear)
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Sets LastYear before the base create runs, so the base sees that choice while it sets up
        ''' the new object.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastYear)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Clears only the cached list and keeps the id and the dates, so the next LineList read
        ''' fetches again with the current date range.
        ''' </summary>
        Public Overrides Sub InvalidateData()
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class

#End Region

End Namespace
