' Builds read-only sales quote history for a product or structured product over a date range, one
' object per quote line. SalesQuoteLineInfoList chooses one of two stored procedures from the
' criteria flag and binds the product id and both dates. It hands each reader row to
' SalesQuoteLineInfo.GetObject, whose Child_Fetch loads every value through CSLA managed
' properties. On load, the quantity, charge, total, discount and tax amounts are negated, and a
' base quantity is derived from the unit-of-measure factor. The line also answers
' ITransactionLineViewerInfo and IEnquiryDetail, through its public members and through private
' explicit members, some of which return fixed values.
Imports System.Data.SqlClient
Imports Csla
Imports csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Namespace Inventory.Enquiry
    ''' <summary>
    ''' Each instance is one customer quote line. There are no setters; values enter only through
    ''' LoadProperty in Child_Fetch, and the object exposes them as read-only.
    ''' </summary>
    <Serializable()>
    Public Class SalesQuoteLineInfo
        Inherits CalvefenReadOnlyBase(Of SalesQuoteLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail


#Region " Properties "

        ''' <summary>
        ''' Doubles as ITransactionLineViewerInfo.TransactionLineId and is filled from the
        ''' TransactionLineId column, not from a column named Id.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the SalesQuoteId column. Its getter uses ReadProperty, which in CSLA reads
        ''' the value without the authorization check that GetProperty performs.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return ReadProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Parsed from the TransactionType column with GetEnum. It is also surfaced as a nullable
        ''' value through IEnquiryDetail.TransactionType.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return ReadProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the SalesQuoteNumber column, pairing with TransactionId as the quote's
        ''' number and key.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of string) = RegisterProperty(Of string)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As string
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the stored quantity with its sign flipped, so a stored -5 reads as 5.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Derived rather than read: the sign-flipped Quantity times the UnitOfMeasureFactor
        ''' column, rounded to four places.
        ''' </summary>
        Private Shared ReadOnly _BaseQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseQuantity)
        Public ReadOnly Property BaseQuantity() As decimal
            Get
                Return GetProperty(_BaseQuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Taken from UnitCharge without negation, unlike ExtendedPrice and Total.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceExclusive)
        Public ReadOnly Property UnitPriceExclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' The stored Charge column negated; a stored -120.00 reads as 120.00.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice() As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property


        ''' <summary>
        ''' Always Customer, since Child_Fetch loads the constant rather than a column.
        ''' </summary>
        Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) = RegisterProperty(Of PartyType)(Function(c) c.PartyType)
        Public ReadOnly Property PartyType() As PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read from PartyType by passing the enum member name through
        ''' ToFriendlyName; it has no stored value.
        ''' </summary>
        Public ReadOnly Property PartyTypeName() As String
            Get
                Return Me.PartyType().ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Filled from the CustomerId column and also returned as IEnquiryDetail.ObjectId.
        ''' </summary>
        Private Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyId)
        Public ReadOnly Property PartyId() As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the LineNo column; IEnquiryDetail.LineNumber forwards to this property.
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
        ''' Holds the tax code id as an integer, while the code string lives in TaxCodeCode. This is
        ''' the reverse of ProductPricesInfo, where TaxCode is the string.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because the DeliveryDate column is read with GetNullableDateTime, so a line
        ''' without a delivery date keeps Nothing here.
        ''' </summary>
        Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate() As Nullable(Of Date)
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stored as read, with no negation, while the matching DiscountAmount is negated.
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

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read directly from the UnitChargeIncl column and not recomputed from the tax code.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceInclusive)
        Public ReadOnly Property UnitPriceInclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' AnalysisCode, Project and SalesRepresentative hold ids, and each has matching Code and
        ''' Description properties filled from the same row.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property


        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The stored Tax column negated, on the same sign convention as ExtendedPrice and Total.
        ''' </summary>
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)
        Public ReadOnly Property SourceOrderId() As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId)
        Public ReadOnly Property SourceOrderLineId() As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read from TransactionType via ToFriendlyName and returned for
        ''' ITransactionLineViewerInfo.TransactionTypeName.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return Me.TransactionType().ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' The stored Discount column negated.
        ''' </summary>
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        ''' <summary>
        ''' Protected, unlike most of the property registrations, so a derived class can load or
        ''' read it directly.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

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


        Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the TransactionLineType column despite its name.
        ''' </summary>
        Protected Shared ReadOnly _AccountTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypeName)
        Public ReadOnly Property AccountTypeName() As String
            Get
                Return GetProperty(_AccountTypeNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Kept as the status string the stored procedure returns, not as an enum.
        ''' </summary>
        Private Shared ReadOnly _QuoteStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteStatus)
        Public ReadOnly Property QuoteStatus() As String
            Get
                Return GetProperty(_QuoteStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' The IEnquiryDetail members are private explicit implementations, so they are reachable
        ''' only through an IEnquiryDetail reference and forward to, or stand in for, public
        ''' properties.
        ''' </summary>
        Private ReadOnly Property _LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType, so through this member it never returns
        ''' Nothing.
        ''' </summary>
        Private ReadOnly Property _TransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property _TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' A quote line has no alternate transaction here: this always returns Nothing, and
        ''' AlternateTransactionId always returns 0.
        ''' </summary>
        Private ReadOnly Property _AlternateTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property _AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property _ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return PartyId
            End Get
        End Property

        ''' <summary>
        ''' Fixed to Customer to match PartyType. Together with ObjectId returning PartyId, this
        ''' makes the enquiry's object the quote's customer.
        ''' </summary>
        Private ReadOnly Property _ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.Customer
            End Get
        End Property

        ''' <summary>
        ''' Always the empty string; no audit number is read for quote lines.
        ''' </summary>
        Private ReadOnly Property _AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property _SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return SourceOrderId
            End Get
        End Property

        Private ReadOnly Property _SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return SourceOrderLineId
            End Get
        End Property

#End Region

#Region " Construction "

        ''' <summary>
        ''' Protected rather than Private, which leaves room for subclassing; instances are normally
        ''' created through GetObject.
        ''' </summary>
        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly, such as SalesQuoteLineInfoList, builds lines from
        ''' a reader positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SalesQuoteLineInfo
            Return DataPortal.FetchChild(Of SalesQuoteLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Each value is read from the current reader row by column name, so a renamed or missing
        ''' column in either stored procedure affects this method.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' The party type is constant for quote lines and is not taken from the row.
            LoadProperty(_PartyTypeProperty, PartyType.Customer)
            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(_PartyIdProperty, edr.GetInteger("CustomerId"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("CustomerName"))
            LoadProperty(_PartyCodeProperty, edr.GetString("CustomerCode"))
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            LoadProperty(_QuoteStatusProperty, edr.GetString("QuoteStatus"))
            LoadProperty(_IdProperty, edr.GetInteger("TransactionLineId"))
            LoadProperty(_AccountTypeNameProperty, edr.GetString("TransactionLineType"))
            ' Negated here so that later readers, including the BaseQuantity line below, work with
            ' the flipped value.
            LoadProperty(_QuantityProperty, (edr.GetDecimal("Quantity") * (-1)))
            ' Must come after the Quantity load because it reads Me.Quantity. For example, a
            ' stored -3 with factor 0.33335 gives 3 times 0.33335, which is 1.00005; AwayFromZero
            ' rounds that to 1.0001, where banker's rounding would give 1.0000.
            LoadProperty(_BaseQuantityProperty, Math.Round(Me.Quantity() * edr.GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
            LoadProperty(_UnitPriceExclusiveProperty, (edr.GetDecimal("UnitCharge")))
            LoadProperty(_ExtendedPriceProperty, (edr.GetDecimal("Charge") * (-1)))
            LoadProperty(_TotalProperty, (edr.GetDecimal("Total") * (-1)))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' A null column leaves DeliveryDate as Nothing rather than a default date.
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, (edr.GetDecimal("Discount") * (-1)))
            LoadProperty(_UnitPriceInclusiveProperty, edr.GetDecimal("UnitChargeIncl"))
            LoadProperty(_TaxProperty, (edr.GetDecimal("Tax") * (-1)))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            LoadProperty(_SalesRepresentativeDescriptionProperty, edr.GetString("SalesRepresentativeName"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            ' The quote's id and number come from SalesQuoteId and SalesQuoteNumber and become
            ' this line's TransactionId and TransactionNumber.
            LoadProperty(_TransactionIdProperty, edr.GetInteger("SalesQuoteId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("SalesQuoteNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of SalesQuoteLineInfo rows for one product or structured product within
    ''' a date range.
    ''' </summary>
    <Serializable()>
    Public Class SalesQuoteLineInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesQuoteLineInfoList, SalesQuoteLineInfo)

#Region " Construction "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' The argument order differs from the criteria constructor: accountId comes first here but
        ''' third there, and it is passed as the product or structured-product id.
        ''' </summary>
        Friend Overloads Shared Function GetList(accountId As Integer, startDate As Date, endDate As Date, Optional StructuredProduct As Boolean = False) As SalesQuoteLineInfoList
            Return DataPortal.Fetch(Of SalesQuoteLineInfoList)(New ProductTransactionViewCriteria(startDate, endDate, accountId, StructuredProduct))
        End Function

        ''' <summary>
        ''' Both procedures take the same date parameters, and only the procedure name and the id
        ''' parameter name change with the flag.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)
            ' The list must be unlocked to accept Add, and change events are held back while it
            ' fills.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure

                    ' A True flag sends the id as @StructuredProductId to the structured-product
                    ' procedure; False sends it as @ProductId to the plain one.
                    If criteria.StructuredProduct Then
                        cmd.CommandText = "[ic].[getStructuredProductQuoteHistory]"
                        cmd.Parameters.AddWithValue("@StructuredProductId", criteria.AccountId)
                        cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Else
                        cmd.CommandText = "[ic].[getProductQuoteHistory]"
                        cmd.Parameters.AddWithValue("@ProductId", criteria.AccountId)
                        cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    End If

                    ' Each row becomes one line via GetObject, in the order the procedure returns
                    ' them; an empty result leaves an empty list.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read()
                            Me.Add(SalesQuoteLineInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using


            ' Locked again only on normal completion, after the reader and connection are
            ' disposed.
            Me.IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Carries the date range, the id and the structured-product flag from GetList to
        ''' DataPortal_Fetch, and is serializable so it can cross the data portal.
        ''' </summary>
        <Serializable()>
        Private Class ProductTransactionViewCriteria
            Inherits CriteriaBase

            Private _StartDate As Date
            Public ReadOnly Property StartDate() As Date
                Get
                    Return _StartDate
                End Get
            End Property

            Private _EndDate As Date
            Public ReadOnly Property EndDate() As Date
                Get
                    Return _EndDate
                End Get
            End Property

            Private _AccountId As Integer
            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _AccountId
                End Get
            End Property

            Private _StructuredProduct As Boolean
            Public ReadOnly Property StructuredProduct() As Boolean
                Get
                    Return _StructuredProduct
                End Get
            End Property
            Public Sub New(startDate As Date, endDate As Date, accountId As Integer, Optional StructuredProduct As Boolean = False)

                Me._StartDate = startDate
                Me._EndDate = endDate
                Me._AccountId = accountId
                Me._StructuredProduct = StructuredProduct

            End Sub


        End Class


#End Region

    End Class

End Namespace
