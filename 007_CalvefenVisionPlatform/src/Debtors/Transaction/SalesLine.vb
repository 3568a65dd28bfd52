' Serves as the base for sales document lines: a CSLA child business object that keeps its state
' in registered managed properties and works out base quantities, discounts and totals each time
' they are read rather than storing them. Setters round quantities and costs to four places,
' percentages to two, and line charges to the decimal places of the order customer's currency
' before passing the value to SetProperty. Header context such as customer, base currency, price
' entry mode and dates is not stored on the line. It is read on demand by casting Parent to
' ISalesTransactionLineList and asking its RootParent, so currency-rounded members need the line
' to sit in such a list. Concrete subclasses supply Quantity and may override the unit-of-measure
' factor, customer details and several defaults.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common.Transaction

Namespace Debtors.Transaction
<Serializable()>
Partial Public MustInherit Class SalesLine(Of T As SalesLine(Of T))
    Inherits CalvefenGeneralBusinessBase(Of T)
    Implements ISalesTransactionLine, IICTransactionLine, ITaxTransactionLine, IExtendedProperty, ICloneAsNew, IMaterialsLine

#Region "Properties"

#Region "General Field Properties"

    ''' <summary>
    ''' Each Shared PropertyInfo is the key CSLA uses to store and find one managed value, and
    ''' RegisterProperty takes the property name from the lambda. The fields are Protected so
    ''' subclasses can pass them to GetProperty, SetProperty and LoadProperty.
    ''' </summary>
    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
    ''' <summary>
    ''' Id overrides the base member with no setter, so only code holding _IdProperty can change the
    ''' stored value.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer Implements ISalesTransactionLine.Id
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    ''' <summary>
    ''' This private explicit implementation makes IExtendedProperty callers see the line's own Id
    ''' as ParentID.
    ''' </summary>
    Private ReadOnly Property IExtendedProperty_ParentID As Integer Implements IExtendedProperty.ParentID
        Get
            Return Id
        End Get
    End Property

    ''' <summary>
    ''' The value is a one-based position computed on each read, not stored: the line at index 0
    ''' reports 1 and the line at index 4 reports 5. Removing or reordering lines renumbers every
    ''' later line.
    ''' </summary>
    Public ReadOnly Property LineNo As Integer Implements ISalesTransactionLine.LineNo
        Get
            ' A detached line reports Integer.MaxValue, which sorts after any real position.
            If Parent Is Nothing Then Return Integer.MaxValue
            ' Parent must implement the non-generic IList or CType throws. If IndexOf does not
            ' find the line it returns -1, so LineNo becomes 0.
            Return CType(Parent, IList).IndexOf(Me) + 1
        End Get
    End Property

    Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Enumerations.SalesLineType) = RegisterProperty(Of Enumerations.SalesLineType)(Function(p) p.AccountType)
    Public Property AccountType As Enumerations.SalesLineType Implements ISalesTransactionLine.AccountType
        Get
            Return GetProperty(_AccountTypeProperty)
        End Get
        Set(ByVal value As Enumerations.SalesLineType)
            SetProperty(_AccountTypeProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Account)
    ''' <summary>
    ''' Account is Overridable so subclasses can react when the account changes. The base version
    ''' stores the value as given.
    ''' </summary>
    Public Overridable Property Account As Integer Implements ISalesTransactionLine.Account
        Get
            Return GetProperty(_AccountProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_AccountProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _Account2Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Account2)
    Public Property Account2 As Integer Implements ISalesTransactionLine.Account2
        Get
            Return GetProperty(_Account2Property)
        End Get
        Set(ByVal value As Integer)
            ' An unchanged value returns early, so SetProperty is skipped entirely for a
            ' same-value assignment.
            If value = Account2 Then Return
            SetProperty(_Account2Property, value)
        End Set
    End Property

    Protected Shared ReadOnly _AssemblyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Assembly)
    Public Property Assembly As Integer Implements ISalesTransactionLine.Assembly
        Get
            Return GetProperty(_AssemblyProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_AssemblyProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
    Public Property Description As String Implements ISalesTransactionLine.Description
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default is an empty string. Subclasses that can build a longer description override it.
    ''' </summary>
    Public Overridable ReadOnly Property ExtendedDescription As String Implements ISalesTransactionLine.ExtendedDescription
        Get
            Return String.Empty
        End Get
    End Property

    Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project)
    Public Overridable Property Project As Integer Implements ISalesTransactionLine.Project
        Get
            Return GetProperty(_ProjectProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ProjectProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
    Public Property AnalysisCode As Integer Implements ISalesTransactionLine.AnalysisCode
        Get
            Return GetProperty(_AnalysisCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_AnalysisCodeProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SalesRepresentative)
    Public Property SalesRepresentative As Integer Implements ISalesTransactionLine.SalesRepresentative
        Get
            Return GetProperty(_SalesRepresentativeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SalesRepresentativeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each concrete line decides what its working quantity is. BaseQuantity and, through it, Cost
    ''' both scale this value.
    ''' </summary>
    Public MustOverride Property Quantity As Decimal Implements ISalesTransactionLine.Quantity

    ''' <summary>
    ''' This factor converts the entered unit of measure to the base unit. With the default of 1,
    ''' every Base quantity equals its entered quantity after rounding. A subclass returning 12
    ''' would turn a Quantity of 2.5 into a BaseQuantity of 30.0000.
    ''' </summary>
    Public Overridable ReadOnly Property UnitOfMeasureFactor As Decimal Implements ISalesTransactionLine.UnitOfMeasureFactor
        Get
            Return Decimal.One
        End Get
    End Property

    Public ReadOnly Property BaseQuantity As Decimal Implements ISalesTransactionLine.BaseQuantity
        Get
            ' The result is rounded to four places with AwayFromZero, the same precision the
            ' quantity setters keep. 0.33335 × 1 gives 0.3334, and -0.33335 gives -0.3334 rather
            ' than rounding toward zero.
            Return Decimal.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    ''' <summary>
    ''' The Base quantities from here on repeat the same multiply-then-round-to-four rule for each
    ''' entered quantity, so overriding UnitOfMeasureFactor moves all of them together.
    ''' </summary>
    Public ReadOnly Property BaseQuantityOrder As Decimal Implements ISalesTransactionLine.BaseQuantityOrder
        Get
            Return Decimal.Round(QuantityOrder * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property BaseQuantityDeliver As Decimal Implements ISalesTransactionLine.BaseQuantityDeliver
        Get
            Return Decimal.Round(QuantityDeliver * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property BaseQuantityInvoice As Decimal Implements ISalesTransactionLine.BaseQuantityInvoice
        Get
            Return Decimal.Round(QuantityInvoice * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property BaseQuantityReturn As Decimal Implements ISalesTransactionLine.BaseQuantityReturn
        Get
            Return Decimal.Round(QuantityReturn * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property BaseQuantityCredit As Decimal Implements ISalesTransactionLine.BaseQuantityCredit
        Get
            Return Decimal.Round(QuantityCredit * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property BaseQuantityBackOrder As Decimal Implements ISalesTransactionLine.BaseQuantityBackOrder
        Get
            Return Decimal.Round(QuantityBackOrder * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Protected Shared ReadOnly _QuantityOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityOrder)
    Public Property QuantityOrder As Decimal Implements ISalesTransactionLine.QuantityOrder
        Get
            Return GetProperty(_QuantityOrderProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Every editable quantity setter rounds to four decimals before storing, so 1.23455 is
            ' kept as 1.2346. A later read never returns more precision than was stored.
            value = Decimal.Round(value, 4, MidpointRounding.AwayFromZero)
            SetProperty(_QuantityOrderProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _QuantityDeliverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityDeliver)
    Public Property QuantityDeliver As Decimal Implements ISalesTransactionLine.QuantityDeliver
        Get
            Return GetProperty(_QuantityDeliverProperty)
        End Get
        Set(ByVal value As Decimal)
            value = Decimal.Round(value, 4, MidpointRounding.AwayFromZero)
            SetProperty(_QuantityDeliverProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _QuantityInvoiceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityInvoice)
    Public Property QuantityInvoice As Decimal Implements ISalesTransactionLine.QuantityInvoice
        Get
            Return GetProperty(_QuantityInvoiceProperty)
        End Get
        Set(ByVal value As Decimal)
            value = Decimal.Round(value, 4, MidpointRounding.AwayFromZero)
            SetProperty(_QuantityInvoiceProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _QuantityBackOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityBackOrder)
    Public Property QuantityBackOrder As Decimal Implements ISalesTransactionLine.QuantityBackOrder
        Get
            Return GetProperty(_QuantityBackOrderProperty)
        End Get
        Set(ByVal value As Decimal)
            value = Decimal.Round(value, 4, MidpointRounding.AwayFromZero)
            SetProperty(_QuantityBackOrderProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _QuantityReturnProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityReturn)
    Public Property QuantityReturn As Decimal Implements ISalesTransactionLine.QuantityReturn
        Get
            Return GetProperty(_QuantityReturnProperty)
        End Get
        Set(ByVal value As Decimal)
            value = Decimal.Round(value, 4, MidpointRounding.AwayFromZero)
            SetProperty(_QuantityReturnProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _QuantityCreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityCredit)
    Public Property QuantityCredit As Decimal Implements ISalesTransactionLine.QuantityCredit
        Get
            Return GetProperty(_QuantityCreditProperty)
        End Get
        Set(ByVal value As Decimal)
            value = Decimal.Round(value, 4, MidpointRounding.AwayFromZero)
            SetProperty(_QuantityCreditProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' QuantityOrdered through QuantityCredited are read-only registered values. This class only
    ''' reads them, unlike the settable QuantityOrder to QuantityCredit above, and the Net and
    ''' BackOrdered figures further down are built from them.
    ''' </summary>
    Protected Shared ReadOnly _QuantityOrderedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityOrdered)
    Public ReadOnly Property QuantityOrdered As Decimal Implements ISalesTransactionLine.QuantityOrdered
        Get
            Return GetProperty(_QuantityOrderedProperty)
        End Get
    End Property

    Protected Shared ReadOnly _QuantityPackedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityPacked)
    Public ReadOnly Property QuantityPacked As Decimal Implements ISalesTransactionLine.QuantityPacked
        Get
            Return GetProperty(_QuantityPackedProperty)
        End Get
    End Property

    Protected Shared ReadOnly _QuantityPickingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityPicking)
    Public ReadOnly Property QuantityPicking As Decimal Implements ISalesTransactionLine.QuantityPicking
        Get
            Return GetProperty(_QuantityPickingProperty)
        End Get
    End Property

    Protected Shared ReadOnly _QuantityDeliveredProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityDelivered)
    Public ReadOnly Property QuantityDelivered As Decimal Implements ISalesTransactionLine.QuantityDelivered
        Get
            Return GetProperty(_QuantityDeliveredProperty)
        End Get
    End Property

    Protected Shared ReadOnly _QuantityInvoicedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityInvoiced)
    Public ReadOnly Property QuantityInvoiced As Decimal Implements ISalesTransactionLine.QuantityInvoiced
        Get
            Return GetProperty(_QuantityInvoicedProperty)
        End Get
    End Property

    Protected Shared ReadOnly _QuantityReturnedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityReturned)
    Public ReadOnly Property QuantityReturned As Decimal Implements ISalesTransactionLine.QuantityReturned
        Get
            Return GetProperty(_QuantityReturnedProperty)
        End Get
    End Property

    Protected Shared ReadOnly _QuantityCreditedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityCredited)
    Public ReadOnly Property QuantityCredited As Decimal Implements ISalesTransactionLine.QuantityCredited
        Get
            Return GetProperty(_QuantityCreditedProperty)
        End Get
    End Property

    Protected Shared ReadOnly _QuantityAllocateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityAllocate)
    ''' <summary>
    ''' QuantityAllocate is the settable, four-place-rounded value. QuantityAllocated below is its
    ''' read-only counterpart.
    ''' </summary>
    Public Property QuantityAllocate As Decimal Implements ISalesTransactionLine.QuantityAllocate
        Get
            Return GetProperty(_QuantityAllocateProperty)
        End Get
        Set(ByVal value As Decimal)
            value = Decimal.Round(value, 4, MidpointRounding.AwayFromZero)
            SetProperty(_QuantityAllocateProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _QuantityAllocatedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.QuantityAllocated)
    Public ReadOnly Property QuantityAllocated As Decimal Implements ISalesTransactionLine.QuantityAllocated
        Get
            Return GetProperty(_QuantityAllocatedProperty)
        End Get
    End Property

    ''' <summary>
    ''' This property is not part of ISalesTransactionLine. It applies the same factor-and-round
    ''' rule as the interface Base quantities.
    ''' </summary>
    Public ReadOnly Property BaseQuantityAllocated As Decimal
        Get
            Return Decimal.Round(QuantityAllocated * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Protected Shared ReadOnly _BaseQuantityManufactureProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.BaseQuantityManufacture)
    ''' <summary>
    ''' The setter is Friend, so only code in the same assembly can assign this value.
    ''' </summary>
    Public Property BaseQuantityManufacture As Decimal Implements ISalesTransactionLine.BaseQuantityManufacture
        Get
            Return GetProperty(_BaseQuantityManufactureProperty)
        End Get
        Friend Set(ByVal value As Decimal)
            ' LoadProperty stores the value without running business rules, authorization checks
            ' or change notification, and without marking the object dirty, unlike the SetProperty
            ' calls elsewhere.
            LoadProperty(_BaseQuantityManufactureProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _ReserveDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(p) p.ReserveDate)
    ''' <summary>
    ''' ReserveDate is nullable, so Nothing is a valid stored value meaning no reservation date.
    ''' DeliveryDate below is a plain Date and cannot be empty.
    ''' </summary>
    Public Property ReserveDate As Date? Implements ISalesTransactionLine.ReserveDate
        Get
            Return GetProperty(_ReserveDateProperty)
        End Get
        Set(ByVal value As Date?)
            SetProperty(_ReserveDateProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _BaseUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.BaseUnitCost)
    Public Property BaseUnitCost As Decimal Implements ISalesTransactionLine.BaseUnitCost
        Get
            Return GetProperty(_BaseUnitCostProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Costs keep the same four-place precision as quantities: 2.00005 is stored as 2.0001.
            value = Decimal.Round(value, 4, MidpointRounding.AwayFromZero)
            SetProperty(_BaseUnitCostProperty, value)
        End Set
    End Property

    Public ReadOnly Property Cost As Decimal Implements ISalesTransactionLine.Cost
        Get
            ' The result is rounded to the customer currency's decimal places, so it needs
            ' CustomerDetails. On a detached line CustomerDetails is Nothing and reading Group
            ' throws. With BaseQuantity 3 and a unit cost of 1.3333 in a two-decimal currency,
            ' 3.9999 becomes 4.00.
            Return Decimal.Round(BaseQuantity * UnitCost, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

#End Region

#Region "Charge/Discount/Tax Properties"

    Protected Shared ReadOnly _UnitChargeExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitChargeExclusive)
    ''' <summary>
    ''' Unit charges are stored exactly as assigned, with no rounding, unlike ChargeExclusive and
    ''' ChargeInclusive, which round to currency decimals.
    ''' </summary>
    Public Property UnitChargeExclusive As Decimal Implements ISalesTransactionLine.UnitChargeExclusive
        Get
            Return GetProperty(_UnitChargeExclusiveProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_UnitChargeExclusiveProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _UnitChargeInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitChargeInclusive)
    Public Property UnitChargeInclusive As Decimal Implements ISalesTransactionLine.UnitChargeInclusive
        Get
            Return GetProperty(_UnitChargeInclusiveProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_UnitChargeInclusiveProperty, value)
        End Set
    End Property

    Public ReadOnly Property UnitChargeExclusiveWithDiscount As Decimal
        Get
            Dim lValue As Decimal
            ' The percentage is applied straight to the unit price. A price of 100 with
            ' DiscountPercentage 12.5 gives 100 - 12.5 = 87.5, returned as 87.5000.
            lValue = UnitChargeExclusive - (UnitChargeExclusive * DiscountPercentage / 100D)
            Return Decimal.Round(lValue, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property UnitChargeInclusiveWithDiscount As Decimal
        Get
            Dim lValue As Decimal
            ' The same rule applies to the tax-inclusive unit price, so both discounted unit
            ' prices share one percentage.
            lValue = UnitChargeInclusive - (UnitChargeInclusive * DiscountPercentage / 100D)
            Return Decimal.Round(lValue, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    ''' <summary>
    ''' Charge is a two-way alias for ChargeExclusive regardless of PriceEntryMode. Assigning Charge
    ''' is therefore rounded to currency decimals exactly as ChargeExclusive is.
    ''' </summary>
    Public Property Charge As Decimal Implements ISalesTransactionLine.Charge
        Get
            Return ChargeExclusive
        End Get
        Set(ByVal value As Decimal)
            ChargeExclusive = value
        End Set
    End Property

    Protected Shared ReadOnly _ChargeExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ChargeExclusive)
    Public Property ChargeExclusive As Decimal Implements ISalesTransactionLine.ChargeExclusive
        Get
            Return GetProperty(_ChargeExclusiveProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Rounding uses the order customer's currency decimals, so the line must already be in
            ' a list whose RootParent supplies OrderCustomerDetails. Otherwise CustomerDetails is
            ' Nothing and the setter throws before storing anything. With two decimals, 10.005 is
            ' stored as 10.01.
            value = Decimal.Round(value, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            SetProperty(_ChargeExclusiveProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _ChargeInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ChargeInclusive)
    Public Property ChargeInclusive As Decimal Implements ISalesTransactionLine.ChargeInclusive
        Get
            Return GetProperty(_ChargeInclusiveProperty)
        End Get
        Set(ByVal value As Decimal)
            value = Decimal.Round(value, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            SetProperty(_ChargeInclusiveProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountPercentage)
    Public Property DiscountPercentage As Decimal Implements ISalesTransactionLine.DiscountPercentage
        Get
            Return GetProperty(_DiscountPercentageProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Percentages keep two decimals: 12.345 becomes 12.35 and -12.345 becomes -12.35.
            value = Decimal.Round(value, 2, MidpointRounding.AwayFromZero)
            SetProperty(_DiscountPercentageProperty, value)
        End Set
    End Property

    Public ReadOnly Property Discount As Decimal Implements ISalesTransactionLine.Discount
        Get
            Dim lDiscount As Decimal
            Dim lCharge As Decimal
            ' The discount is taken from the charge that matches the header's entry mode:
            ' ChargeExclusive in exclusive mode, ChargeInclusive in inclusive mode. A detached
            ' line falls back to exclusive through PriceEntryMode.
            lCharge = If(PriceEntryMode = TransactionPriceMode.Exclusive, ChargeExclusive, ChargeInclusive)
            lDiscount = lCharge * DiscountPercentage / 100D
            ' In a two-decimal currency, ChargeInclusive 115.00 at 12.5% gives 14.375, returned as
            ' 14.38. The rounding again needs CustomerDetails to be present.
            Return Decimal.Round(lDiscount, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TaxCode)
    Public Property TaxCode As Integer Implements ISalesTransactionLine.TaxCode
        Get
            Return GetProperty(_TaxCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaxCodeProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Tax)
    ''' <summary>
    ''' Tax has no setter here; this class only reads the stored amount. Total and TotalExclusive
    ''' both depend on it.
    ''' </summary>
    Public ReadOnly Property Tax As Decimal Implements ISalesTransactionLine.Tax
        Get
            Return GetProperty(_TaxProperty)
        End Get
    End Property

    Public ReadOnly Property TaxCodeDetails As Common.TaxCodeDetailInfo
        Get
            ' The value is looked up in DetailInfoCache by the current TaxCode on every read, so
            ' it follows any change to TaxCode with no extra bookkeeping.
            Return DetailInfoCache.GetCache.GetObject(Of Common.TaxCodeDetailInfo)(TaxCode)
        End Get
    End Property

#End Region

    Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.DeliveryDate)
    Public Overridable Property DeliveryDate As Date Implements ISalesTransactionLine.DeliveryDate
        Get
            Return GetProperty(_DeliveryDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_DeliveryDateProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)
    Public Property Notes As String Implements ITransactionLine.Notes
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _SourceDocumentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceDocumentId)
    Public Property SourceDocumentId As Integer Implements ISalesTransactionLine.SourceDocumentId
        Get
            Return GetProperty(_SourceDocumentIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SourceDocumentIdProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceDocumentType)
    Public Property SourceDocumentType As String Implements ISalesTransactionLine.SourceDocumentType
        Get
            Return GetProperty(_SourceDocumentTypeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SourceDocumentTypeProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _SourceDocumentNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceDocumentNumber)
    Public Property SourceDocumentNumber As String Implements ISalesTransactionLine.SourceDocumentNumber
        Get
            Return GetProperty(_SourceDocumentNumberProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SourceDocumentNumberProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceLineId)
    Public Property SourceLineId As Integer Implements ISalesTransactionLine.SourceLineId
        Get
            Return GetProperty(_SourceLineIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SourceLineIdProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceOrderId)
    Public Property SourceOrderId As Integer Implements ISalesTransactionLine.SourceOrderId
        Get
            Return GetProperty(_SourceOrderIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SourceOrderIdProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceOrderLineId)
    Public Property SourceOrderLineId As Integer Implements ISalesTransactionLine.SourceOrderLineId
        Get
            Return GetProperty(_SourceOrderLineIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SourceOrderLineIdProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Location)
    Public Property Location As Integer Implements ISalesTransactionLine.Location
        Get
            Return GetProperty(_LocationProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_LocationProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.UnitOfMeasure)
    Public Property UnitOfMeasure As Integer Implements ISalesTransactionLine.UnitOfMeasure
        Get
            Return GetProperty(_UnitOfMeasureProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_UnitOfMeasureProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _PricingMethodProperty As PropertyInfo(Of Enumerations.PricingMethod) = RegisterProperty(Of Enumerations.PricingMethod)(Function(p) p.PricingMethod)
    Public Property PricingMethod As Enumerations.PricingMethod Implements ISalesTransactionLine.PricingMethod
        Get
            Return GetProperty(_PricingMethodProperty)
        End Get
        Set(ByVal value As Enumerations.PricingMethod)
            SetProperty(_PricingMethodProperty, value)
        End Set
    End Property

    Public ReadOnly Property PricingMethodName As String
        Get
            ' The "g" format yields the enum member name, or the number for an undefined value.
            ' That text is then passed to ToFriendlyName.
            Return PricingMethod.ToString("g").ToFriendlyName
        End Get
    End Property

    Public ReadOnly Property Total As Decimal Implements ISalesTransactionLine.Total
        Get
            Dim lValue As Decimal
            ' In inclusive mode the charge already contains tax, so only the discount is removed.
            ' In exclusive mode tax is added after the discount. ChargeExclusive 100.00 with a 10%
            ' discount and Tax 13.50 gives (100 - 10) + 13.50 = 103.50. ChargeInclusive 115.00 at
            ' 10% gives 115.00 - 11.50 = 103.50.
            If PriceEntryMode = TransactionPriceMode.Inclusive Then
                lValue = ChargeInclusive - Discount
            Else
                lValue = (ChargeExclusive - Discount) + Tax
            End If
            Return lValue
        End Get
    End Property

    Public ReadOnly Property TotalExclusive As Decimal Implements ISalesTransactionLine.TotalExclusive
        Get
            ' This is derived by subtraction, so it follows Total in both modes: in the example
            ' above, 103.50 - 13.50 = 90.00.
            Return Total - Tax
        End Get
    End Property

    Public ReadOnly Property OrderTotal As Decimal Implements ISalesTransactionLine.OrderTotal
        Get
            ' The result is the discounted unit price times the ordered quantity, independent of
            ' the charge fields and of PriceEntryMode. In a two-decimal currency, a unit price of
            ' 11.50 at 10% gives 10.3500, and times QuantityOrder 3 that is 31.05.
            Return Decimal.Round(UnitChargeInclusiveWithDiscount * QuantityOrder, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property OrderTotalExclusive As Decimal Implements ISalesTransactionLine.OrderTotalExclusive
        Get
            Return Decimal.Round(UnitChargeExclusiveWithDiscount * QuantityOrder, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    ''' <summary>
    ''' Every header value below is reached by casting Parent to ISalesTransactionLineList and
    ''' reading its RootParent, so a parent of any other type causes DirectCast to throw. This
    ''' property is Overridable so subclasses can supply customer details another way.
    ''' </summary>
    Protected Overridable ReadOnly Property CustomerDetails As CustomerDetailInfo
        Get
            ' A detached line returns Nothing here, which the currency-rounding members above then
            ' dereference.
            If Parent Is Nothing Then Return Nothing
            Return DirectCast(Parent, ISalesTransactionLineList).RootParent.OrderCustomerDetails
        End Get
    End Property

    Protected ReadOnly Property BaseCurrencyDetails As Common.CurrencyDetailInfo
        Get
            ' Callers get Nothing on a detached line and must check for it before use.
            If Parent Is Nothing Then Return Nothing
            Return DirectCast(Parent, ISalesTransactionLineList).RootParent.BaseCurrencyDetails
        End Get
    End Property

    Protected ReadOnly Property PriceEntryMode As TransactionPriceMode
        Get
            ' A detached line defaults to exclusive pricing, so Discount and Total take their
            ' exclusive branches.
            If Parent Is Nothing Then Return TransactionPriceMode.Exclusive
            Return DirectCast(Parent, ISalesTransactionLineList).RootParent.PriceEntryMode
        End Get
    End Property

    Protected ReadOnly Property TransactionDate As Date
        Get
            ' Date.MaxValue is returned for both header dates when there is no parent, so a
            ' detached line's dates compare later than any real date.
            If Parent Is Nothing Then Return Date.MaxValue
            Return DirectCast(Parent, ISalesTransactionLineList).RootParent.TransactionDate
        End Get
    End Property

    Protected ReadOnly Property HeaderDeliveryDate As Date
        Get
            If Parent Is Nothing Then Return Date.MaxValue
            Return DirectCast(Parent, ISalesTransactionLineList).RootParent.DeliveryDate
        End Get
    End Property

#End Region

#Region "Derived Properties"

    ''' <summary>
    ''' This is Protected yet implements an interface member, so outside callers reach it only
    ''' through ISalesTransactionLine. By default the quantity to order is QuantityOrder.
    ''' </summary>
    Protected Overridable ReadOnly Property QuantityForOrder As Decimal Implements ISalesTransactionLine.QuantityForOrder
        Get
            Return Me.QuantityOrder
        End Get
    End Property

#End Region

    Public ReadOnly Property QuantityNetDelivered As Decimal Implements ISalesTransactionLine.QuantityNetDelivered
        Get
            ' For example, 10 delivered and 3 returned give a net of 7.
            Return QuantityDelivered - QuantityReturned
        End Get
    End Property

    Public ReadOnly Property QuantityNetInvoiced As Decimal Implements ISalesTransactionLine.QuantityNetInvoiced
        Get
            ' For example, 10 invoiced and 4 credited give a net of 6.
            Return QuantityInvoiced - QuantityCredited
        End Get
    End Property

    Public ReadOnly Property QuantityBackOrdered As Decimal Implements ISalesTransactionLine.QuantityBackOrdered
        Get
            ' Returns add back to the outstanding amount: ordered 10, delivered 7 and returned 2
            ' give 10 - 7 + 2 = 5.
            Return QuantityOrdered - QuantityDelivered + QuantityReturned
        End Get
    End Property

    ''' <summary>
    ''' The base line reports False. Subclasses that can tell whether the line has been used
    ''' override it.
    ''' </summary>
    Public Overridable ReadOnly Property LineUsed As Boolean Implements ISalesTransactionLine.LineUsed
        Get
            Return False
        End Get
    End Property

    Protected Shared ReadOnly _PurchaseOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.PurchaseOrderId)
    ''' <summary>
    ''' PurchaseOrderId and PurchaseOrderNumber are read-only here; this class never assigns them.
    ''' </summary>
    Public ReadOnly Property PurchaseOrderId As Integer Implements ISalesTransactionLine.PurchaseOrderId
        Get
            Return GetProperty(_PurchaseOrderIdProperty)
        End Get
    End Property

    Protected Shared ReadOnly _PurchaseOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PurchaseOrderNumber)
    Public ReadOnly Property PurchaseOrderNumber As String Implements ISalesTransactionLine.PurchaseOrderNumber
        Get
            Return GetProperty(_PurchaseOrderNumberProperty)
        End Get
    End Property

    ''' <summary>
    ''' These Protected property infos have no accessor in this declaration. Derived types read and
    ''' write the values through GetProperty and SetProperty using these keys.
    ''' </summary>
    Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(p) p.ExtendedProperties)
    Protected Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.BaseTax)
    Protected Shared ReadOnly _PriorityProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Priority)

#Region " Taxation data "

    ''' <summary>
    ''' This is a plain private field outside the registered-property system. Assigning it raises no
    ''' property change and leaves IsDirty untouched.
    ''' </summary>
    Private vTaxResult As Calvefen.Vision.Platform.Core.Transaction.TaxEngine.TaxResult

#End Region

End Class

End Namespace
