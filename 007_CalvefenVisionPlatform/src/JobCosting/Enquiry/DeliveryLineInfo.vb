' Builds one line of a sales or purchase delivery or return as a read-only, serializable CSLA
' object for enquiry and transaction-line viewers. A caller holds an ExtendedSafeDataReader on a
' row and calls GetObject with the line's transaction type. GetObject rejects any other type;
' otherwise DataPortal.FetchChild runs Child_Fetch, which stores the type and hands the reader to
' one of four routines that copy that row's columns into the registered properties. The four
' routines read differently named columns for the same property and apply different signs, so a
' value's meaning depends on TransactionType. Values reach callers through public read-only
' properties and through the ITransactionLineViewerInfo and IEnquiryDetail interfaces.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' The Serializable attribute lets the object be serialized when the data portal or a caller
    ''' copies it; the registered property values make up its whole per-instance state.
    ''' </summary>
    <Serializable()>
    Public Class DeliveryLineInfo
        Inherits CalvefenReadOnlyBase(Of DeliveryLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail


        ''' <summary>
        ''' Each property below pairs a shared PropertyInfo field, registered once for the type,
        ''' with a getter that reads the per-instance value through GetProperty.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        ''' <summary>
        ''' Overrides the base Id and also serves as ITransactionLineViewerInfo.TransactionLineId,
        ''' so both names return the same line key, taken from SalesDeliveryLineId,
        ''' SalesReturnLineId, PurchaseDeliveryLineId or PurchaseReturnLineId depending on the type.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the parent transaction's key from SalesDeliveryId, SalesReturnId,
        ''' PurchaseDeliveryId or PurchaseReturnId; the same value is handed out through
        ''' IEnquiryDetail.TransactionId.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("TransactionId"))
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' TransactionType is not read from the reader: Child_Fetch loads it from the argument
        ''' given to GetObject before any column is read, and the choice of fetch routine depends on
        ''' that value.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(New PropertyInfo(Of Enumerations.TransactionType)("TransactionType"))
        Public ReadOnly Property TransactionType() As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' TransactionNumber comes from SalesDeliveryNumber, SalesReturnNumber,
        ''' PurchaseDeliveryNumber or PurchaseReturnNumber, while TransactionDate uses a
        ''' TransactionDate column with the same name in all four routines.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("TransactionNumber"))
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate"))
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity carries a sign chosen by the fetch routine: sales deliveries and purchase
        ''' returns store the column negated, while sales returns and purchase deliveries store it
        ''' as read. For example, a QuantityDeliver of 5 on a sales delivery is held as -5, but the
        ''' same 5 on a purchase delivery stays 5.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Quantity"))
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unit prices are never negated, so on negated lines Quantity and ExtendedPrice have the
        ''' opposite sign to UnitPriceExclusive. A sales delivery of 5 with a UnitCharge of 10 and a
        ''' Charge of 50 reads as Quantity -5, UnitPriceExclusive 10 and ExtendedPrice -50.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("UnitPriceExclusive"))
        Public ReadOnly Property UnitPriceExclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' ExtendedPrice comes from Charge on sales lines and Cost on purchase lines, and follows
        ''' the same sign rule as Quantity.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("ExtendedPrice"))
        Public ReadOnly Property ExtendedPrice() As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Total follows the same sign rule as Quantity, so it has a negative sign on sales
        ''' deliveries and purchase returns whenever the stored Total is positive.
        ''' </summary>
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Total"))
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' PartyType is fixed by the fetch routine rather than read: the sales routines set
        ''' Customer and the purchase routines set Supplier. PartyTypeName formats this value.
        ''' </summary>
        Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of Enumerations.PartyType) = RegisterProperty(Of Enumerations.PartyType)(New PropertyInfo(Of Enumerations.PartyType)("PartyType"))
        Public ReadOnly Property PartyType() As Enumerations.PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' PartyId holds the order customer on sales lines and the supplier on purchase lines.
        ''' IEnquiryDetail.ObjectId returns it, so the column chosen here must agree with PartyType
        ''' and ObjectType.
        ''' </summary>
        Private Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("PartyId"))
        Public ReadOnly Property PartyId() As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PartyCode"))
        Public ReadOnly Property PartyCode() As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PartyDescription"))
        Public ReadOnly Property PartyDescription() As String
            Get
                Return GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the LineNo column in all four routines and also returned through
        ''' IEnquiryDetail.LineNumber.
        ''' </summary>
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("LineNumber"))
        Public ReadOnly Property LineNumber() As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description"))
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' TaxCode, AnalysisCode and Project each hold an integer id from a column ending in Id,
        ''' with matching Code and Description properties loaded beside them for display.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("TaxCode"))
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("TaxCodeCode"))
        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("TaxCodeDescription"))
        Public ReadOnly Property TaxCodeDescription() As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The audit columns CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn have the same
        ''' names in every routine. Their dates are read with GetDateTime, so unlike DeliveryDate
        ''' they are not nullable.
        ''' </summary>
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("CreatedBy"))
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("CreatedOn"))
        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' DeliveryDate is loaded only for sales and purchase deliveries, through
        ''' GetNullableDateTime, so a missing date can be held as Nothing. Neither return routine
        ''' loads it, so on returns it keeps its registered default.
        ''' </summary>
        Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(New PropertyInfo(Of Nullable(Of Date))("DeliveryDate"))
        Public ReadOnly Property DeliveryDate() As Nullable(Of Date)
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' DiscountPercentage is never negated. On a purchase return with 10 percent and a Discount
        ''' of 5, DiscountPercentage stays 10 and DiscountAmount becomes -5.
        ''' </summary>
        Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("DiscountPercentage"))
        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        ''' <summary>
        ''' DiscountAmount follows the same sign rule as Quantity, reading the Discount column in
        ''' every routine.
        ''' </summary>
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("DiscountAmount"))
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("LastModifiedBy"))
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("LastModifiedOn"))
        Public ReadOnly Property LastModifiedOn() As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from UnitChargeIncl on sales lines and UnitCostIncl on purchase lines, and never
        ''' negated, like UnitPriceExclusive.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("UnitPriceInclusive"))
        Public ReadOnly Property UnitPriceInclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("AnalysisCode"))
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("AnalysisCodeCode"))
        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("AnalysisCodeDescription"))
        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' SalesRepresentative, its code and its description are loaded only by the two sales
        ''' routines. Purchase lines leave all three at their registered defaults, and the
        ''' description comes from the SalesRepresentativeName column.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("SalesRepresentative"))
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("SalesRepresentativeCode"))
        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("SalesRepresentativeDescription"))
        Public ReadOnly Property SalesRepresentativeDescription() As String
            Get
                Return GetProperty(_SalesRepresentativeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Project"))
        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("ProjectCode"))
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("ProjectDescription"))
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The unit-of-measure, object-type, document and source-order fields are Protected rather
        ''' than Private, so a derived type can pass them to LoadProperty or GetProperty.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("UnitOfMeasureCode"))
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("UnitOfMeasureDescription"))
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference"))
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Tax follows the same sign rule as Quantity: negated on sales deliveries and purchase
        ''' returns, kept as read otherwise.
        ''' </summary>
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Tax"))
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' SourceOrderId and SourceOrderLineId use the same column names in all four routines and
        ''' are forwarded unchanged through IEnquiryDetail.
        ''' </summary>
        Private Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("SourceOrderId"))
        Public ReadOnly Property SourceOrderId() As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("SourceOrderLineId"))
        Public ReadOnly Property SourceOrderLineId() As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed rather than stored: the TransactionType enum's name is passed through the
        ''' ToFriendlyName string extension, so it has no backing field and changes only when
        ''' TransactionType does.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the AuditNo column in every routine, but IEnquiryDetail.AuditNo does not
        ''' read it and returns an empty string. Only callers of this public property see the loaded
        ''' value.
        ''' </summary>
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("AuditNo"))
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes"))
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' The ObjectType property is private and reaches callers only through
        ''' IEnquiryDetail.ObjectType. The routines set Customer for sales and Supplier for
        ''' purchases, matching PartyType.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Enumerations.ObjectType) = RegisterProperty(Of Enumerations.ObjectType)(New PropertyInfo(Of Enumerations.ObjectType)("ObjectType"))
        Private ReadOnly Property ObjectType() As Enumerations.ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from a HasDocument column of the same name in all four routines.
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("HasDocument"))
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Sales lines fill SourceOrderNumber and SourceOrderReference from the SalesOrderNumber
        ''' and SalesOrderReference columns; purchase lines use PurchaseOrderNumber and
        ''' PurchaseOrderReference.
        ''' </summary>
        Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("SourceOrderNumber"))
        Public ReadOnly Property SourceOrderNumber() As String
            Get
                Return GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("SourceOrderReference"))
        Public ReadOnly Property SourceOrderReference() As String
            Get
                Return GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

#Region " Design Time Propeties "

        ''' <summary>
        ''' Formats PartyType the same way TransactionTypeName formats TransactionType, giving a
        ''' bindable string without a backing field.
        ''' </summary>
        Public ReadOnly Property PartyTypeName() As String
            Get
                Return PartyType.ToString.ToFriendlyName
            End Get
        End Property

#End Region

#Region " IEnquiryDetail "

        ''' <summary>
        ''' The IEnquiryDetail members are private, so they can be reached only through an
        ''' IEnquiryDetail reference. Most of them forward to the public properties above.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Me.LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType into the interface's Nullable type, so the
        ''' result always has a value and is never Nothing.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType() As Nullable(Of Enumerations.TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Lines of this class carry no alternate transaction: the interface always receives
        ''' Nothing here and 0 from AlternateTransactionId.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType() As Nullable(Of Enumerations.TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Always 0, paired with the Nothing returned for AlternateTransactionType.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The enquiry object is the party. It returns PartyId, which is the order customer on
        ''' sales lines or the supplier on purchase lines, and is meant to be read together with
        ''' ObjectType.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.PartyId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectType() As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Me.ObjectType
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string through the interface whatever AuditNo was loaded from the
        ''' reader.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Both source-order ids pass through unchanged from the values loaded by the fetch
        ''' routine.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Me.SourceOrderId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Me.SourceOrderLineId
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The protected constructor blocks New from outside the class hierarchy. Instances come
        ''' from GetObject through DataPortal.FetchChild, which creates the object and then calls
        ''' Child_Fetch.
        ''' </summary>
        Protected Sub New()
            ' require use of a factory method
        End Sub

        ''' <summary>
        ''' Builds one line from the reader's current row. The caller must already have moved edr to
        ''' that row and must supply the type, since nothing here reads the type from the data. Only
        ''' SalesDelivery, SalesReturn, PurchaseDelivery and PurchaseReturn get through; any other
        ''' value throws InvalidOperationException before the data portal is called.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal LineTransactionType As Enumerations.TransactionType) As DeliveryLineInfo
            If LineTransactionType = Enumerations.TransactionType.SalesDelivery OrElse _
               LineTransactionType = Enumerations.TransactionType.SalesReturn OrElse _
               LineTransactionType = Enumerations.TransactionType.PurchaseDelivery OrElse _
               LineTransactionType = Enumerations.TransactionType.PurchaseReturn Then

                ' FetchChild passes both arguments on to the Child_Fetch whose parameters match
                ' them, so changing this argument list means changing Child_Fetch's signature too.
                Return DataPortal.FetchChild(Of DeliveryLineInfo)(edr, LineTransactionType)

            Else
                Throw New InvalidOperationException("Only Job and purchase delivery and return types are allowed")
            End If

        End Function


        ''' <summary>
        ''' Runs inside the data portal. It loads TransactionType first because none of the fetch
        ''' routines set it, then dispatches on the same value. The Select has no Case Else, so an
        ''' unlisted type would leave every other property at its default; GetObject's check keeps
        ''' that path from being reached through it.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal LineTransactionType As Enumerations.TransactionType)

            LoadProperty(_TransactionTypeProperty, LineTransactionType)

            ' Each case reads a differently named set of columns, so the reader's row must have
            ' the shape that matches the type passed in.
            Select Case LineTransactionType
                Case Enumerations.TransactionType.SalesDelivery
                    FetchJobDelivery(edr)
                Case Enumerations.TransactionType.SalesReturn
                    FetchJobReturn(edr)
                Case Enumerations.TransactionType.PurchaseDelivery
                    FetchPurchaseDelivery(edr)
                Case Enumerations.TransactionType.PurchaseReturn
                    FetchPurchaseReturn(edr)
            End Select

        End Sub

        ''' <summary>
        ''' Maps a sales delivery row. It reads the SalesDelivery columns and the UnitCharge, Charge
        ''' and UnitChargeIncl columns, negates Quantity, ExtendedPrice, Total, DiscountAmount and
        ''' Tax, and leaves unit prices and DiscountPercentage as stored. The reader must expose
        ''' every column name used below, including DeliveryDate, which only the delivery routines
        ''' read.
        ''' </summary>
        Private Sub FetchJobDelivery(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("SalesDeliveryLineId"))

                ' Negated, so a QuantityDeliver of 3 becomes -3 and a zero stays zero. The same -1
                ' multiplier is applied to Charge, Total, Discount and Tax in this routine, so the
                ' signed amounts stay consistent with each other.
                LoadProperty(_QuantityProperty, -1 * .GetDecimal("QuantityDeliver"))

                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCharge"))

                LoadProperty(_ExtendedPriceProperty, -1 * .GetDecimal("Charge"))

                LoadProperty(_TotalProperty, -1 * .GetDecimal("Total"))

                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                ' GetNullableDateTime lets a missing delivery date stay Nothing instead of being
                ' forced into a Date.
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))

                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))

                LoadProperty(_DiscountAmountProperty, -1 * .GetDecimal("Discount"))

                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitChargeIncl"))

                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeDescriptionProperty, .GetString("SalesRepresentativeName"))

                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))

                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_TaxProperty, -1 * .GetDecimal("Tax"))

                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))

                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))

                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                ' The source order's number and reference come from the SalesOrder columns here;
                ' the purchase routines fill the same properties from PurchaseOrder columns.
                LoadProperty(_SourceOrderNumberProperty, .GetString("SalesOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("SalesOrderReference"))

                LoadProperty(_TransactionIdProperty, .GetInteger("SalesDeliveryId"))

                LoadProperty(_TransactionNumberProperty, .GetString("SalesDeliveryNumber"))

                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' The party type is fixed here rather than read. Party id, code and name come from
                ' the order customer columns, so ObjectId resolves to the customer.
                LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Customer)
                LoadProperty(_PartyIdProperty, .GetInteger("OrderCustomerId"))
                LoadProperty(_PartyCodeProperty, .GetString("OrderCustomerCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("OrderCustomerName"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))

                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))

                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))

                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))

                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))

                ' ObjectType is set to Customer to match PartyType, because IEnquiryDetail pairs
                ' it with PartyId.
                LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Customer)
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With

        End Sub

        ''' <summary>
        ''' Maps a sales return row with no sign changes, so returned quantities and amounts keep
        ''' the sign stored in the data, the opposite convention to the negated sales delivery. It
        ''' reads no DeliveryDate, and it loads the same customer party and sales representative
        ''' fields as the delivery routine.
        ''' </summary>
        Private Sub FetchJobReturn(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("SalesReturnLineId"))

                ' Stored as read: a QuantityReturn of 2 stays 2, whereas a sales delivery of 2 is
                ' held as -2.
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityReturn"))

                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCharge"))

                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Charge"))

                LoadProperty(_TotalProperty, .GetDecimal("Total"))

                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))

                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))

                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitChargeIncl"))

                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))

                LoadProperty(_TaxProperty, .GetDecimal("Tax"))

                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))

                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))

                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))

                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeDescriptionProperty, .GetString("SalesRepresentativeName"))

                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))

                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_SourceOrderNumberProperty, .GetString("SalesOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("SalesOrderReference"))

                LoadProperty(_TransactionIdProperty, .GetInteger("SalesReturnId"))

                LoadProperty(_TransactionNumberProperty, .GetString("SalesReturnNumber"))

                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Customer)
                ' The party id, code and name all come from the order customer columns.
                LoadProperty(_PartyIdProperty, .GetInteger("OrderCustomerId"))
                LoadProperty(_PartyCodeProperty, .GetString("OrderCustomerCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("OrderCustomerName"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))

                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))

                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))

                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))

                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))

                ' Customer again matches the party type, as in the delivery routine.
                LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Customer)
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

            End With

        End Sub

        ''' <summary>
        ''' Maps a purchase delivery row. It uses the UnitCost, Cost and UnitCostIncl columns in
        ''' place of the sales charge columns and keeps every amount as stored. It sets the supplier
        ''' as party and object type and never loads SalesRepresentative, its code or its
        ''' description.
        ''' </summary>
        Private Sub FetchPurchaseDelivery(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("PurchaseDeliveryLineId"))

                ' Not negated: purchase deliveries follow the same sign convention as sales
                ' returns, so a QuantityDeliver of 4 is held as 4.
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityDeliver"))

                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCost"))

                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Cost"))

                LoadProperty(_TotalProperty, .GetDecimal("Total"))

                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))

                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))

                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))

                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitCostIncl"))

                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))

                LoadProperty(_TaxProperty, .GetDecimal("Tax"))

                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))

                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))

                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))

                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_SourceOrderNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("PurchaseOrderReference"))

                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseDeliveryId"))

                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseDeliveryNumber"))

                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' The party comes from the Supplier columns, and ObjectType is set to Supplier
                ' below, so IEnquiryDetail.ObjectId returns the supplier id.
                LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Supplier)
                LoadProperty(_PartyIdProperty, .GetInteger("SupplierId"))
                LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("SupplierName"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))

                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))

                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))

                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))

                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))

                LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Supplier)
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With

        End Sub

        ''' <summary>
        ''' Reads the same columns as FetchPurchaseDelivery, but like the sales delivery it negates
        ''' Quantity, ExtendedPrice, Total, DiscountAmount and Tax. It reads no DeliveryDate and no
        ''' sales representative.
        ''' </summary>
        Private Sub FetchPurchaseReturn(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("PurchaseReturnLineId"))

                ' A QuantityReturn of 4 becomes -4. With a UnitCost of 2.50 and a Cost of 10,
                ' UnitPriceExclusive stays 2.50 while ExtendedPrice becomes -10.
                LoadProperty(_QuantityProperty, -1 * .GetDecimal("QuantityReturn"))

                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCost"))

                LoadProperty(_ExtendedPriceProperty, -1 * .GetDecimal("Cost"))

                LoadProperty(_TotalProperty, -1 * .GetDecimal("Total"))

                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))

                LoadProperty(_DiscountAmountProperty, -1 * .GetDecimal("Discount"))

                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitCostIncl"))

                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))

                LoadProperty(_TaxProperty, -1 * .GetDecimal("Tax"))

                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))

                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))

                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))

                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_SourceOrderNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("PurchaseOrderReference"))

                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseReturnId"))

                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseReturnNumber"))

                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Supplier party and, below, Supplier object type, as for purchase deliveries, so
                ' both purchase routines resolve ObjectId to the same supplier columns.
                LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Supplier)
                LoadProperty(_PartyIdProperty, .GetInteger("SupplierId"))
                LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("SupplierName"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))

                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))

                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))

                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))

                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))

                LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Supplier)
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With

        End Sub

#End Region


    End Class

End Namespace
