' Loads the service action header rows of one service request within a date range and exposes each
' row as a read-only object. The factory method GetList hands a criteria object to the data
' portal, whose DataPortal_Fetch runs a stored procedure. For each result row it calls GetObject,
' which goes through FetchChild into Child_Fetch to copy the row's columns into registered
' properties. Each header also answers IEnquiryDetail queries. Headers carry no alternate
' transaction, line, object or source order, so those members return zero, Nothing or
' ObjectType.None.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Service.Enquiry

    ''' <summary>
    ''' One read-only header row. Its values are set only through LoadProperty in Child_Fetch, and
    ''' no property has a setter.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestServiceActionHeaderInfo
        Inherits CalvefenReadOnlyBase(Of ServiceRequestServiceActionHeaderInfo)
        Implements IEnquiryDetail

#Region " Properties "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child_Fetch loads nothing into this registered property. The getter instead computes the
        ''' text from the TransactionType enum member name through ToFriendlyName on every read.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionTypeName)
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemId)
        Public ReadOnly Property ServiceItemId() As Integer
            Get
                Return GetProperty(_ServiceItemIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceItemCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemCode)
        Public ReadOnly Property ServiceItemCode() As String
            Get
                Return GetProperty(_ServiceItemCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceItemDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemDescription)
        Public ReadOnly Property ServiceItemDescription() As String
            Get
                Return GetProperty(_ServiceItemDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read with no registered property behind it. It joins ServiceItemCode
        ''' and ServiceItemDescription through FormatCodeAndDescription, so it follows whatever that
        ''' shared formatter produces.
        ''' </summary>
        Public ReadOnly Property ServiceItemName() As String
            Get
                Return Commands.CommonCommands.FormatCodeAndDescription(ServiceItemCode, ServiceItemDescription)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceRequestIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceRequestId)
        Public ReadOnly Property ServiceRequestId() As Integer
            Get
                Return GetProperty(_ServiceRequestIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceRequestNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestNumber)
        Public ReadOnly Property ServiceRequestNumber() As String
            Get
                Return GetProperty(_ServiceRequestNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceRequestDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestDescription)
        Public ReadOnly Property ServiceRequestDescription() As String
            Get
                Return GetProperty(_ServiceRequestDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built the same way from ServiceRequestNumber and ServiceRequestDescription. The
        ''' description comes from the result column named Description.
        ''' </summary>
        Public ReadOnly Property ServiceRequestName() As String
            Get
                Return Commands.CommonCommands.FormatCodeAndDescription(ServiceRequestNumber, ServiceRequestDescription)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

#End Region

#Region " IEnquiryDetail "

        ''' <summary>
        ''' The IEnquiryDetail members are private, so they are reachable only through the
        ''' interface. The constant zeros and Nothing here tell interface callers that a header has
        ''' no alternate transaction.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Renamed to avoid clashing with the public TransactionType property. It widens the
        ''' non-nullable enum to Nullable, so through this interface a header always reports a
        ''' transaction type.
        ''' </summary>
        Private ReadOnly Property TransactionType1 As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        ''' <summary>
        ''' The interface transaction id is the header's Id, which Child_Fetch fills from the
        ''' ServiceActionId column.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' A header is not a line, so it reports line number zero. The object and source order
        ''' members below likewise report zero or ObjectType.None.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.None
            End Get
        End Property

        ''' <summary>
        ''' Renamed because the public AuditNo property already takes that name. It simply returns
        ''' the loaded audit number.
        ''' </summary>
        Private ReadOnly Property AuditNo1 As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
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

#Region " Constructors "

        ''' <summary>
        ''' Protected so instances come from GetObject and the data portal rather than from direct
        ''' construction.
        ''' </summary>
        Protected Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Called by the list's DataPortal_Fetch once per row while the reader is positioned on
        ''' that row. FetchChild passes the same reader to Child_Fetch, which must only read the
        ''' current row and never advance it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceRequestServiceActionHeaderInfo

            Return Csla.DataPortal.FetchChild(Of ServiceRequestServiceActionHeaderInfo)(edr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Maps result columns to properties. Several names differ: Id comes from ServiceActionId,
        ''' TransactionNumber from ServiceActionNumber, and ServiceRequestDescription from
        ''' Description. Any change to the stored procedure's column names must be matched here.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            LoadProperty(_IdProperty, edr.GetInteger("ServiceActionId"))
            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("ServiceActionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_ServiceRequestIdProperty, edr.GetInteger("ServiceRequestId"))
            LoadProperty(_ServiceRequestNumberProperty, edr.GetString("ServiceRequestNumber"))
            LoadProperty(_ServiceRequestDescriptionProperty, edr.GetString("Description"))
            LoadProperty(_ServiceItemIdProperty, edr.GetInteger("ServiceItemId"))
            LoadProperty(_ServiceItemCodeProperty, edr.GetString("ServiceItemCode"))
            LoadProperty(_ServiceItemDescriptionProperty, edr.GetString("ServiceItemDescription"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The read-only collection of header rows for one service request and date range. Items keep
    ''' the order in which the stored procedure returns them.
    ''' </summary>
    <Serializable()> _
    Public Class ServiceRequestServiceActionHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestServiceActionHeaderInfoList, ServiceRequestServiceActionHeaderInfo)

#Region " Constructors "

        ''' <summary>
        ''' Private, so a list is created only through GetList and the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Used by ServiceRequestServiceActionHistory.HeaderList. It packs the request id and dates
        ''' into a ServiceRequestTransactionViewCriteria, and DataPortal.Fetch routes that to the
        ''' DataPortal_Fetch overload taking that criteria type.
        ''' </summary>
        Friend Shared Function GetList(ByVal ServiceRequestId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As ServiceRequestServiceActionHeaderInfoList

            Return DataPortal.Fetch(Of ServiceRequestServiceActionHeaderInfoList)(New ServiceRequestTransactionViewCriteria(ServiceRequestId, StartDate, EndDate))

        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ServiceRequestTransactionViewCriteria)

            ' The list is unlocked so Add is allowed during loading. ListChanged events are
            ' switched off so bound views are not notified once per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Both the connection manager and the command are disposed by their Using blocks once
            ' reading ends.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestServiceActionHeaderHistory]"

                    ' The criteria's ServiceRequest value is passed as the procedure's
                    ' @ServiceRequestId, with the two dates passed unchanged.
                    cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.ServiceRequest)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Each Read moves to the next row and GetObject builds one header from it.
                        ' An empty result leaves the list empty rather than raising an error.
                        While edr.Read
                            Me.Add(ServiceRequestServiceActionHeaderInfo.GetObject(edr))
                        End While

                    End Using

                End Using

            End Using

            ' Relocks the list after loading so callers cannot add or remove items, then turns
            ' ListChanged events back on.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
