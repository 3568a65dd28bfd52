' Holds one read-only manufacture transaction line for enquiry screens, filled from a single data
' reader row through the CSLA child fetch path. GetObject calls DataPortal.FetchChild, which
' constructs the object and runs Child_Fetch, which delegates to FetchManufactureTransaction. That
' method copies the row's columns into private fields and derives base-unit quantities by
' multiplying by the unit of measure factor and rounding to four places; which quantities get
' filled depends on the transaction type. The public properties only return those fields, and
' private explicit implementations map the line onto IEnquiryDetail, presenting the customer as
' the related object.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Inventory.Enquiry
    ''' <summary>
    ''' ITransactionLineViewerInfo is served directly by public properties, while IEnquiryDetail is
    ''' served mostly by private aliases further down.
    ''' </summary>
    <Serializable()> _
    Public Class ManufactureLineInfo
        Inherits CalvefenReadOnlyBase(Of ManufactureLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail

#Region " Business Methods "
        Private _Id As Integer
        ''' <summary>
        ''' This is the value of the TransactionLineId column, and it is also what the viewer
        ''' interface sees as TransactionLineId.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return Me._Id
            End Get
        End Property

        Private _TransactionId As Integer
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return Me._TransactionId
            End Get
        End Property


        Private _TransactionType As TransactionType
        Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return Me._TransactionType
            End Get
        End Property

        ''' <summary>
        ''' The name is computed on each read from the enum member name through the ToFriendlyName
        ''' extension and is not stored.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName

            End Get
        End Property

        Private _TransactionNumber As String
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return Me._TransactionNumber
            End Get
        End Property

        Private _TransactionDescription As String
        Public ReadOnly Property TransactionDescription() As String
            Get
                Return Me._TransactionDescription
            End Get
        End Property

        Private _TransactionDate As Date
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return Me._TransactionDate
            End Get
        End Property

        ''' <summary>
        ''' This is filled only for ManufactureOrder lines; for every other type it stays Nothing.
        ''' </summary>
        Private _QuantityReturned As Decimal?
        Public ReadOnly Property QuantityReturned() As Decimal?
            Get
                Return Me._QuantityReturned
            End Get
        End Property

        ''' <summary>
        ''' This is the base-unit value of QuantityReturned. It keeps a positive sign for a positive
        ''' quantity, unlike BaseQuantity on return lines.
        ''' </summary>
        Private _BaseQuantityReturned As Decimal?
        Public ReadOnly Property BaseQuantityReturned() As Decimal?
            Get
                Return Me._BaseQuantityReturned
            End Get
        End Property

        ''' <summary>
        ''' Like QuantityReturned, this is filled only for ManufactureOrder lines.
        ''' </summary>
        Private _QuantityIssued As Decimal?
        Public ReadOnly Property QuantityIssued() As Decimal?
            Get
                Return Me._QuantityIssued
            End Get
        End Property

        Private _BaseQuantityIssued As Decimal?
        Public ReadOnly Property BaseQuantityIssued() As Decimal?
            Get
                Return Me._BaseQuantityIssued
            End Get
        End Property

        ''' <summary>
        ''' This is filled only for ManufactureIssue and ManufactureReturn lines and stays Nothing
        ''' for other types.
        ''' </summary>
        Private _Quantity As Decimal?
        Public ReadOnly Property Quantity() As Decimal?
            Get
                Return Me._Quantity
            End Get
        End Property

        ''' <summary>
        ''' The value is signed in base units, positive for issues and negative for returns. For
        ''' example, a return of 2.5 at factor 12 gives -30.0000.
        ''' </summary>
        Private _BaseQuantity As Decimal?
        Public ReadOnly Property BaseQuantity() As Decimal?
            Get
                Return Me._BaseQuantity
            End Get
        End Property

        ''' <summary>
        ''' This is read for every transaction type and stays Nothing when the column is null.
        ''' </summary>
        Private _QuantityOrdered As Decimal?
        Public ReadOnly Property QuantityOrdered() As Decimal?
            Get
                Return Me._QuantityOrdered
            End Get
        End Property

        Private _BaseQuantityOrdered As Decimal?
        Public ReadOnly Property BaseQuantityOrdered() As Decimal?
            Get
                Return Me._BaseQuantityOrdered
            End Get
        End Property
        Private _UnitCost As Decimal
        Public ReadOnly Property UnitCost() As Decimal
            Get
                Return Me._UnitCost
            End Get

        End Property
        Private _TotalCost As Decimal
        Public ReadOnly Property TotalCost() As Decimal

            Get
                Return Me._TotalCost
            End Get

        End Property
        Private _CustomerId As Integer
        Public ReadOnly Property CustomerId() As Integer
            Get
                Return Me._CustomerId
            End Get
        End Property
        ''' <summary>
        ''' True when the line has nothing outstanding, derived from the IsLineOutstanding column
        ''' being zero.
        ''' </summary>
        Private _Completed As Boolean
        Public ReadOnly Property Completed() As Boolean
            Get
                Return Me._Completed
            End Get
        End Property
        Private _LineNumber As Integer
        Public ReadOnly Property LineNumber() As Integer
            Get
                Return Me._LineNumber
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return Me._Description
            End Get
        End Property

        Private _CreatedBy As String
        Public ReadOnly Property CreatedBy() As String
            Get
                Return Me._CreatedBy
            End Get
        End Property

        Private _CreatedOn As Date
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return Me._CreatedOn
            End Get
        End Property

        Private _LastModifiedBy As String
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return Me._LastModifiedBy
            End Get
        End Property

        Private _LastModifiedOn As Date
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return Me._LastModifiedOn
            End Get
        End Property

        Private _CustomerCode As String
        Public ReadOnly Property CustomerCode() As String
            Get
                Return Me._CustomerCode
            End Get
        End Property

        Private _CustomerName As String
        Public ReadOnly Property CustomerName() As String
            Get
                Return Me._CustomerName
            End Get
        End Property

        Private _FromLocationCode As String
        Public ReadOnly Property FromLocationCode() As String
            Get
                Return Me._FromLocationCode
            End Get
        End Property

        Private _FromLocationDescription As String
        Public ReadOnly Property FromLocationDescription() As String
            Get
                Return Me._FromLocationDescription
            End Get
        End Property

        Private _ToLocationCode As String
        Public ReadOnly Property ToLocationCode() As String
            Get
                Return Me._ToLocationCode
            End Get
        End Property

        Private _ToLocationDescription As String
        Public ReadOnly Property ToLocationDescription() As String
            Get
                Return Me._ToLocationDescription
            End Get
        End Property

        Private _Notes As String
        Public ReadOnly Property Notes() As String
            Get
                Return Me._Notes
            End Get
        End Property

        Private _SourceManufactureOrderNumber As String
        Public ReadOnly Property SourceManufactureOrderNumber() As String
            Get
                Return Me._SourceManufactureOrderNumber
            End Get
        End Property

        Private _UnitOfMeasureCode As String
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return Me._UnitOfMeasureCode
            End Get
        End Property

        Private _UnitOfMeasureDescription As String
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return Me._UnitOfMeasureDescription
            End Get
        End Property

        ''' <summary>
        ''' This is private because it is used only to derive the base quantities during the fetch.
        ''' </summary>
        Private _UnitOfMeasureFactor As Decimal?
        Private ReadOnly Property UnitOfMeasureFactor() As Decimal?
            Get
                Return Me._UnitOfMeasureFactor
            End Get
        End Property

        Private _HasDocument As Boolean
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return Me._HasDocument
            End Get
        End Property

        Private _SourceOrderId As Integer
        ''' <summary>
        ''' Source order id, if the transaction was generated by another.
        ''' </summary>
        Public ReadOnly Property SourceOrderId() As Integer
            Get
                Return Me._SourceOrderId
            End Get
        End Property

        Private _SourceOrderLineId As Integer
        ''' <summary>
        ''' Source order line id, if object is created from another object.
        ''' </summary>
        Public ReadOnly Property SourceOrderLineId() As Integer
            Get
                Return Me._SourceOrderLineId
            End Get
        End Property

        Private _SourceOrderNumber As String
        ''' <summary>
        ''' Source order number, if object is created from another object.
        ''' </summary>
        Public ReadOnly Property SourceOrderNumber() As String
            Get
                Return _SourceOrderNumber
            End Get
        End Property

        Private _SourceOrderReference As String
        ''' <summary>
        ''' Source order reference (customer order no), if object is created from another object.
        ''' </summary>
        Public ReadOnly Property SourceOrderReference() As String
            Get
                Return Me._SourceOrderReference
            End Get

        End Property

        ''' <summary>
        ''' These private explicit implementations let IEnquiryDetail read the values without adding
        ''' public members. The trailing 1 in the names only avoids clashing with the public
        ''' properties of the same name.
        ''' </summary>
        Private ReadOnly Property LineNumber1() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' This widens the stored enum to the interface's nullable type; the result is never
        ''' Nothing because the field is not nullable.
        ''' </summary>
        Private ReadOnly Property TransactionType1() As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId1() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' No alternate transaction is recorded for these lines, so the interface gets Nothing.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType() As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing converted to Integer yields 0, so the alternate id reads as 0.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The related object exposed for enquiry is the customer, paired with ObjectType.Customer
        ''' below.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return CustomerId
            End Get
        End Property

        Private ReadOnly Property ObjectType1() As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.Customer
            End Get
        End Property

        ''' <summary>
        ''' No audit number is carried on these lines, so an empty string is returned.
        ''' </summary>
        Private ReadOnly Property AuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty

            End Get
        End Property

        Private ReadOnly Property SourceOrderId1() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return SourceOrderId
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId1() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Me.SourceOrderLineId
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is protected so that instances come through GetObject and the data
        ''' portal rather than being constructed directly from outside the class hierarchy.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' This reads the reader's current row as it stands; nothing in this class advances the
        ''' reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ManufactureLineInfo

            ' FetchChild creates the instance and invokes the matching Child_Fetch overload with
            ' the reader passed through.
            Return DataPortal.FetchChild(Of ManufactureLineInfo)(edr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Load a <see cref="ManufactureLineInfo">ManufactureLineInfo</see>
        ''' </summary>
        ''' <param name="edr">Data reader to draw values from</param>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            Me.FetchManufactureTransaction(edr)

        End Sub

        ''' <summary>
        ''' Populate the business object from the transaction data reader
        ''' </summary>
        Private Sub FetchManufactureTransaction(ByVal edr As ExtendedSafeDataReader)

            With edr
                Me._Id = .GetInteger("TransactionLineId")
                Me._UnitCost = .GetDecimal("UnitCost")
                Me._TotalCost = .GetDecimal("TotalCost")
                Me._Description = .GetString("Description")
                Me._Notes = .GetString("Notes")
                Me._FromLocationCode = .GetString("FromLocationCode")
                Me._FromLocationDescription = .GetString("FromLocationDescription")
                Me._ToLocationCode = .GetString("ToLocationCode")
                Me._ToLocationDescription = .GetString("ToLocationDescription")
                Me._LineNumber = .GetInteger("LineNo")
                Me._SourceManufactureOrderNumber = .GetString("SourceManufactureOrderNumber")
                ' The source order fields come from sales order columns: SalesOrderLineId here and
                ' SalesOrderId below.
                Me._SourceOrderLineId = .GetInteger("SalesOrderLineId")
                Me._HasDocument = .GetBoolean("HasDocument")

                'Transaction
                Me._TransactionDescription = .GetString("TransactionDescription")
                ' The transaction type is read before the quantity block below, which branches on
                ' it.
                Me._TransactionType = .GetEnum(Of TransactionType)("TransactionTypeId")
                Me._TransactionId = .GetInteger("TransactionId")
                Me._TransactionNumber = .GetString("TransactionNumber")
                'Dates
                Me._TransactionDate = .GetDateTime("TransactionDate")
                'Customer
                Me._CustomerId = .GetInteger("CustomerId")
                Me._CustomerName = .GetString("CustomerName")
                Me._CustomerCode = .GetString("CustomerCode")
                'Audit
                Me._CreatedBy = .GetString("CreatedBy")
                Me._CreatedOn = .GetDateTime("CreatedOn")
                Me._LastModifiedBy = .GetString("LastModifiedBy")
                Me._LastModifiedOn = .GetDateTime("LastModifiedOn")
                'Source
                Me._SourceOrderId = .GetInteger("SalesOrderId")
                Me._SourceOrderNumber = .GetString("SourceOrderNumer")
                Me._SourceOrderReference = .GetString("SourceOrderReference")
                'Conversion factor
                Me._UnitOfMeasureFactor = .GetNullableDecimal("UnitOfMeasureFactor")

                ' Issue and return lines carry a single Quantity, and order lines carry issued and
                ' returned totals. Any other transaction type leaves all six of those quantity
                ' fields as Nothing.
                If Me._TransactionType = TransactionType.ManufactureIssue OrElse Me._TransactionType = TransactionType.ManufactureReturn Then
                    Me._Quantity = .GetNullableDecimal("Quantity")
                    ' Multiplying nullable decimals gives Nothing if either side is Nothing, and
                    ' .Value then throws, so Quantity and the factor must both be present for
                    ' these types. Rounding is to four places with midpoints away from zero, so
                    ' 1.23455 becomes 1.2346. The sign is applied after rounding, which makes
                    ' returns negative.
                    Me._BaseQuantity = CDec(If(Me._TransactionType = TransactionType.ManufactureReturn, -1, 1)) * Decimal.Round((Me.Quantity * Me.UnitOfMeasureFactor).Value, 4, MidpointRounding.AwayFromZero)
                ElseIf Me._TransactionType = TransactionType.ManufactureOrder Then
                    Me._QuantityIssued = .GetNullableDecimal("QuantityIssued")
                    Me._QuantityReturned = .GetNullableDecimal("QuantityReturned")
                    ' Issued and returned base values carry no sign flip; for example, 0.33333
                    ' issued at factor 3 gives 0.99999, which rounds to 1.0000. As above, a null
                    ' quantity or factor makes .Value throw.
                    Me._BaseQuantityIssued = Decimal.Round((Me.QuantityIssued * Me.UnitOfMeasureFactor).Value, 4, MidpointRounding.AwayFromZero)
                    Me._BaseQuantityReturned = Decimal.Round((Me._QuantityReturned * Me._UnitOfMeasureFactor).Value, 4, MidpointRounding.AwayFromZero)
                End If

                Me._QuantityOrdered = .GetNullableDecimal("QuantityOrdered")
                ' The guard lets a missing ordered quantity leave its base value as Nothing
                ' instead of throwing. A null factor with an ordered quantity present still makes
                ' .Value throw.
                If Me.QuantityOrdered IsNot Nothing Then
                    Me._BaseQuantityOrdered = Decimal.Round((Me.QuantityOrdered * Me.UnitOfMeasureFactor).Value, 4, MidpointRounding.AwayFromZero)
                End If

                'Unit of Measure
                Me._UnitOfMeasureCode = .GetString("UnitOfMeasureCode")
                Me._UnitOfMeasureDescription = .GetString("UnitOfMeasureDescription")
                ' This inverts the flag: an IsLineOutstanding of 0 gives 1, which converts to
                ' True, and any other value gives 0, which converts to False.
                Me._Completed = CBool(If(.GetInteger("IsLineOutstanding") = 0, 1, 0))
            End With

        End Sub

#End Region

    End Class
End Namespace
