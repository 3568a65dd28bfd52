' Read-only enquiry objects for the lines of a job's invoices and credits, and for job stages,
' built with CSLA's data portal. JobInvoiceLineInfoList.GetList packs a job id and a date range
' into JobTransactionViewCriteria. DataPortal_Fetch runs the stored procedure with those values
' and turns each result row into a JobInvoiceLineInfo through FetchChild and Child_Fetch, which
' copy the row's columns into registered properties. JobInvoiceLineInfo also presents itself
' through IEnquiryDetail, mapping its header, party, audit and source order values onto that
' interface. JobStageList is built straight from a reader the caller supplies, making one JobStage
' per remaining row. Both lists are unlocked and silenced while loading and locked again once
' every row is added.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' Values are loaded once from a data row and exposed only through read-only properties;
    ''' Child_Fetch is the only code here that calls LoadProperty.
    ''' </summary>
    <Serializable()>
    Public Class JobInvoiceLineInfo

#Region " Child Data Declarations "

        Inherits CalvefenReadOnlyBase(Of JobInvoiceLineInfo)
        Implements IEnquiryDetail

#End Region

#Region " Constructors and factory methods "

        ''' <summary>
        ''' The constructor is protected, so instances come from GetObject through the data portal,
        ''' which then fills them via Child_Fetch; a subclass may also construct one.
        ''' </summary>
        Protected Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Reads only the reader's current row, so the caller must already have called Read and
        ''' must not advance the reader until this returns; the list's DataPortal_Fetch calls it
        ''' inside its Read loop.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JobInvoiceLineInfo
            ' FetchChild creates the object and invokes the private Child_Fetch with edr in the
            ' caller's process, so no separate data portal trip happens per row.
            Return DataPortal.FetchChild(Of JobInvoiceLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Copies one row of the stored procedure's result into the registered properties, so every
        ''' column name used here must exist in that result set. Several columns feed properties
        ''' under other names: LineId becomes Id; AnalysisCodeId, SalesRepresentativeId and
        ''' TaxCodeId become AnalysisCode, SalesRepresentative and TaxCode; UnitCharge and
        ''' UnitChargeIncl become the exclusive and inclusive unit charges; Discount becomes
        ''' DiscountAmount. LoadProperty sets values directly, which the read-only properties need
        ''' because they have no setters.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' LineId identifies the line and becomes the overridden Id, while LineNo is kept
                ' separately and is what IEnquiryDetail reports as LineNumber.
                LoadProperty(_IdProperty, .GetInteger("LineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))

                ' Each quantity comes straight from its own column; none is derived from another
                ' here.
                LoadProperty(_QuantityInvoiceProperty, .GetDecimal("QuantityInvoice"))
                LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrder"))
                LoadProperty(_QuantityDeliverProperty, .GetDecimal("QuantityDeliver"))

                ' Money values are stored exactly as the procedure returns them; nothing here
                ' recalculates Total from TotalExclusive and Tax or applies the discount
                ' percentage.
                LoadProperty(_UnitChargeExclusiveProperty, .GetDecimal("UnitCharge"))
                LoadProperty(_TotalExclusiveProperty, .GetDecimal("TotalExclusive"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetDecimal("UnitChargeIncl"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))

                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))

                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                ' Source document, line and order ids are stored as given; SourceOrderId and
                ' SourceOrderLineId are the ones IEnquiryDetail passes on.
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))

                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                ' HeaderId is what IEnquiryDetail reports as TransactionId, so enquiry consumers
                ' are pointed at the header rather than at this line.
                LoadProperty(_HeaderIdProperty, .GetInteger("HeaderId"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))

                LoadProperty(_CostCentreCodeProperty, .GetString("CostCentreCode"))
                LoadProperty(_CostCentreDescriptionProperty, .GetString("CostCentreDescription"))
                LoadProperty(_StageCodeProperty, .GetString("StageCode"))
                LoadProperty(_StageDescriptionProperty, .GetString("StageDescription"))
                LoadProperty(_CostCategoryCodeProperty, .GetString("CostCategoryCode"))
                LoadProperty(_CostCategoryDescriptionProperty, .GetString("CostCategoryDescription"))

                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_SourceOrderNumberProperty, .GetString("SourceOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("SourceOrderReference"))

                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))

                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' TransactionType and PartyType are read as enums; PartyType later decides which
                ' ObjectType the line reports through IEnquiryDetail.
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionType"))
                LoadProperty(_PartyTypeProperty, .GetEnum(Of Enumerations.PartyType)("PartyType"))
                LoadProperty(_PartyNameProperty, .GetString("PartyName"))
                LoadProperty(_PartyCodeProperty, .GetString("PartyCode"))
                ' PartyId is reported as IEnquiryDetail.ObjectId.
                LoadProperty(_PartyIdProperty, .GetInteger("PartyId"))

                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
            End With
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Each property pairs a shared PropertyInfo, registered with CSLA through a lambda that
        ''' names the property, with a getter that reads it through GetProperty; the fields are
        ''' protected, so subclasses can use them too. Id overrides the base class's Id and holds
        ''' the LineId column.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)
        Public ReadOnly Property LineNo As Integer
            Get
                Return GetProperty(_LineNoProperty)
            End Get
        End Property
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)
        Public ReadOnly Property SalesRepresentativeCode As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)
        Public ReadOnly Property SalesRepresentativeName As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property
        Protected Shared ReadOnly _QuantityInvoiceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityInvoice)
        Public ReadOnly Property QuantityInvoice As Decimal
            Get
                Return GetProperty(_QuantityInvoiceProperty)
            End Get
        End Property
        Protected Shared ReadOnly _QuantityOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOrder)
        Public ReadOnly Property QuantityOrder As Decimal
            Get
                Return GetProperty(_QuantityOrderProperty)
            End Get
        End Property
        Protected Shared ReadOnly _QuantityDeliverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityDeliver)
        Public ReadOnly Property QuantityDeliver As Decimal
            Get
                Return GetProperty(_QuantityDeliverProperty)
            End Get
        End Property
        ''' <summary>
        ''' UnitChargeExclusive holds the UnitCharge column; the inclusive figure is the separate
        ''' UnitChargeIncl column and is not computed from tax.
        ''' </summary>
        Protected Shared ReadOnly _UnitChargeExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitChargeExclusive)
        Public ReadOnly Property UnitChargeExclusive As Decimal
            Get
                Return GetProperty(_UnitChargeExclusiveProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TotalExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TotalExclusive)
        Public ReadOnly Property TotalExclusive As Decimal
            Get
                Return GetProperty(_TotalExclusiveProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property
        Protected Shared ReadOnly _UnitChargeInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitChargeInclusive)
        Public ReadOnly Property UnitChargeInclusive As Decimal
            Get
                Return GetProperty(_UnitChargeInclusiveProperty)
            End Get
        End Property
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property
        ''' <summary>
        ''' DiscountAmount holds the Discount column; DiscountPercentage is loaded independently,
        ''' and the two are not reconciled here.
        ''' </summary>
        Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Public ReadOnly Property DiscountAmount As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property
        ''' <summary>
        ''' TaxCode is the tax code's id from the TaxCodeId column; TaxCodeCode and
        ''' TaxCodeDescription carry its code and text from the same row.
        ''' </summary>
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property
        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate As Date
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SourceDocumentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceDocumentId)
        Public ReadOnly Property SourceDocumentId As Integer
            Get
                Return GetProperty(_SourceDocumentIdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceDocumentType)
        Public ReadOnly Property SourceDocumentType As String
            Get
                Return GetProperty(_SourceDocumentTypeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SourceDocumentNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceDocumentNumber)
        Public ReadOnly Property SourceDocumentNumber As String
            Get
                Return GetProperty(_SourceDocumentNumberProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceLineId)
        Public ReadOnly Property SourceLineId As Integer
            Get
                Return GetProperty(_SourceLineIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' HeaderId doubles as IEnquiryDetail.TransactionId.
        ''' </summary>
        Protected Shared ReadOnly _HeaderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.HeaderId)
        Public ReadOnly Property HeaderId As Integer
            Get
                Return GetProperty(_HeaderIdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)
        Public ReadOnly Property SourceOrderId As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId)
        Public ReadOnly Property SourceOrderLineId As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property
        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property
        ''' <summary>
        ''' TransactionTypeName has no backing field: each read takes the enum member's name and
        ''' passes it through the ToFriendlyName string extension, so it follows the loaded
        ''' TransactionType.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property
        Protected Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyCode)
        Public ReadOnly Property PartyCode As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _PartyNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyName)
        Public ReadOnly Property PartyName As String
            Get
                Return GetProperty(_PartyNameProperty)
            End Get
        End Property
        Protected Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyId)
        Public ReadOnly Property PartyId As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The field is declared with the qualified Enumerations.PartyType and registered with
        ''' PartyType; both name the same enum through the imported namespace.
        ''' </summary>
        Protected Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of Enumerations.PartyType) = RegisterProperty(Of PartyType)(Function(c) c.PartyType)
        Public ReadOnly Property PartyType As PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property
        ''' <summary>
        ''' Like TransactionTypeName, this is derived from PartyType on every read and stores
        ''' nothing.
        ''' </summary>
        Public ReadOnly Property PartyTypeName As String
            Get
                Return PartyType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _CostCentreCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreCode)
        Public ReadOnly Property CostCentreCode As String
            Get
                Return GetProperty(_CostCentreCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CostCentreDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreDescription)
        Public ReadOnly Property CostCentreDescription As String
            Get
                Return GetProperty(_CostCentreDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _StageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageCode)
        Public ReadOnly Property StageCode As String
            Get
                Return GetProperty(_StageCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _StageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageDescription)
        Public ReadOnly Property StageDescription As String
            Get
                Return GetProperty(_StageDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CostCategoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategoryCode)
        Public ReadOnly Property CostCategoryCode As String
            Get
                Return GetProperty(_CostCategoryCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CostCategoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategoryDescription)
        Public ReadOnly Property CostCategoryDescription As String
            Get
                Return GetProperty(_CostCategoryDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderNumber)
        Public ReadOnly Property SourceOrderNumber As String
            Get
                Return GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderReference)
        Public ReadOnly Property SourceOrderReference As String
            Get
                Return GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' ProjectCode and ProjectDescription are the last columns Child_Fetch loads.
        ''' </summary>
        Protected Shared _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property
        Protected Shared _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' These two registrations name the private IEnquiryDetail members ObjectId and ObjectType.
        ''' Child_Fetch loads neither field, and those members compute their values from PartyId and
        ''' PartyType instead.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)

#End Region

#Region " IEnquiryDetail implementation "

        ''' <summary>
        ''' The IEnquiryDetail members are private, so they can be reached only through an
        ''' IEnquiryDetail reference and add nothing to the class's public surface; each one either
        ''' forwards to a public property or derives a value.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNo
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType to TransactionType?, so this class reports a
        ''' value here, never Nothing.
        ''' </summary>
        Private ReadOnly Property iTransactionType() As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return CType(TransactionType, TransactionType?)
            End Get
        End Property

        ''' <summary>
        ''' Reports the header id rather than the line id as the transaction, so every line of one
        ''' document gives the same TransactionId.
        ''' </summary>
        Private ReadOnly Property iTransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return HeaderId
            End Get
        End Property

        ''' <summary>
        ''' These lines report no alternate transaction: the type is Nothing, and the Integer id
        ''' below becomes 0 when Nothing is returned.
        ''' </summary>
        Private ReadOnly Property iAlternateTransactionType() As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property iAlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The party's id serves as the object id, and ObjectType below says which kind of party it
        ''' is.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return PartyId
            End Get
        End Property

        ''' <summary>
        ''' Maps PartyType onto ObjectType: Customer gives ObjectType.Customer and Supplier gives
        ''' ObjectType.Supplier. Any other PartyType leaves the Select without a Return, so Visual
        ''' Basic returns ObjectType's zero value.
        ''' </summary>
        Private ReadOnly Property ObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Select Case GetProperty(_PartyTypeProperty)
                    Case PartyType.Customer
                        Return ObjectType.Customer
                    Case PartyType.Supplier
                        Return ObjectType.Supplier
                End Select
            End Get
        End Property

        ''' <summary>
        ''' AuditNo, SourceOrderId and SourceOrderLineId are passed through unchanged from the
        ''' loaded properties.
        ''' </summary>
        Private ReadOnly Property iAuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        Private ReadOnly Property iSourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return SourceOrderId
            End Get
        End Property

        Private ReadOnly Property iSourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return SourceOrderLineId
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Holds the JobInvoiceLineInfo rows for one job and date range; items are added only inside
    ''' DataPortal_Fetch, and the list is read-only otherwise.
    ''' </summary>
    <Serializable()>
    Public Class JobInvoiceLineInfoList
        Inherits CalvefenReadOnlyListBase(Of JobInvoiceLineInfoList, JobInvoiceLineInfo)

#Region " Constructor & factory methods "

        ''' <summary>
        ''' The private constructor leaves GetList, through the data portal, as the way to build a
        ''' list.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can request a list. The three arguments are
        ''' wrapped in JobTransactionViewCriteria, and DataPortal.Fetch creates the list and calls
        ''' the DataPortal_Fetch whose parameter type matches that criteria object.
        ''' </summary>
        Friend Shared Function GetList(ByVal JobId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As JobInvoiceLineInfoList
            Return DataPortal.Fetch(Of JobInvoiceLineInfoList)(
                New JobTransactionViewCriteria(JobId, StartDate, EndDate))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The list must be unlocked to accept Add, and ListChanged events are turned off so bound
        ''' consumers are not notified once per row.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As JobTransactionViewCriteria)
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' The connection comes from the company manager for the Platform connection type; the
            ' Using blocks dispose the reader, the command and the manager when loading ends,
            ' including when an exception leaves the method.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        ' This procedure must return every column that Child_Fetch reads, one row
                        ' per line.
                        .CommandText = "[jc].[getJobInvoiceCreditHistoryLines]"

                        ' AddWithValue infers each parameter's type from its value, so JobId goes
                        ' as an integer and both dates as date values; how the range bounds are
                        ' applied is decided in the procedure.
                        .Parameters.AddWithValue("@JobId", criteria.JobId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)

                        ' Each Read moves to the next row and GetObject builds one item from it,
                        ' so the list keeps the procedure's row order; an empty result gives an
                        ' empty list.
                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                            While edr.Read
                                Add(JobInvoiceLineInfo.GetObject(edr))
                            End While
                        End Using
                    End With
                End Using
            End Using

            ' Relocks the list and turns change events back on once all rows are in.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class


    ''' <summary>
    ''' A read-only job stage holding an id, a code, a description and a blocked flag. Unlike
    ''' JobInvoiceLineInfo, its constructor is public and the class cannot be inherited.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobStage
        Inherits CalvefenReadOnlyBase(Of JobStage)

        Public Sub New()

        End Sub

#Region " Child Data Declarations "

#End Region

#Region " Constructors and factory methods "

        ''' <summary>
        ''' Reads the reader's current row, so the caller must already have positioned it with Read;
        ''' FetchChild calls Child_Fetch in the same process.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobStage
            Return DataPortal.FetchChild(Of JobStage)(dr)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' The JobStageId column becomes the overridden Id.
                LoadProperty(_IdProperty, .GetInteger("JobStageId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))
            End With
        End Sub

#End Region

#Region " Observable Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Combines code and description for display: Code "ST1" with Description "Site prep" gives
        ''' "ST1 (Site prep)", and a Nothing description is interpolated as empty text, giving "ST1
        ''' ()".
        ''' </summary>
        Public ReadOnly Property DisplayText As String
            Get
                Return $"{Code} ({Description})"
            End Get
        End Property

        Private Shared ReadOnly _BlockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Blocked)
        Public ReadOnly Property Blocked As Boolean
            Get
                Return GetProperty(_BlockedProperty)
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' A read-only list of JobStage built from a reader rather than through the data portal, so it
    ''' runs wherever its caller runs and relies on the caller's query.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobStageList
        Inherits CalvefenReadOnlyListBase(Of JobStageList, JobStage)

#Region " Shared Factory Methods "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' The caller owns the reader: it must already be executed, and the list neither opens nor
        ''' disposes it.
        ''' </summary>
        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As JobStageList
            Return New JobStageList(edr)
        End Function

        ''' <summary>
        ''' Reads every remaining row of the current result set, one JobStage per row in reader
        ''' order. Rows the caller has already read are not included, and an empty result gives an
        ''' empty list.
        ''' </summary>
        Private Sub New(ByVal edr As ExtendedSafeDataReader)
            IsReadOnly = False
            RaiseListChangedEvents = False

            Do While edr.Read
                Me.Add(JobStage.GetObject(edr))
            Loop

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
