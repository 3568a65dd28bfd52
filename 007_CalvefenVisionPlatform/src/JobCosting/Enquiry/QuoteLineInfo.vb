' Represents one sales quote line, joined with its quote header, as a read-only row filled from a
' data reader positioned by QuoteLineInfoList. Child_Fetch copies named columns into registered
' properties. It negates quantity, charge, total and tax, and it sets TransactionType to
' SalesQuote and PartyType to Customer instead of reading them. The row is presented to viewers
' through ITransactionLineViewerInfo using its own values. It is also presented through
' IEnquiryDetail, where most members return fixed values: 0, Nothing, an empty string or
' constants.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class QuoteLineInfo
        Inherits CalvefenReadOnlyBase(Of QuoteLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail

#Region " Properties "

        ''' <summary>
        ''' Holds the SalesQuoteLineId column. It also answers
        ''' ITransactionLineViewerInfo.TransactionLineId and IEnquiryDetail.TransactionId.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the header's SalesQuoteId and is exposed as
        ''' ITransactionLineViewerInfo.TransactionId, so viewers can open the whole quote.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set to SalesQuote in Child_Fetch, never read from a column. TransactionTypeName derives
        ''' its text from it.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the header's SalesQuoteNumber column.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the header date, which QuoteLineInfoList filters on to apply the enquiry's date
        ''' window.
        ''' </summary>
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountType)
        Public ReadOnly Property AccountType() As String
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the Quantity column with its sign flipped: a stored 3 reads as -3 here.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds UnitCharge unchanged. Unlike ExtendedPrice it is not negated: with Quantity 3 and
        ''' Charge 30 stored, the properties read -3 and -30 while this stays 10.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceExclusive)
        Public ReadOnly Property UnitPriceExclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the Charge column negated, in line with Quantity.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice() As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the Total column negated: a stored 34.5 reads as -34.5.
        ''' </summary>
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set to Customer in Child_Fetch, matching IEnquiryDetail.ObjectType below.
        ''' </summary>
        Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) = RegisterProperty(Of PartyType)(Function(c) c.PartyType)
        Public ReadOnly Property PartyType() As PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the CustomerId column and is also returned as IEnquiryDetail.ObjectId.
        ''' </summary>
        Private Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyId)
        Public ReadOnly Property PartyId() As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the LineNo column. IEnquiryDetail.LineNumber returns 0 instead of this value.
        ''' </summary>
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)
        Public ReadOnly Property LineNumber() As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the TaxCodeId key. The readable code and description are carried separately in
        ''' TaxCodeCode and TaxCodeDescription.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the CreatedBy column, which comes from the row that also supplies the other header
        ''' values.
        ''' </summary>
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the line's DeliveryDate column as read.
        ''' </summary>
        Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate() As DateTime
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds DiscountPercentage unchanged; it is not negated like the money totals.
        ''' </summary>
        Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds UnitChargeIncl unchanged, matching UnitPriceExclusive in sign.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceInclusive)
        Public ReadOnly Property UnitPriceInclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the AnalysisCodeId key; the display text is in AnalysisCodeCode and
        ''' AnalysisCodeDescription.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the ProjectId key; the display text is in ProjectCode and ProjectDescription.
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the Reference column from the joined row.
        ''' </summary>
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the SalesRepresentativeId key; its description property reads the
        ''' SalesRepresentativeName column.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the Tax column negated, like Total and ExtendedPrice.
        ''' </summary>
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from SalesQuoteId, the same value as TransactionId. IEnquiryDetail.SourceOrderId
        ''' still returns 0.
        ''' </summary>
        Private Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)
        Public ReadOnly Property SourceOrderId() As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Always loaded as 0 in Child_Fetch; no column feeds it.
        ''' </summary>
        Private Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId)
        Public ReadOnly Property SourceOrderLineId() As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Has no backing field. The text is derived from the TransactionType enum name on every
        ''' read, through the ToFriendlyName extension.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Holds the Discount column unchanged, not negated.
        ''' </summary>
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from OrderCustomerCode, and PartyDescription from OrderCustomerName, rather than
        ''' from columns named after the party.
        ''' </summary>
        Private Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyCode)
        Public ReadOnly Property PartyCode() As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyDescription)
        Public ReadOnly Property PartyDescription() As String
            Get
                Return GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription() As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Declared Protected, unlike most fields here, so derived types can reach this descriptor
        ''' and the one for the description.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)
        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the SalesRepresentativeName column.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeDescription)
        Public ReadOnly Property SalesRepresentativeDescription() As String
            Get
                Return GetProperty(_SalesRepresentativeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read as a Boolean from the HasDocument column.
        ''' </summary>
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the SalesQuoteStatus column as a raw string, not as an enum.
        ''' </summary>
        Private Shared ReadOnly _QuoteStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteStatus)
        Public ReadOnly Property QuoteStatus() As String
            Get
                Return GetProperty(_QuoteStatusProperty)
            End Get
        End Property


        ''' <summary>
        ''' Returns 0 for every row, independent of the LineNumber property loaded from LineNo.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Always SalesQuote. The type is nullable, but this member never returns Nothing.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType() As System.Nullable(Of Core.Enumerations.TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return Core.Enumerations.TransactionType.SalesQuote
            End Get
        End Property

        ''' <summary>
        ''' Returns Id, which holds SalesQuoteLineId, not the header SalesQuoteId held in
        ''' TransactionId.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing, and AlternateTransactionId below returns 0, so enquiries receive no
        ''' alternate transaction.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType() As System.Nullable(Of Core.Enumerations.TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyId)
        ''' <summary>
        ''' Returns the customer id held in PartyId; it is paired with ObjectType Customer.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return PartyId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectType() As Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Core.Enumerations.ObjectType.Customer
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string for every row.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Returns 0, although the SourceOrderId property holds the SalesQuoteId.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property


#End Region

#Region " Factory Methods "

        Protected Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' FetchChild creates the object and runs Child_Fetch on the reader's current row. The
        ''' caller must have advanced the reader with a Read that returned True.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As QuoteLineInfo

            Return DataPortal.FetchChild(Of QuoteLineInfo)(edr)

        End Function

        ''' <summary>
        ''' Maps one joined line-and-header row into properties, by column name.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The transaction type is a constant for every row, so it is set before any column is
            ' read.
            LoadProperty(_TransactionTypeProperty, Core.Enumerations.TransactionType.SalesQuote)

            With edr
                LoadProperty(_IdProperty, .GetInteger("SalesQuoteLineId"))
                ' Quantity, Charge, Total and Tax are multiplied by -1. Unit prices, discounts and
                ' the other numbers keep their stored sign.
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity") * -1)
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCharge"))
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Charge") * -1)
                LoadProperty(_TotalProperty, .GetDecimal("Total") * -1)
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitChargeIncl"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax") * -1)
                ' No column feeds this; it is fixed at 0 for every row.
                LoadProperty(_SourceOrderLineIdProperty, 0)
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

                ' from the header
                LoadProperty(_TransactionIdProperty, .GetInteger("SalesQuoteId"))
                ' The same SalesQuoteId column fills both TransactionId and SourceOrderId.
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SalesQuoteId"))
                LoadProperty(_TransactionNumberProperty, .GetString("SalesQuoteNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' The party type is fixed as Customer rather than read from a column, and the
                ' customer id fills PartyId.
                LoadProperty(_PartyTypeProperty, PartyType.Customer)
                LoadProperty(_PartyIdProperty, .GetInteger("CustomerId"))
                LoadProperty(_PartyCodeProperty, .GetString("OrderCustomerCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("OrderCustomerName"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                ' Reads from the same reader as the With block, named explicitly.
                LoadProperty(_QuoteStatusProperty, edr.GetString("SalesQuoteStatus"))

            End With

        End Sub

#End Region

    End Class

End Namespace
