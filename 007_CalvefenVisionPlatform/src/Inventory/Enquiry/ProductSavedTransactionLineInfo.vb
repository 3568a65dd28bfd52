' Holds one saved transaction line for a product as a read-only business object, filled column by
' column from a single data reader row. Each value lives in a shared registered property field;
' Child_Fetch fills them all through LoadProperty, and the public getters only read them back.
' Instances come only from GetObject, which hands the reader to the data portal so that
' Child_Fetch reads the row the caller has already moved to. Two interfaces are served: the
' transaction line viewer through public members, and the enquiry detail through private members
' that either forward loaded values or return fixed defaults.
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory.Enquiry

  ''' <summary>
  ''' Serializable because CSLA's data portal and cloning serialize business objects.
  ''' </summary>
  <Serializable()>
  Public Class ProductSavedTransactionLineInfo
    Inherits CalvefenReadOnlyBase(Of ProductSavedTransactionLineInfo)
    Implements ITransactionLineViewerInfo
    Implements IEnquiryDetail

#Region " Properties "

    ''' <summary>
    ''' Every property below follows one pattern: a shared PropertyInfo registered once for the
    ''' type, and a getter that returns the value held for it. Values only enter through
    ''' LoadProperty in Child_Fetch, so no property has a setter.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id, "Id")
    ''' <summary>
    ''' DataObjectField(True, True) marks Id as primary key and identity for data-bound components.
    ''' It is filled from the LineId column and also answers
    ''' ITransactionLineViewerInfo.TransactionLineId.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, True)>
    Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TransactionId, "TransactionId")
    ''' <summary>
    ''' Carries the same primary key and identity attribute as Id, but holds the value of the
    ''' TransactionId column, which answers ITransactionLineViewerInfo.TransactionId.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, True)>
    Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
      Get
        Return GetProperty(_TransactionIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Read through GetEnum from the TransactionType column. TransactionTypeName and the enquiry's
    ''' nullable TransactionType are both derived from this one value.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(p) p.TransactionType, "TransactionType")
    Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' The registered name "Transaction No" differs from the property name, but the value still
    ''' comes from the TransactionNumber column.
    ''' </summary>
    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TransactionNumber, "Transaction No")
    Public ReadOnly Property TransactionNumber() As String
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.TransactionDate, "Transaction Date")
    Public ReadOnly Property TransactionDate() As DateTime
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property

    ''' <summary>
    ''' Held as a Decimal and read with GetDecimal, so fractional quantities are kept.
    ''' </summary>
    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Quantity, "Quantity")
    ''' <summary> 
    ''' Gets the Quantity value. 
    ''' </summary> 
    Public ReadOnly Property Quantity() As Decimal
      Get
        Return GetProperty(_QuantityProperty)
      End Get
    End Property

    ''' <summary>
    ''' Registered under "Unit Price" but loaded from the UnitPriceExclusive column.
    ''' UnitPriceInclusive is a separate field, and no code here derives either price from the
    ''' other.
    ''' </summary>
    Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitPriceExclusive, "Unit Price")
    Public ReadOnly Property UnitPriceExclusive() As Decimal
      Get
        Return GetProperty(_UnitPriceExclusiveProperty)
      End Get
    End Property

    ''' <summary>
    ''' Price, Total and Tax are each copied from their own column as stored. Nothing in this class
    ''' recomputes them or checks them against each other.
    ''' </summary>
    Protected Shared ReadOnly _PriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Price, "Price")
    Public ReadOnly Property Price() As Decimal
      Get
        Return GetProperty(_PriceProperty)
      End Get
    End Property

    Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Total, "Total")
    Public ReadOnly Property Total() As Decimal
      Get
        Return GetProperty(_TotalProperty)
      End Get
    End Property

    ''' <summary>
    ''' PartyType decides the enquiry ObjectType below and feeds PartyTypeName. PartyId, PartyCode
    ''' and PartyDescription are read from their own columns and are not looked up from it.
    ''' </summary>
    Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) = RegisterProperty(Of PartyType)(Function(p) p.PartyType, "PartyType")
    Public ReadOnly Property PartyType() As PartyType
      Get
        Return GetProperty(_PartyTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Built on each read from the enum member name through the ToFriendlyName extension, so it has
    ''' no registered field and Child_Fetch never loads it.
    ''' </summary>
    Public ReadOnly Property PartyTypeName() As String
      Get
        Return PartyType.ToString.ToFriendlyName
      End Get
    End Property

    ''' <summary>
    ''' IEnquiryDetail.ObjectId also returns this value, paired with the ObjectType chosen from
    ''' PartyType.
    ''' </summary>
    Private Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.PartyId, "PartyId")
    Public ReadOnly Property PartyId() As Integer
      Get
        Return GetProperty(_PartyIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _CompletedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Completed, "Completed")
    Public ReadOnly Property Completed() As Boolean
      Get
        Return GetProperty(_CompletedProperty)
      End Get
    End Property

    ''' <summary>
    ''' Loaded from the LineNo column. IEnquiryDetail.LineNumber returns this same value.
    ''' </summary>
    Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.LineNumber, "LineNumber")
    Public ReadOnly Property LineNumber() As Integer
      Get
        Return GetProperty(_LineNumberProperty)
      End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description, "Description")
    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    ''' <summary>
    ''' Holds the tax code id from the TaxCodeId column, which is also its registered name.
    ''' TaxCodeCode and TaxCodeDescription hold the matching code and text from their own columns.
    ''' </summary>
    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TaxCode, "TaxCodeId")
    Public ReadOnly Property TaxCode() As Integer
      Get
        Return GetProperty(_TaxCodeProperty)
      End Get
    End Property

    ''' <summary>
    ''' CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn are plain values from the row. They
    ''' are not the AuditNo that the enquiry interface asks for, which is always empty here.
    ''' </summary>
    Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CreatedBy, "CreatedBy")
    Public ReadOnly Property CreatedBy() As String
      Get
        Return GetProperty(_CreatedByProperty)
      End Get
    End Property

    Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.CreatedOn, "CreatedOn")
    Public ReadOnly Property CreatedOn() As DateTime
      Get
        Return GetProperty(_CreatedOnProperty)
      End Get
    End Property

    'Protected for backwards compatibility
    Protected Shared ReadOnly _SourceDocumentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceDocumentId, "SourceDocumentId")
    ''' <summary>
    ''' The source document id, type and number and the source line id are read straight from the
    ''' row as a set. The enquiry interface does not expose them.
    ''' </summary>
    Public ReadOnly Property SourceDocumentId() As Integer
      Get
        Return GetProperty(_SourceDocumentIdProperty)
      End Get
    End Property

    'Protected for backwards compatibility
    Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceDocumentType, "SourceDocumentType")
    Public ReadOnly Property SourceDocumentType() As String
      Get
        Return GetProperty(_SourceDocumentTypeProperty)
      End Get
    End Property

    'Protected for backwards compatibility
    Protected Shared ReadOnly _SourceDocumentNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceDocumentNumber, "SourceDocumentNumber")
    Public ReadOnly Property SourceDocumentNumber() As String
      Get
        Return GetProperty(_SourceDocumentNumberProperty)
      End Get
    End Property

    'Protected for backwards compatibility
    Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceLineId, "SourceLineId")
    Public ReadOnly Property SourceLineId() As Integer
      Get
        Return GetProperty(_SourceLineIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' The only nullable property, so callers must handle Nothing here, unlike the other dates.
    ''' </summary>
    Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(p) p.DeliveryDate, "DeliveryDate")
    Public ReadOnly Property DeliveryDate() As Nullable(Of DateTime)
      Get
        Return GetProperty(_DeliveryDateProperty)
      End Get
    End Property

    ''' <summary>
    ''' DiscountPercentage and DiscountAmount are both kept as read. Neither is derived from the
    ''' other, and neither is applied to Price or Total in this class.
    ''' </summary>
    Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountPercentage, "DiscountPercentage")
    Public ReadOnly Property DiscountPercentage() As Decimal
      Get
        Return GetProperty(_DiscountPercentageProperty)
      End Get
    End Property

    Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountAmount, "DiscountAmount")
    Public ReadOnly Property DiscountAmount() As Decimal
      Get
        Return GetProperty(_DiscountAmountProperty)
      End Get
    End Property

    Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LastModifiedBy, "LastModifiedBy")
    Public ReadOnly Property LastModifiedBy() As String
      Get
        Return GetProperty(_LastModifiedByProperty)
      End Get
    End Property

    Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.LastModifiedOn, "LastModifiedOn")
    Public ReadOnly Property LastModifiedOn() As DateTime
      Get
        Return GetProperty(_LastModifiedOnProperty)
      End Get
    End Property

    Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitPriceInclusive, "UnitPriceInclusive")
    Public ReadOnly Property UnitPriceInclusive() As Decimal
      Get
        Return GetProperty(_UnitPriceInclusiveProperty)
      End Get
    End Property

    'Protected for backwards compatibility
    Protected Shared ReadOnly _AnalysisCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCodeId, "AnalysisCodeId")
    ''' <summary>
    ''' The id, code and description come from the AnalysisCodeId, AnalysisCodeCode and
    ''' AnalysisCodeDescription columns. Note that the property AnalysisCode maps to the column
    ''' AnalysisCodeCode.
    ''' </summary>
    Public ReadOnly Property AnalysisCodeId() As Integer
      Get
        Return GetProperty(_AnalysisCodeIdProperty)
      End Get
    End Property

    'Protected for backwards compatibility
    Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCode, "AnalysisCode")
    Public ReadOnly Property AnalysisCode() As String
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
    End Property

    'Protected for backwards compatibility
    Protected Shared ReadOnly _AnalysisDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisDescription, "AnalysisDescription")
    Public ReadOnly Property AnalysisDescription() As String
      Get
        Return GetProperty(_AnalysisDescriptionProperty)
      End Get
    End Property

    ''' <summary>
    ''' Project, SalesRepresentative and UnitOfMeasure hold ids, loaded from the ProjectId,
    ''' SalesRepresentativeId and UnitOfMeasureId columns. Their code and description or name
    ''' companions are separate string columns.
    ''' </summary>
    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project, "Project")
    Public ReadOnly Property Project() As Integer
      Get
        Return GetProperty(_ProjectProperty)
      End Get
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Reference, "Reference")
    Public ReadOnly Property Reference() As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property

    Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SalesRepresentative, "SalesRepresentative")
    Public ReadOnly Property SalesRepresentative() As Integer
      Get
        Return GetProperty(_SalesRepresentativeProperty)
      End Get
    End Property

    Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Tax, "Tax")
    Public ReadOnly Property Tax() As Decimal
      Get
        Return GetProperty(_TaxProperty)
      End Get
    End Property

    ''' <summary>
    ''' SourceOrderId and SourceOrderLineId are loaded from the row. The IEnquiryDetail members with
    ''' the same names return 0 and do not read them.
    ''' </summary>
    Private Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceOrderId, "SourceOrderId")
    Public ReadOnly Property SourceOrderId() As Integer
      Get
        Return GetProperty(_SourceOrderIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceOrderLineId, "SourceOrderLineId")
    Public ReadOnly Property SourceOrderLineId() As Integer
      Get
        Return GetProperty(_SourceOrderLineIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Like PartyTypeName, this is built on each read from the enum name through ToFriendlyName. It
    ''' answers ITransactionLineViewerInfo.TransactionTypeName.
    ''' </summary>
    Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
      Get
        Return TransactionType.ToString.ToFriendlyName
      End Get
    End Property

    'Protected for backwards compatibility
    Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.UnitOfMeasure, "UnitOfMeasure")
    Public ReadOnly Property UnitOfMeasure() As Integer
      Get
        Return GetProperty(_UnitOfMeasureProperty)
      End Get
    End Property

    Private Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PartyCode, "PartyCode")
    Public ReadOnly Property PartyCode() As String
      Get
        Return GetProperty(_PartyCodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PartyDescription, "PartyDescription")
    ''' <summary> 
    ''' Gets the Description value. 
    ''' </summary> 
    Public ReadOnly Property PartyDescription() As String
      Get
        Return GetProperty(_PartyDescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeCode, "TaxCodeCode")
    Public ReadOnly Property TaxCodeCode() As String
      Get
        Return GetProperty(_TaxCodeCodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeDescription, "TaxCodeDescription")
    Public ReadOnly Property TaxCodeDescription() As String
      Get
        Return GetProperty(_TaxCodeDescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SalesRepresentativeCode, "SalesRepresentativeCode")
    Public ReadOnly Property SalesRepresentativeCode() As String
      Get
        Return GetProperty(_SalesRepresentativeCodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SalesRepresentativeName, "SalesRepresentativeName")
    Public ReadOnly Property SalesRepresentativeName() As String
      Get
        Return GetProperty(_SalesRepresentativeNameProperty)
      End Get
    End Property

    Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectCode, "ProjectCode")
    Public ReadOnly Property ProjectCode() As String
      Get
        Return GetProperty(_ProjectCodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectDescription, "ProjectDescription")
    Public ReadOnly Property ProjectDescription() As String
      Get
        Return GetProperty(_ProjectDescriptionProperty)
      End Get
    End Property

    ''' <summary>
    ''' Location has only code and description columns; no location id is loaded.
    ''' </summary>
    Private Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LocationCode, "LocationCode")
    Public ReadOnly Property LocationCode() As String
      Get
        Return GetProperty(_LocationCodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LocationDescription, "LocationDescription")
    Public ReadOnly Property LocationDescription() As String
      Get
        Return GetProperty(_LocationDescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.UnitOfMeasureCode, "UnitOfMeasureCode")
    Public ReadOnly Property UnitOfMeasureCode() As String
      Get
        Return GetProperty(_UnitOfMeasureCodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.UnitOfMeasureDescription, "UnitOfMeasureDescription")
    Public ReadOnly Property UnitOfMeasureDescription() As String
      Get
        Return GetProperty(_UnitOfMeasureDescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes, "Notes")
    Public ReadOnly Property Notes() As String
      Get
        Return GetProperty(_NotesProperty)
      End Get
    End Property

    ''' <summary>
    ''' Loaded from the LineType column, not from a column named AccountTypeName.
    ''' </summary>
    Protected Shared ReadOnly _AccountTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AccountTypeName, "AccountTypeName")
    Public ReadOnly Property AccountTypeName() As String
      Get
        Return GetProperty(_AccountTypeNameProperty)
      End Get
    End Property

    Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.HasDocument, "HasDocument")
    Public ReadOnly Property HasDocument() As Boolean
      Get
        Return GetProperty(_HasDocumentProperty)
      End Get
    End Property

    Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.ObjectId, "ObjectId")
    ''' <summary>
    ''' Private, so it only appears through IEnquiryDetail. It returns PartyId rather than any value
    ''' held in _ObjectIdProperty.
    ''' </summary>
    Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
      Get
        Return PartyId
      End Get
    End Property

    Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(p) p.ObjectType, "ObjectType")
    ''' <summary>
    ''' Derived from PartyType on each read: Customer, Supplier and Job map to the matching
    ''' ObjectType. For example, a Supplier line with PartyId 42 reports ObjectType.Supplier and
    ''' ObjectId 42. The value loaded into _ObjectTypeProperty is not consulted.
    ''' </summary>
    Private ReadOnly Property ObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
      Get
        Select Case PartyType
          Case PartyType.Customer
            Return ObjectType.Customer
          Case PartyType.Supplier
            Return ObjectType.Supplier
          Case PartyType.Job
            Return ObjectType.Job
          ' Any PartyType without a case lands here and gives ObjectType.None, while ObjectId
          ' still returns PartyId.
          Case Else
            Return ObjectType.None
        End Select
      End Get
    End Property

#End Region


#Region " IEnquiryDetail "

    ''' <summary>
    ''' The IEnquiryDetail members are private and carry a 1 suffix where their names clash with
    ''' public properties. Each one forwards to the public value or returns a fixed default.
    ''' </summary>
    Private ReadOnly Property LineNumber1() As Integer Implements IEnquiryDetail.LineNumber
      Get
        Return LineNumber
      End Get
    End Property

    ''' <summary>
    ''' Wraps the loaded TransactionType, so this Nullable always has a value, unlike
    ''' AlternateTransactionType below.
    ''' </summary>
    Private ReadOnly Property TransactionType1() As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
      Get
        Return New Nullable(Of TransactionType)(TransactionType)
      End Get
    End Property

    Private ReadOnly Property TransactionId1() As Integer Implements IEnquiryDetail.TransactionId
      Get
        Return TransactionId
      End Get
    End Property

    ''' <summary>
    ''' These lines report no alternate transaction: the type is Nothing here and the id below is 0.
    ''' </summary>
    Private ReadOnly Property AlternateTransactionType() As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
      Get
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' This property is not part of this class.
    ''' </summary>
    ''' <remarks>Auditnumbers are returned only for the Audit Tab of the Enquiry Maintenance Form</remarks>
    Private ReadOnly Property AuditNo() As String Implements IEnquiryDetail.AuditNo
      Get
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    ''' Returns 0 whatever SourceOrderId was loaded, so enquiry consumers see no source order for
    ''' these lines.
    ''' </summary>
    Private ReadOnly Property SourceOrderId1() As Integer Implements IEnquiryDetail.SourceOrderId
      Get
        Return 0
      End Get
    End Property

    'Since we do not have the LineId for manually selected invoices this wont come into play
    Private ReadOnly Property SourceOrderLineId1() As Integer Implements IEnquiryDetail.SourceOrderLineId
      Get
        Return 0
      End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private so that callers must go through GetObject and the data portal, which can still call
    ''' it.
    ''' </summary>
    Private Sub New()
      ' Prevent direct creation
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Friend, so only this assembly creates lines, as ProductSavedTransactionLineInfoList's fetch
    ''' loop does. The reader must already sit on a row, because Child_Fetch reads it without
    ''' advancing.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ProductSavedTransactionLineInfo

      ' FetchChild creates the instance and calls Child_Fetch with this same reader, so each call
      ' consumes only the current row.
      Return DataPortal.FetchChild(Of ProductSavedTransactionLineInfo)(edr)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Both stored procedures the list can call feed this one method, so their result sets must
    ''' supply every column name read here.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

      With edr


        LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
        LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
        LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
        LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
        LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
        LoadProperty(_ReferenceProperty, .GetString("Reference"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
        ' Id comes from LineId, and AccountTypeName below comes from LineType. Property and column
        ' names also differ for LineNo, the unit of measure, project and sales representative id
        ' columns, and AnalysisCodeCode.
        LoadProperty(_IdProperty, .GetInteger("LineId"))
        LoadProperty(_AccountTypeNameProperty, .GetString("LineType"))
        ' Any stored PartyType without a case in ObjectType later maps to ObjectType.None.
        LoadProperty(_PartyTypeProperty, .GetEnum(Of PartyType)("PartyType"))
        LoadProperty(_PartyIdProperty, .GetInteger("PartyId"))
        LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))


        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
        LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
        LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

        LoadProperty(_ObjectTypeProperty, ObjectType.Product)

        LoadProperty(_DescriptionProperty, .GetString("Description"))

        LoadProperty(_AnalysisCodeIdProperty, .GetInteger("AnalysisCodeId"))
        LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
        LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))

        LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
        LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
        LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

        LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
        LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
        LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))

        LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
        LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitPriceExclusive"))
        LoadProperty(_PriceProperty, .GetDecimal("Price"))
        LoadProperty(_TotalProperty, .GetDecimal("Total"))
        LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitPriceInclusive"))
        LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
        LoadProperty(_DiscountAmountProperty, .GetDecimal("DiscountAmount"))
        LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
        LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
        LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))

        LoadProperty(_TaxProperty, .GetDecimal("Tax"))

        ' Uses the nullable getter so that a missing delivery date stays Nothing instead of taking
        ' another value.
        LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
        LoadProperty(_NotesProperty, .GetString("Notes"))

        LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
        LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
        LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
        LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))


        LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
        LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))

        LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
        LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))

        ' Loading TransactionId this late has no effect on the result, because no load in this
        ' method reads another property.
        LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))

        LoadProperty(_PartyCodeProperty, .GetString("PartyCode"))
        LoadProperty(_PartyDescriptionProperty, .GetString("PartyDescription"))

        LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

      End With

    End Sub

#End Region

  End Class
End Namespace
