' Holds a read-only view of one purchase requisition line and a list that loads posted requisition
' lines for one product, or for a structured product's members, within a date range. GetList wraps
' its arguments in a criteria object and hands it to DataPortal.Fetch, which runs
' DataPortal_Fetch. That method picks one of two SQL queries, binds the parameters and turns each
' row into a line through GetObject, FetchChild and Child_Fetch. The list is unlocked and its
' change events are switched off while rows are added, then restored. Each line also exposes
' itself to transaction viewers and enquiry screens through two interfaces, with a fixed
' transaction type and the supplier as its enquiry object.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient

Namespace Inventory.Enquiry

    ''' <summary>
    ''' Read-only line record whose values are set only in Child_Fetch through LoadProperty. The
    ''' public properties just return the registered values, and a few members are computed or
    ''' constant instead of read from the row.
    ''' </summary>
    <Serializable()> _
    Public Class PurchaseRequisitionLineInfo
        Inherits CalvefenReadOnlyBase(Of PurchaseRequisitionLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail

#Region " Properties "

        ''' <summary>
        ''' Each registered PropertyInfo is the key GetProperty and LoadProperty use to store a
        ''' field's value. The lambda names the public property the registration belongs to.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        ''' <summary>
        ''' Overrides the base Id and also serves as ITransactionLineViewerInfo.TransactionLineId,
        ''' so both give the PurchaseRequisitionLineId column read in Child_Fetch.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TransactionId)
        ''' <summary>
        ''' Requisition header id, loaded from PurchaseRequisitionId. Every line of the same
        ''' requisition carries the same value.
        ''' </summary>
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Constant rather than loaded, because every record of this class comes from requisition
        ''' tables. IEnquiryDetail_TransactionType returns the same member as a nullable.
        ''' </summary>
        Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return Core.Enumerations.TransactionType.PurchaseRequisition
            End Get
        End Property

        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _BaseQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.BaseQuantity)
        ''' <summary>
        ''' Quantity converted with the row's UnitOfMeasureFactor and rounded to four decimals in
        ''' Child_Fetch. It is not read straight from a column.
        ''' </summary>
        Public ReadOnly Property BaseQuantity() As Decimal
            Get
                Return GetProperty(_BaseQuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitPriceExclusive)
        ''' <summary>
        ''' Loaded from the UnitCost column. UnitPriceInclusive comes from UnitCostIncl.
        ''' </summary>
        Public ReadOnly Property UnitPriceExclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ExtendedPrice)
        ''' <summary>
        ''' Loaded from the Cost column.
        ''' </summary>
        Public ReadOnly Property ExtendedPrice() As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Total)
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Supplier)
        ''' <summary>
        ''' Supplier id from SupplierId. ObjectId also returns it, so enquiry screens open the
        ''' supplier for this line.
        ''' </summary>
        Public ReadOnly Property Supplier() As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.LineNumber)
        Public ReadOnly Property LineNumber() As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TaxCode)
        ''' <summary>
        ''' Tax code id. TaxCodeCode and TaxCodeDescription hold the matching code and text from the
        ''' same row.
        ''' </summary>
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CreatedBy)
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.CreatedOn)
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.DeliveryDate)
        Public ReadOnly Property DeliveryDate() As DateTime
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountAmount)
        ''' <summary>
        ''' Loaded from the Discount column, while DiscountPercentage comes from its own column.
        ''' Neither is derived from the other here.
        ''' </summary>
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitPriceInclusive)
        Public ReadOnly Property UnitPriceInclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project)
        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Tax)
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Builds the display name from the enum member name of TransactionType, passed through the
        ''' ToFriendlyName extension.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return Me.TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Some PropertyInfo fields are Protected rather than Private, so derived classes can load
        ''' or read them. They behave the same way otherwise.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SupplierCode)
        Public ReadOnly Property SupplierCode() As String
            Get
                Return GetProperty(_SupplierCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SupplierDescription)
        ''' <summary>
        ''' Loaded from the SupplierName column.
        ''' </summary>
        Public ReadOnly Property SupplierDescription() As String
            Get
                Return GetProperty(_SupplierDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription() As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectCode)
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectDescription)
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LocationCode)
        Public ReadOnly Property LocationCode() As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LocationDescription)
        Public ReadOnly Property LocationDescription() As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Status is read from the StatusId column and cast to the PurchaseRequisitionStatus enum
        ''' by the reader's GetEnum.
        ''' </summary>
        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of PurchaseRequisitionStatus) = RegisterProperty(Of Core.Enumerations.PurchaseRequisitionStatus)(Function(p) p.Status)
        Public ReadOnly Property Status() As PurchaseRequisitionStatus
            Get
                Return GetProperty(_StatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' The "g" format gives the enum member name, or the number as text if StatusId holds a
        ''' value the enum does not define. That string is then passed to ToFriendlyName.
        ''' </summary>
        Public ReadOnly Property StatusName() As String
            Get
                Return Me.Status.ToString("g").ToFriendlyName
            End Get
        End Property

        Private Shared ReadOnly _ApprovedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ApprovedBy)
        ''' <summary>
        ''' Filled from the AssessedBy column, not from a column named ApprovedBy.
        ''' </summary>
        Public ReadOnly Property ApprovedBy() As String
            Get
                Return GetProperty(_ApprovedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AccountTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AccountTypeName)
        ''' <summary>
        ''' Filled from the PurchaseLineType column.
        ''' </summary>
        Public ReadOnly Property AccountTypeName() As String
            Get
                Return GetProperty(_AccountTypeNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceOrderNumber)
        ''' <summary>
        ''' Number of the purchase order tied to the line, from PurchaseOrderNumber.
        ''' SourceOrderReference comes from PurchaseOrderReference.
        ''' </summary>
        Public ReadOnly Property SourceOrderNumber() As String
            Get
                Return GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceOrderReference)
        Public ReadOnly Property SourceOrderReference() As String
            Get
                Return GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.ObjectId)
        ''' <summary>
        ''' Private implementation of IEnquiryDetail.ObjectId, reachable only through the interface.
        ''' It returns the supplier id rather than reading the registered _ObjectIdProperty.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.Supplier
            End Get
        End Property

        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Core.Enumerations.ObjectType) = RegisterProperty(Of Core.Enumerations.ObjectType)(Function(p) p.ObjectType)
        ''' <summary>
        ''' Always reports Supplier, which pairs with ObjectId returning the supplier id.
        ''' </summary>
        Private ReadOnly Property ObjectType() As Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Core.Enumerations.ObjectType.Supplier
            End Get
        End Property

        ''' <summary>
        ''' Explicit interface members below are private, so callers must cast to IEnquiryDetail to
        ''' reach them. Each one forwards to a public property or returns a fixed value.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Me.LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Same requisition type as the public TransactionType, but wrapped in the nullable type
        ''' the interface declares.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType() As System.Nullable(Of Core.Enumerations.TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return Core.Enumerations.TransactionType.PurchaseRequisition
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Nothing in a Nullable return means no value, so the line reports no alternate
        ''' transaction type.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType() As System.Nullable(Of Core.Enumerations.TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' For an Integer result, Return Nothing yields 0, so the alternate transaction id reads as
        ''' 0. SourceOrderId and SourceOrderLineId below work the same way.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Requisition lines report an empty audit number to enquiry screens.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Protected so instances come from the data portal through GetObject and not from direct
        ''' construction.
        ''' </summary>
        Protected Sub New()
            'No Op
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend factory called by the list once per row. The reader must already be on the row to
        ''' load, because FetchChild creates the object and passes the reader to Child_Fetch without
        ''' moving it.
        ''' </summary>
        Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As PurchaseRequisitionLineInfo

            Return DataPortal.FetchChild(Of PurchaseRequisitionLineInfo)(edr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies one row of the joined line and header result into the registered properties.
        ''' Column names must match the views used in the list's query, or the reader lookup for
        ''' that name will not find the column.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PurchaseRequisitionLineId"))

                ' Values are stored with LoadProperty, which sets fields on this read-only object
                ' without going through public setters.
                LoadProperty(_AccountTypeNameProperty, .GetString("PurchaseLineType"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                ' Reads the Quantity property just loaded above, so the two lines must keep this
                ' order. For example, Quantity 3 with factor 12 gives 36, and Quantity 0.5 with
                ' factor 0.00001 gives 0.000005, which rounds away from zero to 0.0001 rather than
                ' 0.0000.
                LoadProperty(_BaseQuantityProperty, Decimal.Round(Quantity * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCost"))
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Cost"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                ' Reads the LineNo column. The value is also exposed as IEnquiryDetail.LineNumber.
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitCostIncl"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' Source order number and reference come from the PurchaseOrderNumber and
                ' PurchaseOrderReference columns, not columns named after the properties.
                LoadProperty(_SourceOrderNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("PurchaseOrderReference"))

                ' Header fields start here. The query joins L.PurchaseRequisitionId to
                ' H.PurchaseRequisitionId, so whichever table's column the reader returns, the id
                ' is the same.
                LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseRequisitionId"))
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseRequisitionNumber"))
                ' TransactionDate is the same header column that the list's query filters on
                ' between StartDate and EndDate.
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_SupplierProperty, .GetInteger("SupplierId"))
                LoadProperty(_SupplierCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_SupplierDescriptionProperty, .GetString("SupplierName"))
                ' StatusId is cast to the enum by GetEnum, and StatusName later turns it into
                ' text.
                LoadProperty(_StatusProperty, .GetEnum(Of Core.Enumerations.PurchaseRequisitionStatus)("StatusId"))
                LoadProperty(_ApprovedByProperty, .GetString("AssessedBy"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                ' Boolean flag read directly from the HasDocument column.
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of requisition lines, filled only by DataPortal_Fetch. A fetch with no
    ''' matching rows gives an empty list.
    ''' </summary>
    <Serializable()> _
    Public Class PurchaseRequisitionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseRequisitionLineInfoList, PurchaseRequisitionLineInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' Private so the list is built only through GetList and the data portal.
        ''' </summary>
        Private Sub New()
            'No Op
        End Sub

        ''' <summary>
        ''' The accountId argument is the product id the query filters on. With StructuredProduct
        ''' True, the filter matches lines whose product has that StructuredProductId instead of
        ''' lines for the product itself.
        ''' </summary>
        Friend Overloads Shared Function GetList(
            ByVal accountId As Integer,
            ByVal startDate As Date, ByVal endDate As Date, Optional ByVal StructuredProduct As Boolean = False) As PurchaseRequisitionLineInfoList

            ' DataPortal.Fetch creates the list and calls the DataPortal_Fetch overload whose
            ' parameter type matches this criteria object.
            Return DataPortal.Fetch(Of PurchaseRequisitionLineInfoList) _
                   (New ProductTransactionViewCriteria(startDate, endDate, accountId, StructuredProduct))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Serializable so the criteria can travel through the data portal to wherever
        ''' DataPortal_Fetch runs. Its values are fixed when it is constructed.
        ''' </summary>
        <Serializable()> _
        Private Class ProductTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As DateTime
            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return _startDate
                End Get
            End Property

            Private _endDate As DateTime
            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return _endDate
                End Get
            End Property

            Private _accountId As Integer
            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property

            Private _StructuredProduct As Boolean
            Public ReadOnly Property StructuredProduct() As Boolean
                Get
                    Return _StructuredProduct
                End Get
            End Property

            ''' <summary>
            ''' Parameter order is start date, end date, then account id, unlike GetList, which
            ''' takes the account id first. GetList passes them in this constructor's order.
            ''' </summary>
            Public Sub New(
                    ByVal startDate As Date, ByVal endDate As Date,
                    ByVal accountId As Integer, Optional ByVal StructuredProduct As Boolean = False)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
                _StructuredProduct = StructuredProduct
            End Sub

        End Class

        ''' <summary>
        ''' Runs on the data portal with the criteria from GetList and appends one line per row of
        ''' the chosen query.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)
            ' The base list is read-only, so Add would be refused until IsReadOnly is cleared.
            ' Switching off list-changed events avoids raising one per added row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            ' Both the connection manager and the command are disposed by the Using blocks when
            ' reading ends.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Picks between matching the line's own ProductId and matching through the
                    ' product table on StructuredProductId.
                    If criteria.StructuredProduct Then
                        ' String.Format fills the placeholders with fixed table and column names,
                        ' while the product id and dates stay as SQL parameters. Joining
                        ' [ic].[Product] on ProductId lets the filter on P.StructuredProductId
                        ' return lines for every product whose StructuredProductId equals the
                        ' given id. Both date bounds are inclusive, and only headers with IsPosted
                        ' = 1 qualify.
                        cmd.CommandText = _
                            String.Format("SELECT L.*, H.* " & vbCrLf &
                                 "                                  FROM {0} L " & vbCrLf &
                                 "                                 INNER JOIN {1} H " & vbCrLf &
                                 "                                    ON L.{2} = H.{3} " & vbCrLf &
                                 "                                 INNER JOIN {4} P " & vbCrLf &
                                 "                                    ON P.{5} = L.{6}" & vbCrLf &
                                 "                                 WHERE P.{7} = @ProductId " & vbCrLf &
                                 "                                   AND H.{8} >= @StartDate " & vbCrLf &
                                 "                                   AND H.{9} <= @EndDate " & vbCrLf &
                                 "                                   AND H.{10} = 1",
                         "[cr].[PurchaseRequisitionLineExpanded]", "[cr].[PurchaseRequisitionExpanded]",
                         "PurchaseRequisitionId", "PurchaseRequisitionId",
                         "[ic].[Product]", "ProductId", "ProductId",
                         "StructuredProductId", "TransactionDate", "TransactionDate",
                         "IsPosted")
                    Else
                        ' Filters directly on the line's ProductId, with the same inclusive date
                        ' range and posted-only condition on the header.
                        cmd.CommandText = _
                            String.Format("SELECT L.*, H.* " & vbCrLf &
                                 "                                  FROM {0} L " & vbCrLf &
                                 "                                 INNER JOIN {1} H " & vbCrLf &
                                 "                                    ON L.{2} = H.{3} " & vbCrLf &
                                 "                                 WHERE L.{4} = @ProductId " & vbCrLf &
                                 "                                   AND H.{5} >= @StartDate " & vbCrLf &
                                 "                                   AND H.{6} <= @EndDate " & vbCrLf &
                                 "                                   AND H.{7} = 1",
                         "[cr].[PurchaseRequisitionLineExpanded]", "[cr].[PurchaseRequisitionExpanded]",
                         "PurchaseRequisitionId", "PurchaseRequisitionId",
                         "ProductId",
                         "TransactionDate", "TransactionDate",
                         "IsPosted")
                    End If

                    ' The criteria's AccountId is bound as @ProductId, which both queries compare
                    ' with a product column. Both the structured and the plain query use the three
                    ' parameters added here.
                    cmd.Parameters.AddWithValue("@ProductId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    ' TransactionDate is compared with <= @EndDate, so if the header stores a time
                    ' of day, rows later than EndDate's time on the last day are excluded. For
                    ' example, EndDate at midnight of a day drops that day's rows stamped after
                    ' midnight.
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' ExtendedSafeDataReader wraps the raw reader to give the typed, name-based
                    ' getters Child_Fetch uses.
                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each Read moves to the next row before GetObject loads it, so each row
                        ' becomes exactly one line, in the order the database returns them.
                        Do While edr.Read
                            Me.Add(PurchaseRequisitionLineInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using
            ' Locks the list again and turns change events back on once every row has been added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
