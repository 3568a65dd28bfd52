' Holds one read-only line of a saved job-costing transaction for enquiry screens. It combines
' header values (number, dates, users, audit number, transaction type) with line values (line
' types, the linked account, product, staff, supplier or job, analysis, project, pricing, tax and
' source document). A caller passes an ExtendedSafeDataReader positioned on a row to the Friend
' GetObject, and the CSLA data portal then runs Child_Fetch, which copies columns into the
' registered managed properties through LoadProperty. The public getters only return those stored
' values, except AccountTypeName and TransactionTypeName, which build text from enum properties.
' The private IEnquiryDetail members present the line through the shared enquiry contract; for
' example, HeaderId is exposed as TransactionId and Account as ObjectId.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' The class is marked Serializable so CSLA can move instances through the data portal. Every
    ''' property is read-only, and values are set only by Child_Fetch through LoadProperty, so an
    ''' instance cannot change after it is fetched.
    ''' </summary>
    <Serializable()>
    Public Class JobSavedTransactionLineInfo
        Inherits CalvefenReadOnlyBase(Of JobSavedTransactionLineInfo)
        Implements IEnquiryDetail

#Region "Business Methods"

#Region "Properties"

        ''' <summary>
        ''' The value of Id comes from the reader's "LineId" column, not a column named Id. It
        ''' therefore identifies the line, while HeaderId identifies the transaction that owns it.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' This overrides the base class Id. Code that looks up or compares enquiry rows by Id
        ''' works with the line key, not the transaction key.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)
        ''' <summary>
        ''' This is also returned through IEnquiryDetail.LineNumber, so the enquiry contract and
        ''' this public property always give the same number.
        ''' </summary>
        Public ReadOnly Property LineNo As Integer
            Get
                Return GetProperty(_LineNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' The three line-type fields are nullable because each row may carry none, one or more of
        ''' them. Child_Fetch loads each one from its own nullable column with GetNullableEnum.
        ''' </summary>
        Protected Shared ReadOnly _PurchaseTypeProperty As PropertyInfo(Of Enumerations.PurchaseLineType?) = RegisterProperty(Of Enumerations.PurchaseLineType?)(Function(c) c.PurchaseType)
        Public ReadOnly Property PurchaseType As Enumerations.PurchaseLineType?
            Get
                Return GetProperty(_PurchaseTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesTypeProperty As PropertyInfo(Of Enumerations.SalesLineType?) = RegisterProperty(Of Enumerations.SalesLineType?)(Function(c) c.SalesType)
        Public ReadOnly Property SalesType As Enumerations.SalesLineType?
            Get
                Return GetProperty(_SalesTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' This field is registered Private, while the other property fields are Protected. A
        ''' subclass can still read JobType through the public getter but cannot pass this field to
        ''' GetProperty or LoadProperty.
        ''' </summary>
        Private Shared ReadOnly _JobTypeProperty As PropertyInfo(Of Enumerations.JobLineType?) = RegisterProperty(Of Enumerations.JobLineType?)(Function(c) c.JobType)
        Public ReadOnly Property JobType As Enumerations.JobLineType?
            Get
                Return GetProperty(_JobTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Consolidated Property for LineType on Enquiry Screen
        ''' </summary>
        Public ReadOnly Property AccountTypeName As String
            Get
                ' The line types are checked in a fixed order: purchase, then sales, then job. The
                ' first one with a value wins. For example, a row with PurchaseLineTypeId null and
                ' both SalesLineTypeId and JobLineTypeId set shows the sales enum name, and the
                ' job type is ignored.
                If Me.PurchaseType.HasValue Then
                    ' ToString on a nullable enum that has a value gives the enum member's name,
                    ' so the screen shows the raw member name here. No friendly-name conversion is
                    ' applied, unlike TransactionTypeName.
                    Return Me.PurchaseType.ToString
                ElseIf Me.SalesType.HasValue Then
                    Return Me.SalesType.ToString
                ElseIf Me.JobType.HasValue Then
                    Return Me.JobType.ToString
                Else
                    ' This branch runs when all three line-type columns were null in the fetched
                    ' row.
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' Account holds the id of whichever entity Child_Fetch chose for the line: a cashbook
        ''' account, product, staff member, supplier or job. ObjectType records which of these it
        ''' is, so the number means nothing without ObjectType.
        ''' </summary>
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)
        Public ReadOnly Property Account As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
        End Property

        ''' <summary>
        ''' The code comes from the column set that matches the chosen entity, such as ProductCode,
        ''' StaffCode, SupplierCode or JobCode, so its format depends on ObjectType.
        ''' </summary>
        Protected Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)
        Public ReadOnly Property AccountCode As String
            Get
                Return GetProperty(_AccountCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' For staff lines this is built by joining first and last name with a single space. For
        ''' the other entity kinds it is copied from one column.
        ''' </summary>
        Protected Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription)
        Public ReadOnly Property AccountDescription As String
            Get
                Return GetProperty(_AccountDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Project, analysis code, sales representative, tax code and unit of measure each follow
        ''' the same pattern: an integer id plus a Code and a Description string, read from separate
        ''' columns and not looked up here.
        ''' </summary>
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public ReadOnly Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The value is read from the "AnalysisCodeId" column. The Code and Description that go
        ''' with it come from their own columns of the same row.
        ''' </summary>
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

        ''' <summary>
        ''' The value is read from "SalesRepresentativeId", together with "SalesRepresentativeCode"
        ''' and "SalesRepresentativeName". Nothing links the three except that they come from the
        ''' same row.
        ''' </summary>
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

        ''' <summary>
        ''' Quantity is read from the "Quantity" column. It is separate from QuantityInvoiced and
        ''' QuantityDelivered, which come from the "QuantityInvoice" and "QuantityDeliver" columns
        ''' later in Child_Fetch.
        ''' </summary>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' The exclusive and inclusive unit charges are both read as stored. Neither is derived
        ''' from the other or from the tax fields in this class.
        ''' </summary>
        Protected Shared ReadOnly _UnitChargeExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitChargeExclusive)
        Public ReadOnly Property UnitChargeExclusive As Decimal
            Get
                Return GetProperty(_UnitChargeExclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitChargeInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitChargeInclusive)
        Public ReadOnly Property UnitChargeInclusive As Decimal
            Get
                Return GetProperty(_UnitChargeInclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Charge and Total are copied from their columns as they are. No sum of charge, discount
        ''' and tax is recalculated here, so they show whatever the stored row holds.
        ''' </summary>
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public ReadOnly Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The discount percentage and discount amount are loaded independently from the row, and
        ''' this class does not check that they agree with each other.
        ''' </summary>
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Public ReadOnly Property DiscountAmount As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        ''' <summary>
        ''' The value is read from "TaxCodeId", and TaxCodeCode and TaxCodeDescription come from
        ''' their own columns in the same row.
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

        ''' <summary>
        ''' This property is nullable and loaded with GetNullableDateTime, so a line with no
        ''' delivery date returns Nothing rather than a default date.
        ''' </summary>
        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of DateTime?) = RegisterProperty(Of DateTime?)(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate As DateTime?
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

        ''' <summary>
        ''' The four source fields (document id, type, number and line id) are loaded straight from
        ''' the row. They describe the document this line was created from.
        ''' </summary>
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

        ''' <summary>
        ''' The value is read from the "SourceLineId" column.
        ''' </summary>
        Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceLineId)
        Public ReadOnly Property SourceLineId As Integer
            Get
                Return GetProperty(_SourceLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from "SourceOrderId", but the IEnquiryDetail.SourceOrderId member further down
        ''' returns 0 and does not read this value.
        ''' </summary>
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

        Protected Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)
        Public ReadOnly Property LocationCode As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
        Public ReadOnly Property LocationDescription As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The value is copied from the "Total" column as stored.
        ''' </summary>
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' HeaderId is read from the "HeaderId" column in the header part of Child_Fetch, and it is
        ''' what IEnquiryDetail.TransactionId returns.
        ''' </summary>
        Protected Shared ReadOnly _HeaderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.HeaderId)
        Public ReadOnly Property HeaderId As Integer
            Get
                Return GetProperty(_HeaderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' The audit fields CreatedOn, CreatedBy, LastModifiedOn and LastModifiedBy use
        ''' non-nullable DateTime and String, filled from the header columns of the row.
        ''' </summary>
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn As DateTime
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

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As DateTime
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

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' The value is loaded before the account columns in Child_Fetch, because the account
        ''' branch reads Me.TransactionType to decide whether the line is a cashbook account.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType As Enumerations.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Takes the enum member name and passes it through the ToFriendlyName string extension for
        ''' display. AccountTypeName, by contrast, shows enum names unchanged.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return Me.TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _PricingMethodProperty As PropertyInfo(Of Enumerations.PricingMethod) = RegisterProperty(Of Enumerations.PricingMethod)(Function(c) c.PricingMethod)
        Public ReadOnly Property PricingMethod As Enumerations.PricingMethod
            Get
                Return GetProperty(_PricingMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' The value is read from the "QuantityInvoice" column.
        ''' </summary>
        Protected Shared ReadOnly _QuantityInvoicedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityInvoiced)
        Public ReadOnly Property QuantityInvoiced As Decimal
            Get
                Return GetProperty(_QuantityInvoicedProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityDeliveredProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityDelivered)
        Public ReadOnly Property QuantityDelivered As Decimal
            Get
                Return GetProperty(_QuantityDeliveredProperty)
            End Get
        End Property

        ''' <summary>
        ''' The value is read from the header column "AuditNo" and also returned through
        ''' IEnquiryDetail.AuditNo.
        ''' </summary>
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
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

        Protected Shared ReadOnly _PurchaseOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchaseOrderId)
        Public ReadOnly Property PurchaseOrderId As Integer
            Get
                Return GetProperty(_PurchaseOrderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PurchaseOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseOrderNumber)
        Public ReadOnly Property PurchaseOrderNumber As String
            Get
                Return GetProperty(_PurchaseOrderNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' ObjectType has no column of its own. Child_Fetch sets it to a fixed enum value in
        ''' whichever account branch it takes, so it always matches the source of Account.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Enumerations.ObjectType) = RegisterProperty(Of Enumerations.ObjectType)(Function(c) c.ObjectType)
        ''' <summary>
        ''' This property is Private, so outside code sees the entity kind only through
        ''' IEnquiryDetail.ObjectType.
        ''' </summary>
        Private ReadOnly Property ObjectType As Enumerations.ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

#End Region

#Region "IEnquiryDetail"

        ''' <summary>
        ''' The IEnquiryDetail members are Private and use explicit Implements. They are reached
        ''' only through an IEnquiryDetail reference and do not add to the class's public surface.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNo
            End Get
        End Property

        ''' <summary>
        ''' The interface type is nullable, but this line always supplies a value, because
        ''' TransactionType is a non-nullable enum loaded from the row.
        ''' </summary>
        Private ReadOnly Property EnquiryTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        ''' <summary>
        ''' For the enquiry contract, the transaction id is the header id. The line's own key is
        ''' exposed as Id instead.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return HeaderId
            End Get
        End Property

        ''' <summary>
        ''' Gives a second transaction the enquiry can link to, and it is set only when a purchase
        ''' order id is present.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                ' The value is read through GetProperty on the field directly. For example, a
                ' PurchaseOrderId of 57 gives PurchaseOrder with AlternateTransactionId 57, and a
                ' value of 0 or less gives Nothing.
                If Me.GetProperty(_PurchaseOrderIdProperty) > 0 Then
                    Return Enumerations.TransactionType.PurchaseOrder
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns PurchaseOrderId whether or not AlternateTransactionType is set. Callers should
        ''' check the type for Nothing before using this id.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return PurchaseOrderId
            End Get
        End Property

        ''' <summary>
        ''' Returns Account, so the object id refers to a cashbook account, product, staff member,
        ''' supplier or job, according to EnquiryObjectType.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Account
            End Get
        End Property

        ''' <summary>
        ''' This exposes the entity kind that Child_Fetch chose while loading Account.
        ''' </summary>
        Private ReadOnly Property EnquiryObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType
            End Get
        End Property

        ''' <summary>
        ''' This passes through the header audit number loaded from "AuditNo".
        ''' </summary>
        Private ReadOnly Property EnquiryAuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        ''' <summary>
        ''' The enquiry contract receives a constant 0 here. It does not use the SourceOrderId value
        ''' loaded from the row.
        ''' </summary>
        Private ReadOnly Property EnquirySourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' This returns a constant 0 in the same way; the loaded SourceOrderLineId is not used.
        ''' </summary>
        Private ReadOnly Property EnquirySourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' The constructor is Protected so instances come from the factory through the data portal,
        ''' which can still create the object before calling Child_Fetch.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' The factory is Friend, so only code in the same assembly can create lines. The caller
        ''' owns the reader and must place it on the wanted row before calling.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JobSavedTransactionLineInfo
            ' FetchChild runs locally, without a data portal round trip. It creates the instance
            ' and calls Child_Fetch with the same reader, so the object maps the row the reader is
            ' on at that moment.
            Return DataPortal.FetchChild(Of JobSavedTransactionLineInfo)(edr)
        End Function

#End Region

#Region "Data Management"

        ''' <summary>
        ''' Copies one reader row into the managed properties in three blocks: header columns, line
        ''' columns, and the quantity block. Each column name must exist in the result set the
        ''' caller supplies, or the typed getter for that name will fail.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Header Information
            With edr
                ' The header values are loaded first. TransactionType in particular must be set
                ' before the account branch below reads it.
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                LoadProperty(_HeaderIdProperty, .GetInteger("HeaderId"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                ' GetEnum converts the stored value into the TransactionType enum. The account
                ' branch reads this value straight afterwards through Me.TransactionType.
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionType"))
            End With

            ' Detail Information
            With edr
                ' The line key comes from "LineId" and becomes Id. HeaderId, loaded above, stays
                ' the transaction key.
                LoadProperty(_IdProperty, .GetInteger("LineId"))
                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                ' Each line-type column is nullable. A null leaves that property without a value,
                ' which AccountTypeName depends on when it picks the first type that has a value.
                LoadProperty(_PurchaseTypeProperty, .GetNullableEnum(Of Enumerations.PurchaseLineType)("PurchaseLineTypeId"))
                LoadProperty(_SalesTypeProperty, .GetNullableEnum(Of Enumerations.SalesLineType)("SalesLineTypeId"))
                LoadProperty(_JobTypeProperty, .GetNullableEnum(Of Enumerations.JobLineType)("JobLineTypeId"))
                ' Account
                If Me.TransactionType = Enumerations.TransactionType.Cashbook Then
                    LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Account)
                ' For a non-cashbook row with ProductId 0, StaffId 12 and SupplierId 30, this test
                ' fails, the staff test passes, and the line becomes a Staff object with Account
                ' 12. The supplier id is ignored.
                ElseIf .GetInteger("ProductId") <> 0 Then
                    LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Product)
                ' The value is checked only after the product id was zero, so a row with both a
                ' product and a staff member is classed as a product.
                ElseIf .GetInteger("StaffId") <> 0 Then
                    LoadProperty(_AccountProperty, .GetInteger("StaffId"))
                    LoadProperty(_AccountCodeProperty, .GetString("StaffCode"))
                    ' The description is built from the staff first and last name with one space
                    ' between them, because no single description column exists for staff.
                    LoadProperty(_AccountDescriptionProperty, String.Format("{0} {1}", .GetString("StaffFirstName"), .GetString("StaffLastName")))
                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Staff)
                ' This branch is reached only when the product and staff ids are both zero.
                ElseIf .GetInteger("SupplierId") <> 0 Then
                    LoadProperty(_AccountProperty, .GetInteger("SupplierId"))
                    LoadProperty(_AccountCodeProperty, .GetString("SupplierCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("SupplierName"))
                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Supplier)
                Else
                    ' The fallback does not check JobId, so a row where every earlier id is zero
                    ' is always classed as a Job with whatever JobId the row holds.
                    LoadProperty(_AccountProperty, .GetInteger("JobId"))
                    LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
                    LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Job)
                End If
                ' Detail
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' The analysis, sales representative, project and tax values are each loaded as
                ' three separate columns: id, code and description or name.
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                ' This loads the row's "Quantity" column into the Quantity property. The invoiced
                ' and delivered quantities are loaded separately in the last block.
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_UnitChargeExclusiveProperty, .GetDecimal("UnitChargeExclusive"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetDecimal("UnitChargeInclusive"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("DiscountAmount"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                ' A null "DeliveryDate" is kept as Nothing, because the nullable getter is used
                ' here.
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                ' The source document and source order values are copied as stored.
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' This value is stored for the public SourceOrderId property only. The enquiry
                ' interface member of the same name returns 0.
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
            End With

            ' Set Totals for Detail Basis
            With edr
                Dim charge As Decimal = .GetDecimal("Charge")
                Dim discountAmount As Decimal = .GetDecimal("DiscountAmount")
                Dim unitCost As Decimal = .GetDecimal("UnitCost")
                Dim extendedCostInvoice As Decimal = 0
                Dim quantity As Decimal = 0
                Select Case .GetEnum(Of Enumerations.TransactionType)("TransactionType")
                    Case Enumerations.TransactionType.SalesQuote, Enumerations.TransactionType.SalesOrder
                        quantity = edr.GetDecimal("QuantityOrder")
                    Case Enumerations.TransactionType.SalesDelivery, Enumerations.TransactionType.SalesReturn
                        quantity = edr.GetDecimal("QuantityDeliver")
                    Case Else
                        quantity = edr.GetDecimal("QuantityInvoice")
                End Select
                ' The invoiced and delivered quantities are always loaded from their own columns,
                ' whatever the transaction type.
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoice"))
                ' The value is read from the "QuantityDeliver" column.
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDeliver"))
                extendedCostInvoice = Decimal.Round(unitCost * quantity, CurrencyDetailInfo.GetObject(1).Decimals)
                Dim gpCalculated As Boolean = quantity > 0.0D
            End With
        End Sub

#End Region

    End Class

End Namespace
