' Builds a read-only record of one sales order line or one purchase order line from the current
' row of a data reader, so that both kinds share one shape. GetObject accepts only the SalesOrder
' and PurchaseOrder transaction types and passes the reader to the CSLA data portal, which runs
' Child_Fetch with the same arguments. Child_Fetch stores the type, then hands the row to
' FetchSalesOrder or FetchPurchaseOrder. Each of those maps its own column names onto the same
' registered properties. Sales lines store quantities and money amounts negated and fill DueOut,
' while purchase lines keep them positive and fill DueIn. The public getters only return what the
' fetch loaded, and private members expose some of those values through the
' ITransactionLineViewerInfo and IEnquiryDetail interfaces.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Inventory.Enquiry

    ''' <summary>
    ''' Every public property is read-only, and values are written only through LoadProperty inside
    ''' the data access routines, so an instance does not change once it is fetched. It is marked
    ''' Serializable because CSLA read-only objects are moved by the data portal. The protected
    ''' constructor means instances come from GetObject or from a derived class.
    ''' </summary>
    <Serializable()> _
    Public Class OrderLineInfo
        Inherits CalvefenReadOnlyBase(Of OrderLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail

#Region "Fields"

        ''' <summary>
        ''' Each field registers a CSLA managed property for the getter named in its lambda. The
        ''' getters read the stored value through GetProperty, and the fetch routines write it
        ''' through LoadProperty, which skips authorization and rule checks.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Id)
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.TransactionId)
        ''' <summary>
        ''' This value is not read from a column: Child_Fetch copies it from the type passed to
        ''' GetObject, so lines built through GetObject hold either SalesOrder or PurchaseOrder.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(o) o.TransactionType)
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.TransactionNumber)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(o) o.TransactionDate)
        ''' <summary>
        ''' Quantity and its base-unit form are loaded for both order kinds. DueIn is loaded from
        ''' the row only for purchase lines and DueOut only for sales lines, and the other pair is
        ''' set to zero.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.Quantity)
        Private Shared ReadOnly _BaseQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.BaseQuantity)
        Private Shared ReadOnly _DueInProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.DueIn)
        Private Shared ReadOnly _BaseDueInProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.BaseDueIn)
        Private Shared ReadOnly _DueOutProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.DueOut)
        Private Shared ReadOnly _BaseDueOutProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.BaseDueOut)
        Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.UnitPriceExclusive)
        Private Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.ExtendedPrice)
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.Total)
        Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) = RegisterProperty(Of PartyType)(Function(o) o.PartyType)
        Private Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.PartyId)
        Private Shared ReadOnly _CompletedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.Completed)
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.LineNumber)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Description)
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.TaxCode)
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.CreatedBy)
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(o) o.CreatedOn)
        Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(o) o.DeliveryDate)
        Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.DiscountPercentage)
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.DiscountAmount)
        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.LastModifiedBy)
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(o) o.LastModifiedOn)
        Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.UnitPriceInclusive)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.AnalysisCode)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Project)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Reference)
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.SalesRepresentative)
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.Tax)
        Private Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.SourceOrderId)
        Private Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.SourceOrderLineId)
        ''' <summary>
        ''' This field and several later ones are Protected rather than Private, so derived classes
        ''' can pass them to LoadProperty or GetProperty.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.UnitOfMeasure)
        Private Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.PartyCode)
        Private Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.PartyDescription)
        Private Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.TaxCodeCode)
        Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.TaxCodeDescription)
        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.AnalysisCodeCode)
        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.AnalysisCodeDescription)
        Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.SalesRepresentativeCode)
        Private Shared ReadOnly _SalesRepresentativeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.SalesRepresentativeDescription)
        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.ProjectCode)
        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.ProjectDescription)
        Private Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.LocationCode)
        Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.LocationDescription)
        Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.UnitOfMeasureCode)
        Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.UnitOfMeasureDescription)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Notes)
        Protected Shared ReadOnly _TransactionUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.TransactionUsedorComplete)
        Protected Shared ReadOnly _LineUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.LineUsedorComplete)
        Protected Shared ReadOnly _AccountTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.AccountTypeName)
        ''' <summary>
        ''' HasDocument is read from the row for both order kinds, and ObjectType is set to a
        ''' constant that matches the party type.
        ''' </summary>
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.HasDocument)
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.ObjectId)
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(o) o.ObjectType)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Get the LineId
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                ' Holds SalesOrderLineId or PurchaseOrderLineId, depending on which fetch ran.
                ' Through ITransactionLineViewerInfo it is exposed as TransactionLineId.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get the TransactionId
        ''' </summary>
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                ' Holds SalesOrderId or PurchaseOrderId, meaning the header that owns this line.
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Transaction Type
        ''' </summary>
        Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                ' The same stored value is also exposed through IEnquiryDetail as a nullable type
                ' by TransactionType2.
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Transaction Number
        ''' </summary>
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Transaction Date
        ''' </summary>
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Transaction Quantity
        ''' </summary>
        Public ReadOnly Property Quantity() As Decimal
            Get
                ' For sales lines the ordered quantity is negated, so 10 ordered reads as -10. For
                ' purchase lines it is returned as ordered.
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity in base unit of measure
        ''' </summary>
        Public ReadOnly Property BaseQuantity() As Decimal
            Get
                ' Equals Quantity times the row's UnitOfMeasureFactor, rounded to four decimals
                ' with midpoints away from zero. It therefore carries the same sign as Quantity.
                Return GetProperty(_BaseQuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Due In Quantity
        ''' </summary>
        Public ReadOnly Property DueIn() As Decimal
            Get
                ' Outstanding inbound quantity, ordered minus delivered plus returned. It is
                ' filled only for purchase lines and is zero on sales lines.
                Return GetProperty(_DueInProperty)
            End Get
        End Property

        ''' <summary>
        ''' Due in quantity in base unit of measure
        ''' </summary>
        Public ReadOnly Property BaseDueIn() As Decimal
            Get
                ' DueIn scaled by UnitOfMeasureFactor and rounded to four places. It is zero on
                ' sales lines.
                Return GetProperty(_BaseDueInProperty)
            End Get
        End Property

        ''' <summary>
        ''' Due Out Quantity
        ''' </summary>
        Public ReadOnly Property DueOut() As Decimal
            Get
                ' Outstanding outbound quantity, ordered minus delivered plus returned. It is
                ' filled only for sales lines and is zero on purchase lines. Unlike Quantity, it
                ' is not negated.
                Return GetProperty(_DueOutProperty)
            End Get
        End Property

        ''' <summary>
        ''' due out quantity in base unit of measure
        ''' </summary>
        Public ReadOnly Property BaseDueOut() As Decimal
            Get
                ' DueOut scaled by UnitOfMeasureFactor and rounded to four places. It is zero on
                ' purchase lines.
                Return GetProperty(_BaseDueOutProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Transaction UnitPriceExclusive
        ''' </summary>
        Public ReadOnly Property UnitPriceExclusive() As Decimal
            Get
                ' Comes from UnitCharge on sales lines and UnitCost on purchase lines. Unit prices
                ' are never negated, even on sales lines.
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Transaction ExtendedPrice
        ''' </summary>
        Public ReadOnly Property ExtendedPrice() As Decimal
            Get
                ' Comes from Charge on sales lines, negated, or from Cost on purchase lines, kept
                ' positive.
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Transaction Total
        ''' </summary>
        Public ReadOnly Property Total() As Decimal
            Get
                ' The row's Total column, negated on sales lines and positive on purchase lines.
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get the PartyType
        ''' </summary>
        Public ReadOnly Property PartyType() As PartyType
            Get
                ' Customer for sales lines and Supplier for purchase lines. The fetch routines set
                ' it as a constant, not from a column.
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the type of party
        ''' </summary>
        Public ReadOnly Property PartyTypeName() As String
            Get
                ' Computed on each read from the enum name through the ToFriendlyName string
                ' extension, so it has no backing field and always follows PartyType.
                Return PartyType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Get the PartyId
        ''' </summary>
        Public ReadOnly Property PartyId() As Integer
            Get
                ' CustomerId on sales lines and SupplierId on purchase lines.
                ' IEnquiryDetail.ObjectId also returns this value.
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the completed status of the line
        ''' </summary>
        Public ReadOnly Property Completed() As Boolean
            Get
                ' True only when the row's IsLineOutstanding integer is exactly 0. Any other
                ' value, including 1, gives False.
                Return GetProperty(_CompletedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the line number
        ''' </summary>
        Public ReadOnly Property LineNumber() As Integer
            Get
                ' The row's LineNo column. LineNumber2 reads the same backing value for
                ' IEnquiryDetail.
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Description
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                ' The line's Description column, read the same way for both order kinds.
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get TaxCode
        ''' </summary>
        Public ReadOnly Property TaxCode() As Integer
            Get
                ' The TaxCodeId column for both order kinds. TaxCodeCode and TaxCodeDescription
                ' carry the readable form.
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Created By
        ''' </summary>
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Created On
        ''' </summary>
        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get DeliveryDate
        ''' </summary>
        Public ReadOnly Property DeliveryDate() As Date
            Get
                ' The DeliveryDate column for both order kinds, read with GetDateTime.
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get DiscountPercentage
        ''' </summary>
        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                ' The percentage is copied as stored for both order kinds. Only the money amount
                ' in DiscountAmount is negated on sales lines.
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get DiscountAmount
        ''' </summary>
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                ' The Discount column, negated on sales lines. A sales discount of 5 therefore
                ' reads as -5, while a purchase discount of 5 reads as 5.
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Last Modified By
        ''' </summary>
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Last Modified On
        ''' </summary>
        Public ReadOnly Property LastModifiedOn() As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get UnitPriceInclusive
        ''' </summary>
        Public ReadOnly Property UnitPriceInclusive() As Decimal
            Get
                ' Comes from UnitChargeIncl on sales lines and UnitCostIncl on purchase lines.
                ' Like the exclusive price, it is not negated.
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the company-specific analysis code id
        ''' </summary>
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Project
        ''' </summary>
        Public ReadOnly Property Project() As Integer
            Get
                ' The ProjectId column for both order kinds. ProjectCode and ProjectDescription
                ' hold its readable form.
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Reference
        ''' </summary>
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the salesrep id
        ''' </summary>
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                ' Filled only by FetchSalesOrder from SalesRepresentativeId. FetchPurchaseOrder
                ' reads no sales representative columns, so purchase lines keep the registered
                ' default here and in the two text properties that follow.
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get Tax
        ''' </summary>
        Public ReadOnly Property Tax() As Decimal
            Get
                ' The Tax column, negated on sales lines and positive on purchase lines.
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' gets the source order id
        ''' </summary>
        Public ReadOnly Property SourceOrderId() As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the source order line id
        ''' </summary>
        Public ReadOnly Property SourceOrderLineId() As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' gets the transaction type name
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Like PartyTypeName, derived on every read from the stored enum through
                ' ToFriendlyName. It implements ITransactionLineViewerInfo.TransactionTypeName.
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Gets the Unit Of Measure for the transaction
        ''' </summary>
        Public ReadOnly Property UnitOfMeasure() As Integer
            Get
                ' The UnitOfMeasureId column. UnitOfMeasureFactor from the same row is used only
                ' during fetch to compute the base quantities and is not kept.
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the party code
        ''' </summary>
        Public ReadOnly Property PartyCode() As String
            Get
                ' OrderCustomerCode on sales lines and SupplierCode on purchase lines.
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the party description
        ''' </summary>
        Public ReadOnly Property PartyDescription() As String
            Get
                ' OrderCustomerName on sales lines and SupplierName on purchase lines.
                Return GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Tax code code
        ''' </summary>
        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Tax code description
        ''' </summary>
        Public ReadOnly Property TaxCodeDescription() As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the analysis code code
        ''' </summary>
        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the analysis code description
        ''' </summary>
        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the sales rep code
        ''' </summary>
        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                ' Read from SalesRepresentativeCode on sales lines only.
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the sales rep description
        ''' </summary>
        Public ReadOnly Property SalesRepresentativeDescription() As String
            Get
                ' Read from the SalesRepresentativeName column on sales lines only.
                Return GetProperty(_SalesRepresentativeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the project code
        ''' </summary>
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the project description
        ''' </summary>
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the location code of the transaction
        ''' </summary>
        Public ReadOnly Property LocationCode() As String
            Get
                ' The LocationCode column, read the same way for both order kinds.
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' get the location description of the transaction
        ''' </summary>
        Public ReadOnly Property LocationDescription() As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the unit of measure
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the unit of measure
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Free text from the row's Notes column for both order kinds.
        ''' </summary>
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Has the Transaction been completed or used
        ''' </summary>
        Public ReadOnly Property TransactionUsedorComplete() As Boolean
            Get
                Return GetProperty(_TransactionUsedorCompleteProperty)
            End Get
        End Property

        ''' <summary>
        ''' Has the Line been completed or used
        ''' </summary>
        Public ReadOnly Property LineUsedorComplete() As Boolean
            Get
                Return GetProperty(_LineUsedorCompleteProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Account Type Name
        ''' </summary>
        Public ReadOnly Property AccountTypeName() As String
            Get
                ' Comes from SalesLineType on sales lines and PurchaseLineType on purchase lines.
                Return GetProperty(_AccountTypeNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' does the order have a document
        ''' </summary>
        Public ReadOnly Property HasDocument() As Boolean
            Get
                ' Read from the row's HasDocument boolean column for both order kinds.
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' The members from here on are Private and reachable only through IEnquiryDetail. Through
        ''' that interface, SourceOrderId is this line's own TransactionId. It is not the value of
        ''' the public SourceOrderId property.
        ''' </summary>
        Private ReadOnly Property SourceOrderId2() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Through IEnquiryDetail, SourceOrderLineId is this line's own Id, meaning the sales or
        ''' purchase order line id.
        ''' </summary>
        Private ReadOnly Property SourceOrderLineId2() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property LineNumber2() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Widens the stored enum to a nullable value for IEnquiryDetail. The stored value is a
        ''' non-nullable enum, so the result is never Nothing.
        ''' </summary>
        Private ReadOnly Property TransactionType2() As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Same value as the public TransactionId, re-exposed under the IEnquiryDetail member.
        ''' </summary>
        Private ReadOnly Property TransactionId2() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' This type records no alternate transaction, so IEnquiryDetail callers always get Nothing
        ''' here and 0 for the alternate id below.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType() As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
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
        ''' Returns the party id, so the id pairs with ObjectType. For example, a sales line with
        ''' CustomerId 42 yields ObjectType Customer and ObjectId 42.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Customer for sales lines and Supplier for purchase lines, set alongside PartyType in
        ''' each fetch routine.
        ''' </summary>
        Private ReadOnly Property ObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Order lines carry no audit number, so IEnquiryDetail callers always receive an empty
        ''' string.
        ''' </summary>
        Private ReadOnly Property AuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Protected constructor prevents direct object creation
        ''' </summary>
        Protected Sub New()
            'Required by the framework, DO NOT TOUCH
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Create an Order Line
        ''' </summary>
        ''' <param name="edr">Contains the sql data reader</param>
        ''' <param name="salesPurchaseTransactionType">The transaction type being either sales or purchase order</param>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal salesPurchaseTransactionType As TransactionType) As OrderLineInfo
            ' Guards the only public-facing way in, which is Friend and so limited to this
            ' assembly. Any other transaction type, such as an invoice, throws before the reader
            ' is touched. The reader must already be positioned on the row to load, because the
            ' fetch routines read columns of the current row only.
            If (salesPurchaseTransactionType = TransactionType.PurchaseOrder OrElse salesPurchaseTransactionType = TransactionType.SalesOrder) Then
                ' The CSLA data portal creates the instance through the protected constructor and
                ' calls Child_Fetch with these same two arguments as a child fetch.
                Return DataPortal.FetchChild(Of OrderLineInfo)(edr, salesPurchaseTransactionType)
            Else
                Throw New InvalidOperationException("Only sales and purchase order transaction types are allowed")

            End If
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Load A Order Line
        ''' </summary>
        ''' <param name="edr">Contains the sql data reader</param>
        ''' <param name="salesPurchaseTransactionType">The transaction type being either sales or purchase order</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal salesPurchaseTransactionType As TransactionType)
            ' The type is stored before branching, so TransactionType is set whichever fetch runs.
            ' If a type other than the two order types reached this point, neither branch would
            ' run and only the type would be loaded.
            LoadProperty(_TransactionTypeProperty, salesPurchaseTransactionType)
            If salesPurchaseTransactionType = TransactionType.SalesOrder Then
                FetchSalesOrder(edr)
            ElseIf salesPurchaseTransactionType = TransactionType.PurchaseOrder Then
                FetchPurchaseOrder(edr)
            End If

        End Sub

        ''' <summary>
        ''' Loads a sales order line row. Quantity, ExtendedPrice, Total, DiscountAmount and Tax are
        ''' negated, DueOut holds the outstanding amount, and the party is the customer. The order
        ''' of some steps matters, because the base-unit values read the Quantity and DueOut
        ''' getters, which must already be loaded.
        ''' </summary>
        Private Sub FetchSalesOrder(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("SalesOrderLineId"))
                LoadProperty(_AccountTypeNameProperty, .GetString("SalesLineType"))
                ' Negated, so an order of 10 units is stored as -10.
                LoadProperty(_QuantityProperty, -1 * .GetDecimal("QuantityOrdered"))
                ' Uses the Quantity just loaded on the previous line, so it must stay after it.
                ' For example, ordered 10 with a factor of 12 gives -10 * 12 = -120. A product of
                ' -0.00005 rounds away from zero to -0.0001.
                LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
                ' Sales lines never have inbound quantity, so both DueIn values are fixed at zero.
                LoadProperty(_DueInProperty, 0D)
                LoadProperty(_BaseDueInProperty, 0D)
                ' Ordered minus delivered plus returned, kept positive. For example, 10 ordered, 7
                ' delivered and 2 returned gives 10 - 7 + 2 = 5 still to send.
                LoadProperty(_DueOutProperty, (.GetDecimal("QuantityOrdered") - .GetDecimal("QuantityDelivered") + .GetDecimal("QuantityReturned")))
                ' Reads the DueOut loaded just above. With DueOut 5 and a factor of 12, this
                ' stores 60.
                LoadProperty(_BaseDueOutProperty, Math.Round(DueOut * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCharge"))
                LoadProperty(_ExtendedPriceProperty, -1 * .GetDecimal("Charge"))
                LoadProperty(_TotalProperty, -1 * .GetDecimal("Total"))
                ' A line counts as completed only when IsLineOutstanding is 0.
                LoadProperty(_CompletedProperty, .GetInteger("IsLineOutstanding") = 0)
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, -1 * .GetDecimal("Discount"))
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitChargeIncl"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_TaxProperty, -1 * .GetDecimal("Tax"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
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
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))

                ' Transaction
                LoadProperty(_TransactionIdProperty, .GetInteger("SalesOrderId"))
                ' Header fields come from sales order columns, so TransactionId, TransactionNumber
                ' and TransactionDate all describe the owning sales order.
                LoadProperty(_TransactionNumberProperty, .GetString("SalesOrderNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Party Info
                LoadProperty(_PartyTypeProperty, PartyType.Customer)

                'Party
                LoadProperty(_PartyIdProperty, .GetInteger("CustomerId"))
                ' The customer's name and code come from the order's own customer columns,
                ' OrderCustomerName and OrderCustomerCode.
                LoadProperty(_PartyDescriptionProperty, .GetString("OrderCustomerName"))
                LoadProperty(_PartyCodeProperty, .GetString("OrderCustomerCode"))

                ' The audit columns CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn have
                ' the same names and handling in both fetch routines.
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                ' The Reference column is read the same way in both fetch routines.
                LoadProperty(_ReferenceProperty, .GetString("Reference"))

                ' Kept in step with PartyType.Customer, so IEnquiryDetail consumers see ObjectType
                ' Customer paired with the CustomerId returned by ObjectId.
                LoadProperty(_ObjectTypeProperty, ObjectType.Customer)
                ' Read with GetBoolean, so the HasDocument column is expected to hold a bit value.
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

            End With
        End Sub

        ''' <summary>
        ''' Loads a purchase order line row. Unlike the sales routine, quantities and amounts keep
        ''' their stored sign, DueIn holds the outstanding amount, cost columns replace charge
        ''' columns, and the party is the supplier. No sales representative columns are read.
        ''' </summary>
        Private Sub FetchPurchaseOrder(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PurchaseOrderLineId"))
                LoadProperty(_AccountTypeNameProperty, .GetString("PurchaseLineType"))
                ' Stored as ordered, with no negation. An order of 10 units reads as 10.
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrdered"))
                ' Reads Quantity from the previous line. With 10 ordered and a factor of 0.5, this
                ' stores 5.
                LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
                ' Ordered minus delivered plus returned. For example, 10 ordered, 4 received and 1
                ' returned gives 7 still to arrive.
                LoadProperty(_DueInProperty, (.GetDecimal("QuantityOrdered") - .GetDecimal("QuantityDelivered") + .GetDecimal("QuantityReturned")))
                ' Reads the DueIn just loaded, so it must stay after it. With DueIn 7 and a factor
                ' of 0.5, this stores 3.5.
                LoadProperty(_BaseDueInProperty, Math.Round(DueIn * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
                ' Purchase lines have no outbound quantity, so both DueOut values are fixed at
                ' zero.
                LoadProperty(_DueOutProperty, 0D)
                LoadProperty(_BaseDueOutProperty, 0D)
                ' Cost columns fill the same price properties that sales lines fill from charge
                ' columns.
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCost"))
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Cost"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                ' Same completion rule as for sales: completed only when IsLineOutstanding is 0.
                LoadProperty(_CompletedProperty, .GetInteger("IsLineOutstanding") = 0)
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitCostIncl"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                ' Tax, Total, Cost and Discount are taken as stored here, so they have the
                ' opposite sign to the matching sales line values.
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

                ' Transaction
                LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseOrderId"))
                ' Header fields come from purchase order columns: PurchaseOrderId,
                ' PurchaseOrderNumber and TransactionDate.
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Party Info
                LoadProperty(_PartyTypeProperty, PartyType.Supplier)

                ' Party
                LoadProperty(_PartyIdProperty, .GetInteger("SupplierId"))
                ' The supplier's code and name fill the same party properties that the customer's
                ' code and name fill on sales lines.
                LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("SupplierName"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))

                ' Kept in step with PartyType.Supplier, so ObjectId, which returns the SupplierId,
                ' is paired with ObjectType Supplier.
                LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

            End With
        End Sub

#End Region

    End Class

End Namespace
