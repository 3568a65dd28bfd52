' Defines a read-only, serializable CSLA base object for one detail line of a project transaction
' shown in a general-ledger enquiry. Each value has a shared property descriptor paired with a
' read-only property that returns the stored value through GetProperty. Only AccountType and
' TransactionTypeName are computed rather than stored: each turns an enum value into display text.
' The IEnquiryDetail members expose the line to generic enquiry code by mapping its line number,
' header id, account, object type and audit number. Instances are created only through GetObject,
' which hands a data reader to the CSLA child data portal to build and fill a T.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Extensions

Namespace GeneralLedger.Enquiry

	''' <summary>
	''' CSLA business objects must be serializable so the data portal can move or clone them.
	''' </summary>
	<Serializable()>
	Public MustInherit Class ProjectTransactionLineInfo(Of T As ProjectTransactionLineInfo(Of T))
		Inherits CalvefenReadOnlyBase(Of T)
		Implements IEnquiryDetail

		#Region " Business Methods "

#Region " Property Descriptors "

		''' <summary>
		''' The shared descriptors are created once per closed generic type T. The lambda supplies
		''' the property name that GetProperty later uses to find the stored value.
		''' </summary>
		Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.Id)

		''' <summary>
		''' Overrides the base class's Id so that it returns the value held by the managed
		''' descriptor rather than a separate field.
		''' </summary>
		Public Overrides ReadOnly Property Id As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property

		''' <summary>
		''' The id of the transaction header that owns this line. IEnquiryDetail.TransactionId
		''' returns this value, which lets enquiry code open the parent transaction.
		''' </summary>
		Protected Shared ReadOnly _HeaderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.HeaderId)

		Public ReadOnly Property HeaderId As Integer
			Get
				Return GetProperty(_HeaderIdProperty)
			End Get
		End Property

		''' <summary>
		''' The stored enum backs both the interface's nullable TransactionType and the display-only
		''' TransactionTypeName.
		''' </summary>
		Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Function(c As T) c.TransactionType)

		Public ReadOnly Property TransactionType As TransactionType
			Get
				Return GetProperty(_TransactionTypeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.TransactionNumber)

		Public ReadOnly Property TransactionNumber As String
			Get
				Return GetProperty(_TransactionNumberProperty)
			End Get
		End Property

		Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Function(c As T) c.TransactionDate)

		Public ReadOnly Property TransactionDate As DateTime
			Get
				Return GetProperty(_TransactionDateProperty)
			End Get
		End Property

		Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Function(c As T) c.CreatedOn)

		Public ReadOnly Property CreatedOn As DateTime
			Get
				Return GetProperty(_CreatedOnProperty)
			End Get
		End Property

		Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.CreatedBy)

		Public ReadOnly Property CreatedBy As String
			Get
				Return GetProperty(_CreatedByProperty)
			End Get
		End Property

		Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Function(c As T) c.LastModifiedOn)

		Public ReadOnly Property LastModifiedOn As DateTime
			Get
				Return GetProperty(_LastModifiedOnProperty)
			End Get
		End Property

		Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.LastModifiedBy)

		Public ReadOnly Property LastModifiedBy As String
			Get
				Return GetProperty(_LastModifiedByProperty)
			End Get
		End Property

		Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.AuditNo)

		Public ReadOnly Property AuditNo As String
			Get
				Return GetProperty(_AuditNoProperty)
			End Get
		End Property

		''' <summary>
		''' The position of the line within its transaction. IEnquiryDetail.LineNumber returns this
		''' value.
		''' </summary>
		Protected Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.LineNo)

		Public ReadOnly Property LineNo As Integer
			Get
				Return GetProperty(_LineNoProperty)
			End Get
		End Property

		Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.Reference)

		Public ReadOnly Property Reference As String
			Get
				Return GetProperty(_ReferenceProperty)
			End Get
		End Property

		Protected Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) = RegisterProperty(Function(c As T) c.PartyType)

		Public ReadOnly Property PartyType As PartyType
			Get
				Return GetProperty(_PartyTypeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.PartyId)

		Public ReadOnly Property PartyId As Integer
			Get
				Return GetProperty(_PartyIdProperty)
			End Get
		End Property

		Protected Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.PartyCode)

		Public ReadOnly Property PartyCode As String
			Get
				Return GetProperty(_PartyCodeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.PartyDescription)

		Public ReadOnly Property PartyDescription As String
			Get
				Return GetProperty(_PartyDescriptionProperty)
			End Get
		End Property

		''' <summary>
		''' The interface's ObjectId is answered by Account, not by this property, so this value is
		''' reachable only through the class's own member.
		''' </summary>
		Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.ObjectId)

		Public ReadOnly Property ObjectId As Integer
			Get
				Return GetProperty(_ObjectIdProperty)
			End Get
		End Property

		Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Function(c As T) c.ObjectType)

		Public ReadOnly Property ObjectType As ObjectType
			Get
				Return GetProperty(_ObjectTypeProperty)
			End Get
		End Property

		''' <summary>
		''' The AccountType getter below never reads this descriptor. Its text is derived each time
		''' from the sales and purchase line types.
		''' </summary>
		Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.AccountType)

		Public ReadOnly Property AccountType As String
			Get
				' Sales takes precedence: when AccountTypeSales has a value, its enum name is
				' converted to a friendly name. For example, a line with both nullable types set
				' shows the sales type.
				If AccountTypeSales.HasValue Then
					Return AccountTypeSales.ToString.ToFriendlyName
				Else
					' This branch is taken whenever the sales type is Nothing, even if the
					' purchase type is also Nothing.
					Return AccountTypePurchase.ToString.ToFriendlyName
				End If
			End Get
		End Property

		''' <summary>
		''' This type is nullable so that a line can carry either a sales type or a purchase type.
		''' AccountType relies on which of the two has a value.
		''' </summary>
		Protected Shared ReadOnly _AccountTypeSalesProperty As PropertyInfo(Of SalesLineType?) = RegisterProperty(Function(c As T) c.AccountTypeSales)

		Public ReadOnly Property AccountTypeSales As SalesLineType?
			Get
				Return GetProperty(_AccountTypeSalesProperty)
			End Get
		End Property

		Protected Shared ReadOnly _AccountTypePurchaseProperty As PropertyInfo(Of PurchaseLineType?) = RegisterProperty(Function(c As T) c.AccountTypePurchase)

		Public ReadOnly Property AccountTypePurchase As PurchaseLineType?
			Get
				Return GetProperty(_AccountTypePurchaseProperty)
			End Get
		End Property

		''' <summary>
		''' The account key. IEnquiryDetail.ObjectId returns this value, and the code and
		''' description properties that follow hold its display text.
		''' </summary>
		Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.Account)

		Public ReadOnly Property Account As Integer
			Get
				Return GetProperty(_AccountProperty)
			End Get
		End Property

		Protected Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.AccountCode)

		Public ReadOnly Property AccountCode As String
			Get
				Return GetProperty(_AccountCodeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.AccountDescription)

		Public ReadOnly Property AccountDescription As String
			Get
				Return GetProperty(_AccountDescriptionProperty)
			End Get
		End Property

		''' <summary>
		''' The same pattern of an integer key plus code and description is repeated for unit of
		''' measure, analysis code, location and tax code, so screens need no extra lookups.
		''' </summary>
		Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.UnitOfMeasure)

		Public ReadOnly Property UnitOfMeasure As Integer
			Get
				Return GetProperty(_UnitOfMeasureProperty)
			End Get
		End Property

		Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.UnitOfMeasureCode)

		Public ReadOnly Property UnitOfMeasureCode As String
			Get
				Return GetProperty(_UnitOfMeasureCodeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.UnitOfMeasureDescription)

		Public ReadOnly Property UnitOfMeasureDescription As String
			Get
				Return GetProperty(_UnitOfMeasureDescriptionProperty)
			End Get
		End Property

		Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.AnalysisCode)

		Public ReadOnly Property AnalysisCode As Integer
			Get
				Return GetProperty(_AnalysisCodeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.AnalysisCodeCode)

		Public ReadOnly Property AnalysisCodeCode As String
			Get
				Return GetProperty(_AnalysisCodeCodeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.AnalysisCodeDescription)

		Public ReadOnly Property AnalysisCodeDescription As String
			Get
				Return GetProperty(_AnalysisCodeDescriptionProperty)
			End Get
		End Property

		Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.Location)

		Public ReadOnly Property Location As Integer
			Get
				Return GetProperty(_LocationProperty)
			End Get
		End Property

		Protected Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.LocationCode)

		Public ReadOnly Property LocationCode As String
			Get
				Return GetProperty(_LocationCodeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.LocationDescription)

		Public ReadOnly Property LocationDescription As String
			Get
				Return GetProperty(_LocationDescriptionProperty)
			End Get
		End Property

		Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Function(c As T) c.DeliveryDate)

		Public ReadOnly Property DeliveryDate As DateTime
			Get
				Return GetProperty(_DeliveryDateProperty)
			End Get
		End Property

		''' <summary>
		''' The percentage, quantities, prices, tax and total are returned exactly as stored.
		''' Nothing here recomputes Total from the quantity, price or tax.
		''' </summary>
		Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As T) c.DiscountPercentage)

		Public ReadOnly Property DiscountPercentage As Decimal
			Get
				Return GetProperty(_DiscountPercentageProperty)
			End Get
		End Property

		Protected Shared ReadOnly _PricingMethodProperty As PropertyInfo(Of PricingMethod) = RegisterProperty(Function(c As T) c.PricingMethod)

		Public ReadOnly Property PricingMethod As PricingMethod
			Get
				Return GetProperty(_PricingMethodProperty)
			End Get
		End Property

		Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As T) c.TaxCode)

		Public ReadOnly Property TaxCode As Integer
			Get
				Return GetProperty(_TaxCodeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.TaxCodeCode)

		Public ReadOnly Property TaxCodeCode As String
			Get
				Return GetProperty(_TaxCodeCodeProperty)
			End Get
		End Property

		Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.TaxCodeDescription)

		Public ReadOnly Property TaxCodeDescription As String
			Get
				Return GetProperty(_TaxCodeDescriptionProperty)
			End Get
		End Property

		Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.Description)

		Public ReadOnly Property Description As String
			Get
				Return GetProperty(_DescriptionProperty)
			End Get
		End Property

		Protected Shared ReadOnly _QuantityOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As T) c.QuantityOrder)

		Public ReadOnly Property QuantityOrder As Decimal
			Get
				Return GetProperty(_QuantityOrderProperty)
			End Get
		End Property

		Protected Shared ReadOnly _QuantityDeliverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As T) c.QuantityDeliver)

		Public ReadOnly Property QuantityDeliver As Decimal
			Get
				Return GetProperty(_QuantityDeliverProperty)
			End Get
		End Property

		Protected Shared ReadOnly _QuantityInvoiceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As T) c.QuantityInvoice)

		Public ReadOnly Property QuantityInvoice As Decimal
			Get
				Return GetProperty(_QuantityInvoiceProperty)
			End Get
		End Property

		Protected Shared ReadOnly _UnitPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As T) c.UnitPrice)

		Public ReadOnly Property UnitPrice As Decimal
			Get
				Return GetProperty(_UnitPriceProperty)
			End Get
		End Property

		Protected Shared ReadOnly _PriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As T) c.Price)

		Public ReadOnly Property Price As Decimal
			Get
				Return GetProperty(_PriceProperty)
			End Get
		End Property

		Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As T) c.Total)

		Public ReadOnly Property Total As Decimal
			Get
				Return GetProperty(_TotalProperty)
			End Get
		End Property

		Protected Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As T) c.UnitPriceInclusive)

		Public ReadOnly Property UnitPriceInclusive As Decimal
			Get
				Return GetProperty(_UnitPriceInclusiveProperty)
			End Get
		End Property

		Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As T) c.Tax)

		Public ReadOnly Property Tax As Decimal
			Get
				Return GetProperty(_TaxProperty)
			End Get
		End Property

		Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As T) c.Notes)

		Public ReadOnly Property Notes As String
			Get
				Return GetProperty(_NotesProperty)
			End Get
		End Property

		''' <summary>
		''' Computed on each read rather than registered, so it is not stored with the object's
		''' field data.
		''' </summary>
		Public ReadOnly Property TransactionTypeName As String
			Get
				Return TransactionType.ToString.ToFriendlyName
			End Get
		End Property

		''' <summary>
		''' These interface members are Private, so they are reachable only through an
		''' IEnquiryDetail reference and do not add to the class's public surface.
		''' </summary>
		Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
			Get
				Return LineNo
			End Get
		End Property

		''' <summary>
		''' Widens the non-nullable enum to the interface's nullable type, so this member always
		''' returns a value.
		''' </summary>
		Private ReadOnly Property IEnquiryDetail_TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
			Get
				Return TransactionType
			End Get
		End Property

		''' <summary>
		''' The interface's transaction id is the header id, not the line's own Id.
		''' </summary>
		Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
			Get
				Return HeaderId
			End Get
		End Property

		''' <summary>
		''' Nothing assigned to a nullable TransactionType means no value, so callers see no
		''' alternate transaction type.
		''' </summary>
		Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
			Get
				Return Nothing
			End Get
		End Property

		''' <summary>
		''' Nothing converts to 0 for an Integer, so callers receive 0, not null, as the alternate
		''' transaction id.
		''' </summary>
		Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
			Get
				Return Nothing
			End Get
		End Property

		''' <summary>
		''' Maps the interface's ObjectId to the account key, so enquiry navigation from a line goes
		''' to its account.
		''' </summary>
		Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
			Get
				Return Account
			End Get
		End Property

		''' <summary>
		''' Unlike ObjectId, the interface's ObjectType does come from the line's own stored
		''' ObjectType.
		''' </summary>
		Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
			Get
                Return ObjectType
			End Get
		End Property

		''' <summary>
		''' Passes the line's stored audit number through unchanged.
		''' </summary>
		Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
			Get
                Return AuditNo
			End Get
		End Property

        ''' <summary>
        ''' Nothing converts to 0 for an Integer, so this member always reports 0 as the source
        ''' order id.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing

            End Get
        End Property

        ''' <summary>
        ''' Like SourceOrderId, this always reports 0, because Integer cannot hold Nothing.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property
#End Region

#End Region

#Region " Factory Methods "


		''' <summary>
		''' The constructor is not public, so instances are created only by subclasses and the CSLA
		''' data portal, which requires a parameterless constructor.
		''' </summary>
		Protected Sub New()
		End Sub

		''' <summary>
		''' Friend limits this factory to the same assembly, such as a parent list loading its rows.
		''' </summary>
		Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As T
			' FetchChild creates a T marked as a child object and passes the reader on as the
			' fetch argument. The new object is meant to be held by a parent collection rather
			' than loaded on its own.
			Return DataPortal.FetchChild(Of T)(edr)
		End Function

#End Region

	End Class

End Namespace
