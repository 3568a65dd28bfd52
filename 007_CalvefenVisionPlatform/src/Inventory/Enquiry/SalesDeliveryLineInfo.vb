' Holds one read-only line of a sales delivery, sales return, purchase delivery or purchase
' return, filled from the current row of an ExtendedSafeDataReader. Callers use the Friend
' GetObject, which rejects any other transaction type and passes the reader to the CSLA data
' portal. The portal calls Child_Fetch, which records the type and hands off to one of four fetch
' routines. Each routine maps that type's own column names onto the shared registered properties
' and applies its own sign rules, and only the two sales routines compute margin, markup and gross
' margin. The loaded values are exposed as public properties, through ITransactionLineViewerInfo,
' and through private members that implement IEnquiryDetail by forwarding.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.Enquiry
    ''' <summary>
    ''' Serializable lets CSLA serialize instances when they pass through the data portal. The base
    ''' class supplies GetProperty and LoadProperty, which work over the registered PropertyInfo
    ''' fields below.
    ''' </summary>
    <Serializable>
    Public Class SalesDeliveryLineInfo
        Inherits CalvefenReadOnlyBase(Of SalesDeliveryLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail

#Region " Business Methods "

        ''' <summary>
        ''' Each PropertyInfo field registers one property with CSLA, and its getter reads the value
        ''' back through GetProperty. In the shown code, values are written only inside the fetch
        ''' routines, through LoadProperty, so every property is fixed once the fetch returns.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base identity and also serves as
        ''' ITransactionLineViewerInfo.TransactionLineId. It holds the line key from the line-id
        ''' column that the chosen fetch routine reads: SalesDeliveryLineId, SalesReturnLineId,
        ''' PurchaseDeliveryLineId or PurchaseReturnLineId.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Header transaction key. IEnquiryDetail.TransactionId forwards to this value, so both
        ''' interfaces report the same header.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child_Fetch takes this value from its argument, not from the reader, and loads it before
        ''' the type-specific routine runs.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Every routine reads this from the TransactionTypeDate-free TransactionDate column, while
        ''' CreatedOn and LastModifiedOn hold the separate audit timestamps.
        ''' </summary>
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' The sign depends on the transaction type. Sales deliveries and purchase returns negate
        ''' the stored quantity, while sales returns and purchase deliveries keep it as stored.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' The signed Quantity converted by the row's UnitOfMeasureFactor and rounded to four
        ''' places away from zero. Because it is computed from Quantity, it carries the same sign.
        ''' </summary>
        Private Shared ReadOnly _BaseQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseQuantity)
        Public ReadOnly Property BaseQuantity() As Decimal
            Get
                Return GetProperty(_BaseQuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Sales routines read UnitCharge and purchase routines read UnitCost. None of the four
        ''' routines negates it.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceExclusive)
        Public ReadOnly Property UnitPriceExclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property


        ''' <summary>
        ''' Sales lines use Charge, negated on deliveries. Purchase deliveries add BaseLandedCost to
        ''' Cost, and purchase returns take Cost alone, negated.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice() As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Negated on sales deliveries and purchase returns, and loaded as stored on the other two
        ''' types.
        ''' </summary>
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set to Customer by the two sales routines and to Supplier by the two purchase routines.
        ''' PartyId, PartyCode and PartyDescription come from the matching customer or supplier
        ''' columns.
        ''' </summary>
        Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) = RegisterProperty(Of PartyType)(Function(c) c.PartyType)
        Public ReadOnly Property PartyType() As PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on every read from the enum name through the ToFriendlyName extension, so
        ''' nothing is stored or loaded for it.
        ''' </summary>
        Public ReadOnly Property PartyTypeName() As String
            Get
                Return PartyType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' IEnquiryDetail.ObjectId reports this value, paired with an ObjectType of Customer or
        ''' Supplier.
        ''' </summary>
        Private Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyId)
        Public ReadOnly Property PartyId() As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Line position from the LineNo column. IEnquiryDetail.LineNumber forwards here.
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
        ''' Tax code key. Its code and description are loaded separately from their own columns into
        ''' TaxCodeCode and TaxCodeDescription.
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


        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read with GetNullableDateTime. Only the sales delivery and purchase delivery routines
        ''' load it, so on both return types it keeps its unloaded default.
        ''' </summary>
        Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of DateTime?) = RegisterProperty(Of DateTime?)(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate() As DateTime?
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded as stored on every path. Unlike DiscountAmount, it is never negated.
        ''' </summary>
        Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        ''' <summary>
        ''' Follows the same sign rule as Quantity, Total and Tax: negated on sales deliveries and
        ''' purchase returns.
        ''' </summary>
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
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
        ''' Read from UnitChargeIncl for sales lines and UnitCostIncl for purchase lines, always as
        ''' stored.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceInclusive)
        Public ReadOnly Property UnitPriceInclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property


        ''' <summary>
        ''' Analysis code key. AnalysisCodeCode and AnalysisCodeDescription hold its display values,
        ''' read from their own columns in every routine.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded only by the two sales routines. On purchase lines this key, its code and its name
        ''' stay unloaded.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property


        ''' <summary>
        ''' Project key. Its code and description are loaded alongside it in all four routines.
        ''' </summary>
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


        ''' <summary>
        ''' Tax follows the same sign rule as Total.
        ''' </summary>
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' All four types read SourceOrderId and SourceOrderLineId. The order's number and
        ''' reference come from sales-order columns or purchase-order columns, depending on the
        ''' type.
        ''' </summary>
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
        ''' Derived on every read, like PartyTypeName, from the TransactionType set at the start of
        ''' Child_Fetch.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Every routine reads this as a string, and IEnquiryDetail.AuditNo forwards to it.
        ''' </summary>
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

#Region "Child Properties"

        ''' <summary>
        ''' Declared Protected, like several registrations below, so derived classes can reach the
        ''' field. All four routines load it from UnitOfMeasureId.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        ''' <summary>
        ''' Party code and name come from DeliveryCustomerCode and DeliveryCustomerName for sales,
        ''' and from SupplierCode and SupplierName for purchases.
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

        ''' <summary>
        ''' The representative's display text is read from the SalesRepresentativeName column into
        ''' SalesRepresentativeDescription.
        ''' </summary>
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

        ''' <summary>
        ''' Only the sales routines compute this value. The getter returns Nothing unless
        ''' SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup is true, so a caller cannot
        ''' tell a hidden value from one that was never loaded.
        ''' </summary>
        Private Shared ReadOnly _SalesMarginProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.SalesMargin)
        Public ReadOnly Property SalesMargin() As Decimal?
            Get
                If SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup Then
                    Return GetProperty(_SalesMarginProperty)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Guarded by the same permission as SalesMargin. Both permissions are checked on every
        ''' read, not when the line is loaded, so the stored value stays in the object either way.
        ''' </summary>
        Private Shared ReadOnly _SalesMarkupProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.SalesMarkup)
        Public ReadOnly Property SalesMarkup() As Decimal?
            Get
                If SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup Then
                    Return GetProperty(_SalesMarkupProperty)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Checked against its own permission, CanAccessGrossMargin, so the amount can be visible
        ''' while margin and markup stay hidden, or the reverse.
        ''' </summary>
        Protected Shared ReadOnly _GrossMarginProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.GrossMargin)
        Public ReadOnly Property GrossMargin() As Decimal?
            Get
                If SalesTransactionExtendedSecurity.CanAccessGrossMargin Then
                    Return GetProperty(_GrossMarginProperty)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Location code and description are loaded as stored in every routine.
        ''' </summary>
        Private Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)
        Public ReadOnly Property LocationCode() As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
        Public ReadOnly Property LocationDescription() As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property
#End Region

#End Region

#Region " ITransactionLineViewerInfo "

        ''' <summary>
        ''' Private, so callers see it only through IEnquiryDetail.ObjectType. Each routine sets it
        ''' to Customer or Supplier, matching the PartyType it loads.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        Private ReadOnly Property ObjectType() As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the line-type column: SalesLineType for sales lines and PurchaseLineType for
        ''' purchase lines.
        ''' </summary>
        Protected Shared ReadOnly _AccountTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypeName)
        ReadOnly Property AccountTypeName() As String
            Get
                Return GetProperty(_AccountTypeNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the HasDocument column in every routine.
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

#End Region

#Region " IEnquiryDetail "

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)

        ''' <summary>
        ''' These private members implement IEnquiryDetail explicitly by forwarding to the public
        ''' properties, so the interface reads the same stored values as the class.
        ''' </summary>
        Private ReadOnly Property LineNumber1() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Me.LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType to the interface's Nullable form, so the result
        ''' always has a value here.
        ''' </summary>
        Private ReadOnly Property TransactionType1() As System.Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return CType(Me.TransactionType, Global.System.Nullable(Of TransactionType))
            End Get
        End Property

        Private ReadOnly Property TransactionId1() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' These lines have no alternate transaction, so the type is always Nothing.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType() As System.Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing converts to 0 for an Integer, so this always reports 0.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Reports PartyId, the customer or supplier key, rather than a separately stored value.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.PartyId
            End Get
        End Property

        Private ReadOnly Property ObjectType1() As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Me.ObjectType
            End Get
        End Property

        Private ReadOnly Property AuditNo1() As String Implements IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        Private ReadOnly Property SourceOrderId1() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Me.SourceOrderId
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId1() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Me.SourceOrderLineId
            End Get
        End Property

        ''' <summary>
        ''' Loaded from SalesOrderNumber for sales types and from PurchaseOrderNumber for purchase
        ''' types.
        ''' </summary>
        Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderNumber)
        ReadOnly Property SourceOrderNumber() As String
            Get
                Return GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from SalesOrderReference or PurchaseOrderReference, following the same split as
        ''' SourceOrderNumber.
        ''' </summary>
        Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderReference)
        Public ReadOnly Property SourceOrderReference() As String
            Get
                Return GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Protected, so outside code must go through GetObject. The data portal creates the
        ''' instance itself.
        ''' </summary>
        Protected Sub New()
            ' require use of factory method
        End Sub

        ''' <summary>
        ''' Expects edr to be positioned on a row whose columns match salesDeliveryTransactionType.
        ''' The type check runs before the portal call, so an unsupported type fails with
        ''' InvalidOperationException and no half-loaded line is created.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, salesDeliveryTransactionType As TransactionType) As SalesDeliveryLineInfo
            Select Case salesDeliveryTransactionType
                ' The four allowed types fall through this empty Case, and any other type reaches
                ' Case Else.
                Case TransactionType.SalesDelivery, TransactionType.SalesReturn, TransactionType.PurchaseDelivery, TransactionType.PurchaseReturn
                Case Else
                    Throw New InvalidOperationException("Only sales and purchase delivery and return types are allowed")
            End Select
            ' FetchChild creates the object and invokes Child_Fetch with these same two arguments,
            ' matched by their types.
            Return DataPortal.FetchChild(Of SalesDeliveryLineInfo)(edr, salesDeliveryTransactionType)
        End Function

#End Region

#Region " Data Access - Fetch "

        ''' <summary>
        ''' The type is stored before the routine runs, so TransactionTypeName works regardless of
        ''' which routine follows. Each Case reads a different set of column names, so the reader
        ''' must come from a query for that same type, or the named columns will not be found.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, salesDeliveryTransactionType As TransactionType)
            Me.LoadProperty(_TransactionTypeProperty, salesDeliveryTransactionType)
            Select Case salesDeliveryTransactionType
                Case TransactionType.SalesDelivery
                    FetchSalesDelivery(edr)
                Case TransactionType.SalesReturn
                    FetchSalesReturn(edr)
                Case TransactionType.PurchaseDelivery
                    FetchPurchaseDelivery(edr)
                Case TransactionType.PurchaseReturn
                    FetchPurchaseReturn(edr)
            End Select
        End Sub

        Private Sub FetchSalesDelivery(edr As ExtendedSafeDataReader)

            ' Line key from SalesDeliveryLineId. The header key and number are loaded later, from
            ' SalesDeliveryId and SalesDeliveryNumber.
            LoadProperty(_IdProperty, edr.GetInteger("SalesDeliveryLineId"))

            LoadProperty(_AccountTypeNameProperty, edr.GetString("SalesLineType"))

            ' Quantity must be loaded before the next line, which reads it back through the
            ' Quantity property to compute BaseQuantity. Example: QuantityDeliver 3 with a factor
            ' of 0.333333 gives Quantity -3, and BaseQuantity -0.999999, which rounds away from
            ' zero to -1.0000.
            LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityDeliver") * -1)
            LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * edr.GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
            LoadProperty(_UnitPriceExclusiveProperty, edr.GetDecimal("UnitCharge"))
            ' On this path Charge, Total, Discount and Tax are negated like the quantity.
            ' UnitCharge and UnitChargeIncl stay as stored.
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Charge") * -1)
            LoadProperty(_TotalProperty, edr.GetDecimal("Total") * -1)
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount") * -1)
            LoadProperty(_UnitPriceInclusiveProperty, edr.GetDecimal("UnitChargeIncl"))
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax") * -1)

            ' Sales lines carry a representative key. The purchase routines never read these
            ' columns.
            LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))

            'Child Properties
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))

            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            LoadProperty(_SalesRepresentativeDescriptionProperty, edr.GetString("SalesRepresentativeName"))

            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, edr.GetString("LocationDescription"))
            ' Source order number and reference come from the sales-order columns.
            LoadProperty(_SourceOrderNumberProperty, edr.GetString("SalesOrderNumber"))
            LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SalesOrderReference"))

            ' The margin figures use the raw column values, not the negated properties loaded
            ' above. So on a delivery, charge, discount and quantity are read again with their
            ' stored signs.
            Dim sale As Decimal = edr.GetDecimal("Charge")
            Dim discount As Decimal = edr.GetDecimal("Discount")
            Dim unitCost As Decimal = edr.GetDecimal("UnitCost")
            Dim qty As Decimal = edr.GetDecimal("QuantityDeliver")
            ' Cost is unit cost times delivered quantity, rounded to the decimal places that
            ' CurrencyDetailInfo.GetObject(1) reports. Example: UnitCost 12.5 and QuantityDeliver
            ' 10 give a cost of 125.
            Dim cost As Decimal = Math.Round(unitCost * qty, CurrencyDetailInfo.GetObject(1).Decimals)

            ' A zero charge would cause a division by zero, so the margin is stored as 0 instead.
            If sale = Decimal.Zero Then
                LoadProperty(_SalesMarginProperty, Decimal.Zero)
            Else
                ' Margin is profit over charge, as a percentage rounded to two places away from
                ' zero. Example: Charge 200, Discount 20 and cost 125 give (200 - 20 - 125) / 200
                ' * 100 = 27.5.
                LoadProperty(_SalesMarginProperty, Math.Round((((sale - discount) - cost) / sale) * 100, 2, MidpointRounding.AwayFromZero))
            End If

            ' A zero cost would cause a division by zero, so the markup is fixed at 100 instead.
            If cost = Decimal.Zero Then
                LoadProperty(_SalesMarkupProperty, 100D)
            Else
                ' Markup is profit over cost. With the same figures, 55 / 125 * 100 = 44, and the
                ' gross margin loaded next is the unrounded amount 55.
                LoadProperty(_SalesMarkupProperty, Math.Round(((((sale - discount) - cost) / cost) * 100), 2, MidpointRounding.AwayFromZero))
            End If

            'Gross Margin
            LoadProperty(_GrossMarginProperty, sale - discount - cost)
            '===== INTERFACE ==============

            LoadProperty(_TransactionIdProperty, edr.GetInteger("SalesDeliveryId"))
            ' Header number and date come from this row, so every line of one delivery repeats
            ' them.
            LoadProperty(_TransactionNumberProperty, edr.GetString("SalesDeliveryNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))

            'Account
            LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Customer)
            ' The party is the delivery customer: CustomerId plus the DeliveryCustomerName and
            ' DeliveryCustomerCode columns.
            LoadProperty(_PartyIdProperty, edr.GetInteger("CustomerId"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("DeliveryCustomerName"))
            LoadProperty(_PartyCodeProperty, edr.GetString("DeliveryCustomerCode"))

            ' Audit fields are copied as stored, in the same way in all four routines.
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            ' Customer matches the PartyType above, so IEnquiryDetail's ObjectType and ObjectId
            ' (PartyId) describe the same customer.
            LoadProperty(_ObjectTypeProperty, ObjectType.Customer)
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

        End Sub

        Private Sub FetchSalesReturn(edr As ExtendedSafeDataReader)

            ' Sales return line key. Unlike the delivery routine, this one reads no DeliveryDate.
            LoadProperty(_IdProperty, edr.GetInteger("SalesReturnLineId"))

            LoadProperty(_AccountTypeNameProperty, edr.GetString("SalesLineType"))

            ' The returned quantity and the money columns below keep their stored signs on this
            ' path. BaseQuantity follows the same rule because it is computed from Quantity.
            LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityReturn"))
            LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * edr.GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
            LoadProperty(_UnitPriceExclusiveProperty, edr.GetDecimal("UnitCharge"))
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Charge"))
            LoadProperty(_TotalProperty, edr.GetDecimal("Total"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            LoadProperty(_UnitPriceInclusiveProperty, edr.GetDecimal("UnitChargeIncl"))
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))

            LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))

            'Child Properties
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))

            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            LoadProperty(_SalesRepresentativeDescriptionProperty, edr.GetString("SalesRepresentativeName"))

            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, edr.GetString("LocationDescription"))
            LoadProperty(_SourceOrderNumberProperty, edr.GetString("SalesOrderNumber"))
            LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SalesOrderReference"))

            ' As in the delivery routine, the margin figures read raw columns, here using
            ' QuantityReturn for the quantity.
            Dim sale As Decimal = edr.GetDecimal("Charge")
            Dim discount As Decimal = edr.GetDecimal("Discount")
            Dim unitCost As Decimal = edr.GetDecimal("UnitCost")
            Dim qty As Decimal = edr.GetDecimal("QuantityReturn")
            Dim cost As Decimal = Math.Round(unitCost * qty, CurrencyDetailInfo.GetObject(1).Decimals)
            ' signage reverses margin, markup and gross margin on returns, whose other figures are
            ' loaded unnegated.
            Dim signage As Decimal = -1

            ' The fallbacks for zero charge and zero cost, 0 and 100, are stored without signage.
            ' Example with Charge 200, Discount 20 and cost 125: margin 27.5 becomes -27.5, markup
            ' 44 becomes -44, and gross margin becomes -55.
            If sale = Decimal.Zero Then
                LoadProperty(_SalesMarginProperty, Decimal.Zero)
            Else
                LoadProperty(_SalesMarginProperty, signage * Math.Round(((sale - discount - cost) / sale) * 100, 2, MidpointRounding.AwayFromZero))
            End If

            If cost = Decimal.Zero Then
                LoadProperty(_SalesMarkupProperty, 100D)
            Else
                LoadProperty(_SalesMarkupProperty, signage * Math.Round(((sale - discount - cost) / cost) * 100, 2, MidpointRounding.AwayFromZero))
            End If

            'Gross Margin
            LoadProperty(_GrossMarginProperty, signage * (sale - discount - cost))

            '===== INTERFACE ==============
            LoadProperty(_TransactionIdProperty, edr.GetInteger("SalesReturnId"))
            ' Header key and number come from SalesReturnId and SalesReturnNumber.
            LoadProperty(_TransactionNumberProperty, edr.GetString("SalesReturnNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))

            'Account
            LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Customer)
            ' Party mapping is the same as for deliveries, using the delivery customer columns.
            LoadProperty(_PartyIdProperty, edr.GetInteger("CustomerId"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("DeliveryCustomerName"))
            LoadProperty(_PartyCodeProperty, edr.GetString("DeliveryCustomerCode"))

            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            ' Customer, matching the PartyType loaded above.
            LoadProperty(_ObjectTypeProperty, ObjectType.Customer)
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

        End Sub


        Private Sub FetchPurchaseDelivery(edr As ExtendedSafeDataReader)
            ' Purchase delivery: this routine computes no margin, markup or gross margin and reads
            ' no sales-representative columns, so those properties stay unloaded.
            LoadProperty(_IdProperty, edr.GetInteger("PurchaseDeliveryLineId"))

            LoadProperty(_AccountTypeNameProperty, edr.GetString("PurchaseLineType"))

            ' Quantity, total, discount and tax keep their stored signs here.
            LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityDeliver"))
            LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * edr.GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
            ' Purchase lines are priced from UnitCost and UnitCostIncl rather than the charge
            ' columns used for sales.
            LoadProperty(_UnitPriceExclusiveProperty, edr.GetDecimal("UnitCost"))
            ' Extended price adds BaseLandedCost to Cost. Example: Cost 500 and BaseLandedCost 40
            ' give 540.
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost") + edr.GetDecimal("BaseLandedCost"))
            LoadProperty(_TotalProperty, edr.GetDecimal("Total"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            LoadProperty(_UnitPriceInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))

            LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))


            'Child Properties
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))

            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, edr.GetString("LocationDescription"))
            ' Source order number and reference come from the purchase-order columns.
            LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
            LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))


            '===== INTERFACE ==============
            LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseDeliveryId"))
            ' Header key and number come from PurchaseDeliveryId and PurchaseDeliveryNumber.
            LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseDeliveryNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))

            'Account
            LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Supplier)
            ' The party is the supplier: SupplierId, SupplierCode and SupplierName.
            LoadProperty(_PartyIdProperty, edr.GetInteger("SupplierId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))

            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            ' Supplier, matching the PartyType loaded above.
            LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

        End Sub

        ''' <summary>
        ''' Loads a purchase return line. Quantity, cost, total, discount and tax are negated as
        ''' outgoing stock, and no margin figures are computed.
        ''' </summary>
        Private Sub FetchPurchaseReturn(edr As ExtendedSafeDataReader)
            ' Line key from PurchaseReturnLineId.
            LoadProperty(_IdProperty, edr.GetInteger("PurchaseReturnLineId"))

            LoadProperty(_AccountTypeNameProperty, edr.GetString("PurchaseLineType"))

            ' A purchase return sends stock back out, so quantity, cost, total, discount and tax are
            ' negated here. A purchase delivery keeps the stored signs.
            LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityReturn") * -1)
            ' Base quantity is computed from the negated Quantity loaded just above, so it is
            ' negative as well.
            LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * edr.GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
            LoadProperty(_UnitPriceExclusiveProperty, edr.GetDecimal("UnitCost"))
            ' Only Cost is used here. BaseLandedCost is not added, as it is for purchase
            ' deliveries.
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost") * -1)
            LoadProperty(_TotalProperty, edr.GetDecimal("Total") * -1)
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount") * -1)
            ' Unit costs stay as stored, as in the purchase delivery routine.
            LoadProperty(_UnitPriceInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax") * -1)

            LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))


            'Child Properties
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))

            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, edr.GetString("LocationDescription"))
            LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
            LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))

            '===== INTERFACE ==============
            LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseReturnId"))
            ' Header key and number come from PurchaseReturnId and PurchaseReturnNumber.
            LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseReturnNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))

            'Account
            LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Supplier)
            ' The party is the supplier, read from the same columns as for purchase deliveries.
            LoadProperty(_PartyIdProperty, edr.GetInteger("SupplierId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))

            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            ' Supplier, matching the PartyType loaded above.
            LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

        End Sub

#End Region

    End Class

End Namespace
