' Provides the read-only rows and the list for the meter servicing history enquiry. The list's
' fetch runs one stored procedure with a key, a date range and an object type. It turns each
' result row into a line through the child data portal and passes the object type along, so every
' line knows which kind of enquiry produced it. Each line exposes its columns as read-only
' properties. It also answers the enquiry grid and transaction viewer interfaces, mostly with
' fixed values, and the stored object type decides which object a row links to. The list is
' writable only while it is being filled.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry
    ''' <summary>
    ''' One row of the history. All values are set once in Child_Fetch, and nothing in the class
    ''' changes them afterwards.
    ''' </summary>
    <Serializable()> _
    Public Class MeterServicingLineInfo
        Inherits CalvefenReadOnlyBase(Of MeterServicingLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail

#Region "Properties"

        Private _TransactionId As Integer
        ''' <summary>
        ''' Holds the servicing transaction's id, read from the MeterServicingId column, while Id
        ''' holds the line's own key. Both interfaces read this same value.
        ''' </summary>
        Public ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId, ITransactionLineViewerInfo.TransactionId
            Get
                Return Me._TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Returns a fixed value, since every row of this list is a meter servicing. The
        ''' IEnquiryDetail version below returns the same value as a nullable.
        ''' </summary>
        Public ReadOnly Property TransactionType As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return Enumerations.TransactionType.MeterServicing
            End Get
        End Property

        ''' <summary>
        ''' Built from the enum member's name through the ToFriendlyName string extension, so
        ''' renaming the enum member changes the displayed text.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>Retrieves the primary key identifier of this line</summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Id As Integer
        ''' <summary>Retrieves the transaction number of this meter servicing</summary>
        Public ReadOnly Property TransactionNumber As String
            Get
                Return _TransactionNumber
            End Get
        End Property

        Private _TransactionNumber As String
        ''' <summary>Gets the audit number field</summary>
        ''' <value>
        ''' A <see cref="String">string</see> representing the audit number of the field
        ''' </value>
        Public ReadOnly Property AuditNo As String
            Get
                Return _AuditNo
            End Get
        End Property

        Private _AuditNo As String

        ''' <summary>
        ''' Not a database column. It is copied from the list's criteria in Child_Fetch and used
        ''' only by the IEnquiryDetail ObjectId and ObjectType members.
        ''' </summary>
        Private _EnquiryObjectTypeId As Enumerations.ObjectType
        Private ReadOnly Property EnquiryObjectTypeId As Enumerations.ObjectType
            Get
                Return _EnquiryObjectTypeId
            End Get
        End Property

        ''' <summary>Gets the line no field</summary>
        ''' <value>
        ''' A <see cref="Integer">integer</see> representing the line number of the transaction
        ''' </value>
        Public ReadOnly Property LineNo As Integer
            Get
                Return _LineNo
            End Get
        End Property

        Private _LineNo As Integer
        Public ReadOnly Property MeterServicingTo As Date
            Get
                Return _MeterServicingTo
            End Get
        End Property

        Private _MeterServicingTo As Date
        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Private _Description As String
        ''' <summary>
        ''' Reading and the other Nullable fields are read with the reader's nullable getters, so a
        ''' missing value stays Nothing instead of becoming zero or a default date.
        ''' </summary>
        Public ReadOnly Property Reading As Nullable(Of Decimal)
            Get
                Return _Reading
            End Get
        End Property

        Private _Reading As Nullable(Of Decimal)
        Public ReadOnly Property ReadingDate As Nullable(Of Date)
            Get
                Return _ReadingDate
            End Get
        End Property

        Private _ReadingDate As Nullable(Of Date)
        Public ReadOnly Property Notes As String
            Get
                Return _Notes
            End Get
        End Property

        Private _Notes As String
        Public ReadOnly Property EstimatedReading As Boolean
            Get
                Return _EstimatedReading
            End Get
        End Property

        Private _EstimatedReading As Boolean
        Public ReadOnly Property CreateServiceRequest As Boolean
            Get
                Return _CreateServiceRequest
            End Get
        End Property

        Private _CreateServiceRequest As Boolean
        Public ReadOnly Property LastServiceReading As Nullable(Of Decimal)
            Get
                Return _LastServiceReading
            End Get
        End Property

        Private _LastServiceReading As Nullable(Of Decimal)
        Public ReadOnly Property LastServiceReadingDate As Nullable(Of Date)
            Get
                Return _LastServiceReadingDate
            End Get
        End Property

        Private _LastServiceReadingDate As Nullable(Of Date)
        Public ReadOnly Property DueDate As Nullable(Of Date)
            Get
                Return _DueDate
            End Get
        End Property

        Private _DueDate As Nullable(Of Date)
        'Meter values
        Public ReadOnly Property MeterCode As String
            Get
                Return _MeterCode
            End Get
        End Property

        Private _MeterCode As String
        Public ReadOnly Property MeterDescription As String
            Get
                Return _MeterDescription
            End Get
        End Property

        Private _MeterDescription As String
        Public ReadOnly Property ServiceItemId As Integer
            Get
                Return _ServiceItemId
            End Get
        End Property

        Private _ServiceItemId As Integer
        Public ReadOnly Property ServiceItemCode As String
            Get
                Return _ServiceItemCode
            End Get
        End Property

        Private _ServiceItemCode As String
        Public ReadOnly Property ServiceItemDescription As String
            Get
                Return _ServiceItemDescription
            End Get
        End Property

        Private _ServiceItemDescription As String
        Public ReadOnly Property CustomerId As Integer
            Get
                Return _CustomerId
            End Get
        End Property

        Private _CustomerId As Integer
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return _LastModifiedBy
            End Get
        End Property

        Private _LastModifiedBy As String
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return _LastModifiedOn
            End Get
        End Property

        Private _LastModifiedOn As Date
        Public ReadOnly Property CreatedBy As String
            Get
                Return _CreatedBy
            End Get
        End Property

        Private _CreatedBy As String
        Public ReadOnly Property CreatedOn As Date
            Get
                Return _CreatedOn
            End Get
        End Property

        Private _CreatedOn As Date
        ''' <summary>
        ''' Taken as-is from the row. This class does not apply it to Reading or to any other value.
        ''' </summary>
        Public ReadOnly Property QuantityPrecision As Integer
            Get
                Return _QuantityPrecision
            End Get
        End Property

        Private _QuantityPrecision As Integer
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return _HasDocument
            End Get
        End Property

        Private _HasDocument As Boolean

#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' The constructor is protected, so instances come from GetObject. The child data portal
        ''' can still create instances through this non-public constructor.
        ''' </summary>
        Protected Sub New()
            'require use of factory methods
        End Sub

        ''' <summary>
        ''' FetchChild creates the instance and calls Child_Fetch with the same two arguments. The
        ''' reader must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader,
                                         ByVal EnquiryObjectTypeId As Enumerations.ObjectType) As MeterServicingLineInfo
            Return DataPortal.FetchChild(Of MeterServicingLineInfo)(edr, EnquiryObjectTypeId)
        End Function

        ''' <summary>
        ''' Reads the current row by column name, so each named column must be in the stored
        ''' procedure's result. The object type comes from the caller, not from the row.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal EnquiryObjectTypeId As Enumerations.ObjectType)
            With edr
                Me._EnquiryObjectTypeId = EnquiryObjectTypeId
                Me._Id = .GetInteger("MeterServicingLineId")
                Me._TransactionId = .GetInteger("MeterServicingId")
                Me._TransactionNumber = .GetString("MeterServicingNumber")
                Me._MeterServicingTo = .GetDateTime("MeterServicingTo")
                Me._AuditNo = .GetString("AuditNo")
                Me._LineNo = .GetInteger("LineNo")
                Me._Description = .GetString("Description")
                Me._Reading = .GetNullableDecimal("Reading")
                Me._ReadingDate = .GetNullableDateTime("ReadingDate")
                Me._Notes = .GetString("Notes")
                Me._EstimatedReading = .GetBoolean("EstimatedReading")
                Me._CreateServiceRequest = .GetBoolean("CreateServiceRequest")
                Me._LastServiceReading = .GetNullableDecimal("LastServiceReading")
                Me._LastServiceReadingDate = .GetNullableDateTime("LastServiceReadingDate")
                Me._DueDate = .GetNullableDateTime("DueDate")
                Me._Notes = .GetString("Notes")
                'meter values/ attributes
                Me._MeterCode = .GetString("MeterCode")
                Me._MeterDescription = .GetString("MeterDescription")
                Me._CustomerId = .GetInteger("CustomerId")
                Me._ServiceItemId = .GetInteger("ServiceItemId")
                Me._ServiceItemCode = .GetString("ServiceItemCode")
                Me._ServiceItemDescription = .GetString("ServiceItemDescription")
                Me._QuantityPrecision = .GetInteger("QuantityPrecision")
                Me._HasDocument = .GetBoolean("HasDocument")
                Me._LastModifiedBy = .GetString("LastModifiedBy")
                Me._LastModifiedOn = .GetDateTime("LastModifiedOn")
                Me._CreatedBy = .GetString("CreatedBy")
                Me._CreatedOn = .GetDateTime("CreatedOn")
            End With
        End Sub

#End Region

#Region "IEnquiryDetail"
        ' Implemented so this can be used by the enquiry data grid and associated classes

        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                ' The grid line number is LineNo from the row, not the line's position in the
                ' list.
                Return LineNo
            End Get
        End Property

        ''' <summary>
        ''' The interface expects a nullable type, but this property always supplies MeterServicing
        ''' and never Nothing.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                ' Every row reports Journal as its alternate type with an id of 0. No journal id
                ' is read from the data.
                Return Enumerations.TransactionType.Journal
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                ' For a service model enquiry the row links to its service item, and for a service
                ' item enquiry to its customer. Every other enquiry type gets the fixed value 1.
                If EnquiryObjectTypeId = Enumerations.ObjectType.ServiceModel Then Return ServiceItemId
                If EnquiryObjectTypeId = Enumerations.ObjectType.ServiceItem Then Return CustomerId
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Pairs with ObjectId: ServiceModel enquiries give ServiceItemId with ServiceItem, and
        ''' ServiceItem enquiries give CustomerId with Customer. For any other type the return type
        ''' is a non-nullable enum, so Nothing becomes the enum's zero value while ObjectId returns
        ''' 1.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                If EnquiryObjectTypeId = Enumerations.ObjectType.ServiceModel Then Return Enumerations.ObjectType.ServiceItem
                If EnquiryObjectTypeId = Enumerations.ObjectType.ServiceItem Then Return Enumerations.ObjectType.Customer
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Grid consumers see an empty audit number, even though the public AuditNo property holds
        ''' the value read from the row.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

#End Region

#Region "ITransactionLineViewerInfo"

        ''' <summary>
        ''' The line key for the transaction viewer, which is the same value as Id.
        ''' </summary>
        Public ReadOnly Property TransactionLineId() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return Me._Id
            End Get
        End Property

        ''' <summary>
        ''' There is no source order link, so the grid gets 0 for both the order id and the order
        ''' line id.
        ''' </summary>
        Private ReadOnly Property SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of lines, filled only through GetList.
    ''' </summary>
    <Serializable()>
    Public Class MeterServicingLineInfolist
        Inherits CalvefenReadOnlyListBase(Of MeterServicingLineInfolist, MeterServicingLineInfo)

        Private Sub New()
            'use factory
        End Sub

        ''' <summary>
        ''' Each call makes a fresh database query. The criteria constructor takes the account id
        ''' after the two dates, so its argument order differs from this method's signature.
        ''' </summary>
        Friend Shared Function GetList(ByVal accountId As Integer,
                                       ByVal startDate As Date,
                                       ByVal endDate As Date,
                                       ByVal ObjectTypeId As Enumerations.ObjectType) As MeterServicingLineInfolist
            Return DataPortal.Fetch(Of MeterServicingLineInfolist)(New ServiceTransactionViewCriteria(startDate, endDate, accountId, ObjectTypeId))
        End Function

#Region "Data Access"

        ''' <summary>
        ''' The data portal invokes this with the criteria built in GetList. Rows are added while
        ''' the list is writable and change notifications are off, so bound grids see no per-row
        ''' events. Both settings are restored once every row has been read. An empty result gives
        ''' an empty list.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ServiceTransactionViewCriteria)
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = manager.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getMeterServicingHistoryLines]"

                    ' The key is sent as @Id. The procedure also receives the enquiry object type,
                    ' and each line keeps that same value for its link members.
                    cmd.Parameters.AddWithValue("@Id", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)
                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        ' Adds one line per result row, in the order the procedure returns them.
                        While edr.Read()
                            Add(MeterServicingLineInfo.GetObject(edr, criteria.ObjectTypeId))
                        End While
                    End Using
                End Using
            End Using

            ' Locks the list again so consumers cannot add or remove lines, then turns change
            ' events back on.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Private criteria that carries the four filter values into DataPortal_Fetch. It is
        ''' Serializable so it can cross the data portal, and its values are fixed once it is
        ''' constructed.
        ''' </summary>
        <Serializable()>
        Private Class ServiceTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As Date
            Public ReadOnly Property StartDate As Date
                Get
                    Return _startDate
                End Get
            End Property

            Private _endDate As Date
            Public ReadOnly Property EndDate As Date
                Get
                    Return _endDate
                End Get
            End Property

            Private _accountId As Integer
            Public ReadOnly Property AccountId As Integer
                Get
                    Return _accountId
                End Get
            End Property

            Private _ObjectTypeId As Enumerations.ObjectType
            Public ReadOnly Property ObjectTypeId As Enumerations.ObjectType
                Get
                    Return _ObjectTypeId
                End Get
            End Property

            Public Sub New(ByVal startDate As Date,
                           ByVal endDate As Date,
                           ByVal accountId As Integer,
                           ByVal ObjectTypeId As Enumerations.ObjectType)
                Me._startDate = startDate
                Me._endDate = endDate
                Me._accountId = accountId
                Me._ObjectTypeId = ObjectTypeId
            End Sub

        End Class

#End Region

    End Class

End Namespace
