' A read-only CSLA business object describing one sales pick line for an enquiry, filled once from
' a single data reader row. A loader in the same assembly calls GetObject for each row. GetObject
' goes through DataPortal.FetchChild into Child_Fetch, which copies the row's columns into the
' registered properties. After loading, every public property only reads back what Child_Fetch
' stored, and nothing in the class changes it. The class also presents itself through
' IEnquiryDetail: the pick header id, the delivery customer and the line number fill the
' interface's generic slots, and the alternate-transaction, audit and source-order members return
' Nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Customers

Namespace Inventory.Enquiry

    ''' <summary>
    ''' Serializable is needed so the CSLA data portal can move instances between processes or
    ''' tiers.
    ''' </summary>
    <Serializable()>
    Public Class SalesPickLineInfo
        Inherits CalvefenReadOnlyBase(Of SalesPickLineInfo)
        Implements IEnquiryDetail

#Region " Business Methods "

#Region "Declarations"

        ''' <summary>
        ''' Each registration ties a property name, taken from the lambda, to CSLA managed storage
        ''' that GetProperty and LoadProperty use. This one is Protected and ReadOnly, like the
        ''' audit registrations below, so derived types can reach it.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' The registrations from here on back one read-only property each, with a matching name.
        ''' Values enter only through LoadProperty calls in Child_Fetch.
        ''' </summary>
        Private Shared _SalesPickIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesPickId)
        Private Shared _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared _SalesPickNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesPickNumber)
        Private Shared _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
        Private Shared _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)
        Private Shared _CustomerDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerDescription)
        Private Shared _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Private Shared _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Private Shared _LocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationId)
        Private Shared _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)
        Private Shared _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
        Private Shared _QtyToPickProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QtyToPick)
        Private Shared _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DeliveryDate)
        Private Shared _QtyPickProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QtyPick)
        Private Shared _PickedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Picked)
        Private Shared _ShortageReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ShortageReason)
        Private Shared _PackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Packed)
        Private Shared _OrderedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Ordered)
        ''' <summary>
        ''' NetDelivered has no column of its own; Child_Fetch derives it from the delivered and
        ''' returned quantities.
        ''' </summary>
        Private Shared _NetDeliveredProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.NetDelivered)
        Private Shared _QtyOutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QtyOutstanding)
        Private Shared _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)
        Private Shared _PriorityProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Priority)
        Private Shared _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)


        ''' <summary>
        ''' The four audit registrations are Protected Shared ReadOnly, so derived types can use
        ''' them. Their values come from the row's audit columns.
        ''' </summary>
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = _
                RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = _
                RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Overrides the base Id and holds the SalesPickLineId column, which identifies the line,
        ''' not the pick header.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' SalesPickId is the header that the line belongs to. The IEnquiryDetail TransactionId
        ''' member returns this value.
        ''' </summary>
        Public ReadOnly Property SalesPickId As Integer
            Get
                Return GetProperty(_SalesPickIdProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property SalesPickNumber As String
            Get
                Return GetProperty(_SalesPickNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the DeliveryCustomerId column, so it names the delivery customer. It is also
        ''' the ObjectId reported through IEnquiryDetail.
        ''' </summary>
        Public ReadOnly Property CustomerId As Integer
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
        End Property

        Public ReadOnly Property CustomerCode As String
            Get
                Return GetProperty(_CustomerCodeProperty)
            End Get
        End Property

        Public ReadOnly Property CustomerDescription As String
            Get
                Return GetProperty(_CustomerDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property LocationId As Integer
            Get
                Return GetProperty(_LocationIdProperty)
            End Get
        End Property

        Public ReadOnly Property LocationCode As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Public ReadOnly Property LocationDescription As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' QtyToPick comes from the QuantityToPick column, while QtyPick below comes from
        ''' QuantityPick. The two are loaded separately, and no code here compares them.
        ''' </summary>
        Public ReadOnly Property QtyToPick As Decimal
            Get
                Return GetProperty(_QtyToPickProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryDate As Date
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read directly from the QuantityPick column. Picked and ShortageReason are loaded
        ''' independently of it, and nothing here ties them together.
        ''' </summary>
        Public ReadOnly Property QtyPick As Decimal
            Get
                Return GetProperty(_QtyPickProperty)
            End Get
        End Property

        Public ReadOnly Property Picked As Boolean
            Get
                Return GetProperty(_PickedProperty)
            End Get
        End Property

        Public ReadOnly Property ShortageReason As String
            Get
                Return GetProperty(_ShortageReasonProperty)
            End Get
        End Property

        Public ReadOnly Property Packed As Boolean
            Get
                Return GetProperty(_PackedProperty)
            End Get
        End Property

        Public ReadOnly Property Ordered As Decimal
            Get
                Return GetProperty(_OrderedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed once during fetch as delivered minus returned. It is not recalculated when
        ''' read.
        ''' </summary>
        Public ReadOnly Property NetDelivered As Decimal
            Get
                Return GetProperty(_NetDeliveredProperty)
            End Get
        End Property

        ''' <summary>
        ''' Taken as stored from the QuantityOutstanding column. It is not derived here from Ordered
        ''' or NetDelivered, so it can differ from Ordered minus NetDelivered if the source data
        ''' does.
        ''' </summary>
        Public ReadOnly Property QtyOutstanding As Decimal
            Get
                Return GetProperty(_QtyOutstandingProperty)
            End Get
        End Property

        ''' <summary>
        ''' LineNo is also reported as IEnquiryDetail.LineNumber.
        ''' </summary>
        Public ReadOnly Property LineNo As Integer
            Get
                Return GetProperty(_LineNoProperty)
            End Get
        End Property

        Public ReadOnly Property Priority As Boolean
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedOn As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedOn As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The non-public parameterless constructor lets the data portal create instances, while
        ''' callers elsewhere must go through GetObject.
        ''' </summary>
        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can create lines. The reader must already be on
        ''' the row to load. FetchChild builds the object as a child and passes the reader on to
        ''' Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SalesPickLineInfo
            Return DataPortal.FetchChild(Of SalesPickLineInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads each value from the current row by column name, so the query behind the reader
        ''' must supply every column named here. LoadProperty sets values without running
        ''' authorization or business rules, which a read-only object needs because it has no
        ''' setters.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' The line's own key becomes Id, and the header key follows separately.
            LoadProperty(_IdProperty, edr.GetInteger("SalesPickLineId"))
            LoadProperty(_SalesPickIdProperty, edr.GetInteger("SalesPickId"))
            LoadProperty(_SalesPickNumberProperty, edr.GetString("SalesPickNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_LineNoProperty, edr.GetInteger("LineNo"))
            LoadProperty(_QtyToPickProperty, edr.GetDecimal("QuantityToPick"))
            LoadProperty(_QtyPickProperty, edr.GetDecimal("QuantityPick"))
            LoadProperty(_DeliveryDateProperty, edr.GetDateTime("DeliveryDate"))
            LoadProperty(_PickedProperty, edr.GetBoolean("Picked"))
            LoadProperty(_PackedProperty, edr.GetBoolean("Packed"))
            LoadProperty(_ShortageReasonProperty, edr.GetString("ShortageReason"))
            LoadProperty(_PriorityProperty, edr.GetBoolean("Priority"))
            LoadProperty(_OrderedProperty, edr.GetDecimal("QuantityOrdered"))
            ' Example: QuantityDelivered 10 and QuantityReturned 3 load NetDelivered as 7. A row
            ' with more returned than delivered gives a negative value, because no bound is
            ' applied.
            LoadProperty(_NetDeliveredProperty, edr.GetDecimal("QuantityDelivered") - edr.GetDecimal("QuantityReturned"))
            LoadProperty(_QtyOutstandingProperty, edr.GetDecimal("QuantityOutstanding"))


            ' All three customer fields come from the delivery customer columns.
            LoadProperty(_CustomerIdProperty, edr.GetInteger("DeliveryCustomerId"))
            LoadProperty(_CustomerCodeProperty, edr.GetString("DeliveryCustomerCode"))
            LoadProperty(_CustomerDescriptionProperty, edr.GetString("DeliveryCustomerName"))


            ' The unit of measure code and description come from the row. This class does not look
            ' them up.
            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            ' Location id, code and description are loaded together from the same row.
            LoadProperty(_LocationIdProperty, edr.GetInteger("LocationId"))
            LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, edr.GetString("LocationDescription"))

            LoadProperty(_NotesProperty, edr.GetString("Notes"))

            ' Audit values are copied as stored, without any conversion.
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
        End Sub

#End Region

#Region "IEnquiryDetail Implementation"

        ''' <summary>
        ''' The interface members are Private, so callers reach them only through an IEnquiryDetail
        ''' reference. TransactionId maps to the pick header id, not the line id.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return SalesPickId
            End Get
        End Property

        Private ReadOnly Property TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                ' Always SalesPick, whatever the row contains.
                Return Core.Enumerations.TransactionType.SalesPick
            End Get
        End Property

        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                ' Always Customer, which pairs with ObjectId returning the delivery customer's id.
                Return Core.Enumerations.ObjectType.Customer
            End Get
        End Property

        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                ' Matches the Customer object type reported above.
                Return Me.CustomerId
            End Get
        End Property

        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                ' Passes LineNo through unchanged.
                Return Me.LineNo
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                ' Nothing in a nullable TransactionType means no value, so no alternate
                ' transaction is reported.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                ' Returning Nothing from an Integer property yields 0, not a null.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                ' For a String, Nothing is a null reference, so callers must allow for a missing
                ' audit number.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                ' As with the alternate id, this Integer comes back as 0 for every line.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                ' Also 0 for every line, because Nothing converts to the Integer default.
                Return Nothing
            End Get
        End Property

#End Region

    End Class

End Namespace
