' Derives a sales line's base-currency amounts, margins, stock quantities and inventory and tax
' postings from its transaction-currency values and the transaction it belongs to. Most amounts
' divide a transaction-currency figure by the exchange rate read from the root transaction through
' the parent line list, and round to the base currency's decimals. Margin and markup are built on
' GetRealGrossMargin, which compares the tax-exclusive base total with BaseCost, and are gated by
' extended security. The stock quantity properties return Nothing unless CheckQtyInfoProvided
' accepts the line, and otherwise convert base stock figures into the line's unit of measure. The
' posting properties take the root transaction's type, number, reference and date to build
' inventory and tax entries.
Imports Csla
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core.UnitManagement.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace Debtors.Transaction
    Partial Public MustInherit Class SalesLine(Of T As SalesLine(Of T))
        Inherits CalvefenGeneralBusinessBase(Of T)

        Implements ISalesTransactionLine, IICTransactionLine, ITaxTransactionLine, IExtendedProperty, ICloneAsNew, IMaterialsLine

#Region " Business Properties & Methods "


        ''' <summary>Extended Properties</summary>
        ''' <value>ExtendedPropertyList</value>
        ''' <returns>Returns the ExtendedPropertyList</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties, ISalesTransactionLine.ExtendedProperties
            Get
                ' GetProperty reads the registered CSLA managed property, so CSLA's read
                ' authorization for that property applies to this getter.
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>Transaction Exchange Rate</summary>
        ''' <value>Decimal</value>
        ''' <returns>Returns the transactions exchange rate</returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property ExchangeRate As Decimal Implements ISalesTransactionLine.ExchangeRate
            Get
                'if no transaction set return 1.00 as the default rate is used to convert all amounts in the line
                If Parent Is Nothing Then Return 1.00

                ' The rate is taken from the root transaction rather than the line, so every line
                ' of one document converts at the same rate, and a detached line falls back to 1.
                Return DirectCast(Parent, ISalesTransactionLineList).RootParent.ExchangeRate
            End Get
        End Property

        ''' <summary>Unit Price Excluding Tax in Base Currency</summary>
        ''' <value>Decimal</value>
        ''' <returns>Returns "Price excluding Tax in Base Currency"</returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property BaseUnitChargeExclusive As Decimal Implements ISalesTransactionLine.BaseUnitChargeExclusive
            Get
                ' Unrounded on purpose: a unit charge of 12.50 at rate 1.25 gives 10.00 base, and
                ' unit prices keep full precision while the line totals below round to base
                ' currency decimals.
                Return UnitChargeExclusive / ExchangeRate
            End Get
        End Property

        ''' <summary>Unit Price including Tax in Base Currency</summary>
        ''' <value>Decimal</value>
        ''' <returns>Returns "Price including Tax in Base Currency"</returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property BaseUnitChargeInclusive As Decimal Implements ISalesTransactionLine.BaseUnitChargeInclusive
            Get
                Return UnitChargeInclusive / ExchangeRate
            End Get
        End Property


        ''' <summary>Amount of the transaction line cost in base currency</summary>
        ''' <value>Decimal</value>
        ''' <returns>Returns the cost amount in base currency</returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property BaseCost As Decimal Implements ISalesTransactionLine.BaseCost
            Get
                ' Quantity and unit cost are both already base figures, so no exchange rate is
                ' applied; 3 base units at 2.345 with 2 decimals gives 7.035, rounded away from
                ' zero to 7.04.
                Return Decimal.Round(BaseQuantity * BaseUnitCost, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Friend ReadOnly Property UnitCost As Decimal Implements ISalesTransactionLine.UnitCost
            Get
                ' Converts the base unit cost back into transaction currency, rounded to 4 places
                ' rather than currency decimals; 2.345 at rate 1.5 gives 3.5175.
                Return Decimal.Round(BaseUnitCost * ExchangeRate, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Friend ReadOnly Property BaseCharge As Decimal Implements ISalesTransactionLine.BaseCharge
            Get
                ' The base charge is the tax-exclusive figure in both price entry modes.
                Return BaseChargeExclusive
            End Get
        End Property

        Friend ReadOnly Property BaseChargeExclusive As Decimal Implements ISalesTransactionLine.BaseChargeExclusive
            Get
                ' A charge of 100.00 at rate 0.75 gives 133.333..., rounded to 133.33 when the
                ' base currency has 2 decimals.
                Return Decimal.Round(ChargeExclusive / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Friend ReadOnly Property BaseChargeInclusive As Decimal Implements ISalesTransactionLine.BaseChargeInclusive
            Get
                Return Decimal.Round(ChargeInclusive / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Friend ReadOnly Property BaseDiscount As Decimal Implements ISalesTransactionLine.BaseDiscount
            Get
                ' The discount is converted and rounded on its own, so BaseTotal subtracts two
                ' independently rounded figures.
                Return Decimal.Round(Discount / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Friend ReadOnly Property BaseTax As Decimal Implements ISalesTransactionLine.BaseTax
            Get
                ' Tax is held as a stored base-currency value, so no exchange rate is applied
                ' here.
                Return GetProperty(_BaseTaxProperty)
            End Get
        End Property

        Public ReadOnly Property BaseTotal As Decimal Implements ISalesTransactionLine.BaseTotal
            Get
                ' In inclusive mode the inclusive charge already carries the tax, so tax is not
                ' added a second time.
                If Priceentrymode = TransactionPriceMode.Inclusive Then
                    Return BaseChargeInclusive - BaseDiscount
                End If
                ' Exclusive charge 100.00, discount 10.00 and tax 13.50 give 103.50; in inclusive
                ' mode a charge of 115.00 less 11.50 discount gives the same 103.50 with nothing
                ' added.
                Return (BaseChargeExclusive - BaseDiscount) + BaseTax
            End Get
        End Property

        Public ReadOnly Property BaseTotalExclusive As Decimal Implements ISalesTransactionLine.BaseTotalExclusive
            Get
                ' Subtracting tax in either mode yields the tax-exclusive total; SalesMargin and
                ' GetRealGrossMargin compute the same difference inline.
                Return BaseTotal - BaseTax
            End Get
        End Property

        Friend ReadOnly Property RootParent As ISalesTransaction
            Get
                If Parent IsNot Nothing Then
                    ' Returns Nothing while the line is detached, which callers such as
                    ' CheckQtyInfoProvided and CustomerPartCode test before touching the
                    ' transaction.
                    Return DirectCast(Parent, ISalesTransactionLineList).RootParent
                End If
                Return Nothing
            End Get
        End Property

#End Region

#Region "Business Rules"

        Protected Overridable ReadOnly Property AllowNegativeLines As Boolean
            Get
                ' GL, JC and IR lines may carry negative values; derived lines can override this
                ' to change which types qualify.
                Return Me.AccountType = SalesLineType.GL OrElse Me.AccountType = SalesLineType.JC OrElse Me.AccountType = SalesLineType.IR
            End Get
        End Property
#End Region

        Public ReadOnly Property SalesMargin As Decimal Implements ISalesTransactionLine.SalesMargin
            Get
                ' A zero tax-exclusive total would divide by zero, and users without margin access
                ' get 0 instead of a percentage.
                If (BaseTotal - BaseTax) = 0 _
                    OrElse Not SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup Then
                    Return 0
                End If

                ' Margin is a percentage of the tax-exclusive selling total: a total of 200.00
                ' against a cost of 150.00 gives 50.00 margin and 25.00 percent.
                Return Decimal.Round((GetRealGrossMargin() / (BaseTotal - BaseTax)) * 100, 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property SalesMarkup As Decimal Implements ISalesTransactionLine.SalesMarkup
            Get
                If BaseCost = 0 _
                    OrElse Not SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup Then
                    ' Zero cost or missing access yields 100 here, whereas SalesMargin yields 0 in
                    ' its guarded cases.
                    Return 100
                End If

                ' Markup is the margin over cost: the same 50.00 over 150.00 gives 33.33 percent.
                Return Decimal.Round((GetRealGrossMargin() / BaseCost) * 100, 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property GrossMargin As Decimal Implements ISalesTransactionLine.GrossMargin
            Get
                ' Gross margin uses its own permission, separate from the one guarding margin and
                ' markup percentages.
                If Not SalesTransactionExtendedSecurity.CanAccessGrossMargin Then
                    Return 0
                End If

                Return GetRealGrossMargin()
            End Get
        End Property


        Public Overridable ReadOnly Property TotalWeight As Mass Implements ISalesTransactionLine.TotalWeight
            Get
                'Item exists in Sales Transactions, so get the default unit from the root parent
                If Parent IsNot Nothing _
                    AndAlso DirectCast(Parent, ISalesTransactionLineList).RootParent IsNot Nothing Then
                    ' This base implementation reports zero weight, expressed in the transaction's
                    ' default mass unit; derived lines can override it with real figures.
                    Return New Mass With {.Value = 0, .Measure = DirectCast(Parent, ISalesTransactionLineList).RootParent.Defaults.IC.MassUnit}
                End If

                ' A detached line has no transaction defaults to read, so kilograms are used.
                Return New Mass With {.Value = 0, .Measure = MassUnit.Kilogram}
            End Get
        End Property

        Public Overridable ReadOnly Property TotalVolume As Volume Implements ISalesTransactionLine.TotalVolume
            Get
                If Parent IsNot Nothing _
                    AndAlso DirectCast(Parent, ISalesTransactionLineList).RootParent IsNot Nothing Then
                    ' Same pattern as TotalWeight: zero volume in the transaction's default volume
                    ' unit when the line is attached.
                    Return New Volume With {.Value = 0, .Measure = DirectCast(Parent, ISalesTransactionLineList).RootParent.Defaults.IC.VolumeUnit}
                End If

                ' Detached lines fall back to litres.
                Return New Volume With {.Value = 0, .Measure = VolumeUnit.Litre}
            End Get
        End Property

        Public ReadOnly Property LocationIsValid As Boolean Implements ISalesTransactionLine.LocationIsValid
            Get
                ' The location is resolved through the shared detail cache keyed by the line's
                ' location id.
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location).IsValid
            End Get
        End Property

#Region "IMaterialsLine Implementations"

        Private ReadOnly Property ItemId As Integer Implements IMaterialsLine.Id
            Get
                ' These IMaterialsLine members are private, so they are reachable only through the
                ' interface, and each forwards to the line's own property.
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property ItemLineNo As Integer Implements IMaterialsLine.LineNo
            Get
                Return Me.LineNo
            End Get
        End Property

        Private ReadOnly Property AssemblyId As Integer Implements IMaterialsLine.Assembly
            Get
                Return Me.Assembly
            End Get
        End Property

        Private ReadOnly Property MaterialsLocation As Integer Implements IMaterialsLine.Location
            Get
                Return Me.Location
            End Get
        End Property

        Private ReadOnly Property AccountId As Integer Implements IMaterialsLine.Account
            Get
                ' SP lines keep their product in Account2, so materials use that instead of
                ' Account; InventoryPosting and Account2Code make the same choice.
                Return If(Me.AccountType = SalesLineType.SP, Me.Account2, Me.Account)
            End Get
        End Property

        Private ReadOnly Property ItemQuantity As Decimal Implements IMaterialsLine.Quantity
            Get
                Return Me.Quantity
            End Get
        End Property

        Private ReadOnly Property ItemDescription As String Implements IMaterialsLine.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property ItemUnitOfMeasureFactor As Decimal Implements IMaterialsLine.UnitOfMeasureFactor
            Get
                Return Me.UnitOfMeasureFactor
            End Get
        End Property

        Private ReadOnly Property ItemBaseQuantityManufacture As Decimal Implements IMaterialsLine.BaseQuantityManufacture
            Get
                Return Me.BaseQuantityManufacture
            End Get
        End Property

        Private ReadOnly Property ItemParentTransactionType As TransactionType Implements IMaterialsLine.ParentTransactionType
            Get
                ' RootParent is read without a null check, so this member needs the line to be
                ' attached to a transaction.
                Return Me.RootParent.TransactionType
            End Get
        End Property

        Public Overridable ReadOnly Property CustomerPartCode As String Implements ISalesTransactionLine.CustomerPartCode
            Get
                ' A part code is only looked up for a line that exposes product details and sits
                ' in a transaction, since the customer comes from that transaction.
                If RootParent Is Nothing _
                    OrElse Not TypeOf Me Is IProductDetail Then
                    Return String.Empty
                End If

                ' The lookup is keyed by customer and the line's unit of measure, so one product
                ' can give different part numbers for different units.
                Return DirectCast(Me, IProductDetail).ProductDetails.ProductCustomers _
                    .GetCustomerPartNumber(RootParent.Customer, Me.UnitOfMeasure)
            End Get
        End Property

#End Region

#Region "Quantity Information"

        ''' <summary>Boolean flag to set/get if the line has been marked as a priority</summary>
        <AlwaysClean>
        <DisplayOrder(1)>
        <Display(ResourceType:=GetType(My.Resources.Resources), Name:="PriorityTransactionFlag")>
        <Browsable(True)>
        Public Property Priority As Boolean Implements ISalesTransactionLine.Priority
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(value As Boolean)
                ' SetProperty goes through CSLA, so a change raises property-changed notification
                ' and runs any rules registered for the property.
                SetProperty(_PriorityProperty, value)
            End Set
        End Property

        Public ReadOnly Property QtyAvailable As Decimal?
            Get
                ' Nothing rather than zero lets a caller tell "not applicable" apart from "no
                ' stock".
                If Not CheckQtyInfoProvided(False) Then Return Nothing
                ' Stock figures are in base units and dividing by the unit of measure factor shows
                ' them in the line's unit: 48 base units with a factor of 12 show as 4.
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockAvailable(Location) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property QtyBackOrder As Decimal?
            Get
                If Not CheckQtyInfoProvided(False) Then Return Nothing
                ' Back-order figure for the line's location, converted and rounded to 4 places
                ' like the available quantity.
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockOnSalesOrder(Location) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property QtyFree As Decimal?
            Get
                If Not CheckQtyInfoProvided(False) Then Return Nothing
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockFree(Location) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property QtyNet As Decimal?
            Get
                If Not CheckQtyInfoProvided(False) Then Return Nothing
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockNet(Location) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property QtyManufacturable As Decimal?
            Get
                ' Manufacturable stock only applies to assemblies, so other products also get
                ' Nothing.
                If Not CheckQtyInfoProvided(False) _
                    OrElse Not DirectCast(Me, IProductDetail).ProductDetails.IsAssembly Then
                    Return Nothing
                End If
                ' ProductDetails is only read here after the guard has confirmed the line
                ' implements IProductDetail and the product is an assembly.
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockManufacturable(Location) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property TotalQtyAvailable As Decimal?
            Get
                If Not CheckQtyInfoProvided(True) Then Return Nothing
                ' The total variants call the stock methods without a location to span all
                ' locations, and pass True so a line with no location chosen still qualifies.
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockAvailable() / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property TotalQtyBackOrder As Decimal?
            Get
                If Not CheckQtyInfoProvided(True) Then Return Nothing
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockOnSalesOrder() / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property TotalQtyFree As Decimal?
            Get
                If Not CheckQtyInfoProvided(True) Then Return Nothing
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockFree() / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property TotalQtyNet As Decimal?
            Get
                If Not CheckQtyInfoProvided(True) Then Return Nothing
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockNet() / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property TotalQtyManufacturable As Decimal?
            Get
                If Not CheckQtyInfoProvided(True) _
                    OrElse Not DirectCast(Me, IProductDetail).ProductDetails.IsAssembly Then
                    Return Nothing
                End If
                Return Decimal.Round(DirectCast(Me, IProductDetail).ProductDetails.GetStockManufacturable() / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property AccountCode As String
            Get
                ' Each line type takes its code and description from a different detail interface;
                ' TryCast with ?. gives an empty string for a line that does not implement it
                ' instead of throwing.
                Select Case AccountType
                    Case SalesLineType.GL
                        Dim glAccount As AccountDetailInfo = TryCast(Me, IAccountDetail)?.AccountDetails
                        ' Formatted as code followed by the description in brackets, the same
                        ' shape used by every case.
                        Return If(glAccount Is Nothing, String.Empty, String.Format("{0} ({1})", glAccount.Code, glAccount.Description))
                    Case SalesLineType.IC, SalesLineType.IR
                        Dim product As ProductDetailInfo = TryCast(Me, IProductDetail)?.ProductDetails
                        Return If(product Is Nothing, String.Empty, String.Format("{0} ({1})", product.Code, product.Description))
                    Case SalesLineType.SP
                        Dim structuredProduct As StructuredProductDetailInfo = TryCast(Me, IStructuredProductDetail)?.StructuredProductDetails
                        Return If(structuredProduct Is Nothing, String.Empty, String.Format("{0} ({1})", structuredProduct.Code, structuredProduct.Description))
                    Case SalesLineType.JC
                        Dim job As JobDetailInfo = TryCast(Me, IJobDetail)?.JobDetails
                        Return If(job Is Nothing, String.Empty, String.Format("{0} ({1})", job.Code, job.Description))
                    Case SalesLineType.SV
                        Dim serviceRequest As ServiceRequestDetailInfo = TryCast(Me, IServiceRequestDetail)?.ServiceRequestDetails
                        ' Service request lines show their request number in place of a code.
                        Return If(serviceRequest Is Nothing, String.Empty, String.Format("{0} ({1})", serviceRequest.ServiceRequestNumber, serviceRequest.Description))
                    Case Else
                        ' Unlisted line types such as DP have no account to show.
                        Return String.Empty
                End Select
            End Get
        End Property

        Public ReadOnly Property Account2Code As String
            Get
                ' Only SP lines have a second account, the product held in Account2, so only they
                ' get a second code.
                If AccountType = SalesLineType.SP Then
                    Dim product As ProductDetailInfo = TryCast(Me, IProductDetail)?.ProductDetails
                    Return If(product Is Nothing, String.Empty, String.Format("{0} ({1})", product.Code, product.Description))
                End If
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property AlternateProductsExist As Boolean Implements ISalesTransactionLine.AlternateProductsExist
            Get
                If TypeOf Me Is IProductDetail AndAlso RootParent IsNot Nothing Then
                    ' Alternates are offered only while the transaction can still change: not yet
                    ' processed, or processed but allowing writes afterwards.
                    Return (Not DirectCast(RootParent, IProcessable).IsProcessed OrElse RootParent.AllowWriteAfterProcess) AndAlso TryCast(Me, IProductDetail).ProductDetails.AlternateProductsExist
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property AssociatedProductsExist As Boolean Implements ISalesTransactionLine.AssociatedProductsExist
            Get
                If TypeOf Me Is IProductDetail AndAlso RootParent IsNot Nothing Then
                    ' Same editability test as AlternateProductsExist, applied to associated
                    ' products.
                    Return (Not DirectCast(RootParent, IProcessable).IsProcessed OrElse RootParent.AllowWriteAfterProcess) AndAlso TryCast(Me, IProductDetail).ProductDetails.AssociatedProductsExist
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property SourcedFromExists As Boolean Implements ISalesTransactionLine.SourcedFromExists
            Get
                ' The base SourcedFrom returns Nothing, so this is False unless a derived line
                ' overrides SourcedFrom.
                Return SourcedFrom IsNot Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property SourcedFrom As SalesLineSourceProductFrom Implements ISalesTransactionLine.SourcedFrom
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Shared gate for every Qty and TotalQty property; isTotal lifts the location requirement
        ''' for the all-locations figures.
        ''' </summary>
        Private Function CheckQtyInfoProvided(isTotal As Boolean) As Boolean
            Dim returnValue As Boolean = False

            If Not TypeOf Me Is IProductDetail _
                OrElse RootParent Is Nothing Then
                Return returnValue
            End If

            ' In order: a unit of measure is chosen, a location is chosen unless totals are asked
            ' for, the transaction is still editable, and the product diminishes stock; AndAlso
            ' stops at the first failing condition.
            Return (Me.UnitOfMeasure > 0) AndAlso (Me.Location > 0 OrElse isTotal) AndAlso (Not DirectCast(RootParent, IProcessable).IsProcessed OrElse RootParent.AllowWriteAfterProcess) AndAlso (DirectCast(Me, IProductDetail).ProductDetails.IsDiminishingStock)

        End Function

        ''' <summary>
        ''' Counts unsaved lines (Id -1) of type IC at the given location, skipping the line whose
        ''' LineNo is passed; the default of -1 skips only a line numbered -1.
        ''' </summary>
        Protected Function GetStockOnOrderForLocation(locationId As Integer, Optional lineNo As Integer = -1) As Decimal
            If RootParent Is Nothing Then
                Return 0
            End If

            ' Each line is converted to base units: new IC lines of 2 at factor 12 and 3 at factor
            ' 1 at the location sum to 27.
            Return DirectCast(RootParent.TransactionLines, IEnumerable(Of T)).
                Sum(Function(line) If((line.Id = -1) AndAlso (line.LineNo <> lineNo) AndAlso (line.AccountType = SalesLineType.IC) AndAlso (line.Location = locationId),
                                    (line.Quantity * line.UnitOfMeasureFactor), 0))
        End Function

        ''' <summary>
        ''' The base quantity the document's lines of the given type already hold allocated for this
        ''' line's product at its location.
        ''' </summary>
        Protected Function GetStockAllocatedForLocation(accountType As SalesLineType) As Decimal
            ' A detached line can only report its own allocation.
            If RootParent Is Nothing Then Return BaseQuantityAllocated
            ' Unlike the on-order count, saved and unsaved lines both count, they must match on
            ' Account as well as location and type, and this line itself is included.
            Return DirectCast(RootParent.TransactionLines, IEnumerable(Of T)).
                Where(Function(line) line.AccountType = accountType AndAlso line.Account = Account AndAlso line.Location = Location).
                Sum(Function(line) line.BaseQuantityAllocated)
        End Function

        ''' <summary>
        ''' The base quantity the document's lines of the given type are now allocating for this
        ''' line's product at its location.
        ''' </summary>
        Protected Function GetStockAllocateForLocation(accountType As SalesLineType) As Decimal
            ' Each allocate quantity is converted to base units and rounded to 4 places before
            ' summing, so the total equals the sum of the rounded per-line figures.
            If RootParent Is Nothing Then Return Decimal.Round(QuantityAllocate * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            Return DirectCast(RootParent.TransactionLines, IEnumerable(Of T)).
                Where(Function(line) line.AccountType = accountType AndAlso line.Account = Account AndAlso line.Location = Location).
                Sum(Function(line) Decimal.Round(line.QuantityAllocate * line.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
        End Function

        ''' <summary>
        ''' Gets the total quantity of this Item manufactured
        ''' </summary>
        ''' <returns></returns>
        Protected Function GetStockOnManufactureForLocation(locationId As Integer, Optional lineNo As Integer = Integer.MaxValue) As Decimal
            If RootParent Is Nothing Then
                Return 0
            End If

            ' Credits and returns move quantities the other way, so the factor negates them: two
            ' SP lines of 5 units at factor 1 on a sales return give -10.
            Dim factor As Integer = If(RootParent.TransactionType = TransactionType.SalesCredit OrElse RootParent.TransactionType = TransactionType.SalesReturn, -1, 1)

            ' Only unsaved SP lines at the location count; the default lineNo of Integer.MaxValue
            ' skips only a line with that number.
            Return DirectCast(RootParent.TransactionLines, IEnumerable(Of T)) _
                .Sum(Function(line) If((line.Id = -1 AndAlso line.LineNo <> lineNo AndAlso line.AccountType = SalesLineType.SP AndAlso line.Location = locationId),
                                    (line.Quantity * factor * line.UnitOfMeasureFactor), 0))
        End Function

        ''' <summary>
        ''' Gets the total quantity of this Item used in a Manufacturing Transaction
        ''' </summary>
        ''' <returns></returns>
        Protected Function GetStockUsedForLocation(locationId As Integer, Optional lineNo As Integer = Integer.MaxValue) As Decimal
            If RootParent Is Nothing Then
                Return 0
            End If

            Dim factor As Integer = If(RootParent.TransactionType = TransactionType.SalesCredit OrElse RootParent.TransactionType = TransactionType.SalesReturn, -1, 1)

            ' BaseQuantityManufacture is already in base units, so no unit of measure factor is
            ' applied, only the credit and return sign.
            Return DirectCast(RootParent.TransactionLines, IEnumerable(Of T)) _
                .Sum(Function(line) If((line.Id = -1 AndAlso line.LineNo <> lineNo AndAlso line.AccountType = SalesLineType.IC AndAlso line.Location = locationId),
                                    (line.BaseQuantityManufacture * factor), 0))
        End Function

        Private Function GetRealGrossMargin() As Decimal
            ' Margin on the tax-exclusive total: a base total of 113.50 with 13.50 tax and 80.00
            ' cost gives 20.00.
            Return (BaseTotal - BaseTax) - BaseCost
        End Function

        Protected Function GetRealSalesMarkup() As Decimal
            ' Unlike SalesMarkup this skips the security check and divides through the SafeDivide
            ' extension instead of testing BaseCost for zero first.
            Return Decimal.Round(GetRealGrossMargin().SafeDivide(BaseCost, 1) * 100, 2, MidpointRounding.AwayFromZero)
        End Function

#End Region

#Region " Inventory Posting "

        ''' <summary>
        ''' Stock lines (IC, and SP through Account2) take stock out of their location for what a
        ''' delivery or invoice delivers, and put it back for what a return or credit returns, at
        ''' the line's base unit cost.
        ''' </summary>
        Protected Overridable ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine) Implements IICTransactionLine.InventoryPosting
            Get
                Dim result As New List(Of IPostICTransactionLine)
                ' Only IC and SP lines move stock; every other type returns the empty list.
                If AccountType <> SalesLineType.IC AndAlso AccountType <> SalesLineType.SP Then Return result

                ' The root transaction is reached through Parent without a null check, so posting
                ' needs an attached line.
                Dim trans = DirectCast(Parent, ISalesTransactionLineList).RootParent
                ' SP lines post the product held in Account2, matching the materials account
                ' choice.
                Dim product As Integer = If(AccountType = SalesLineType.SP, Account2, Account)
                Select Case trans.TransactionType
                    Case TransactionType.SalesDelivery, TransactionType.SalesInvoice
                        If BaseQuantityDeliver <> 0 Then
                            ' Valued at base unit cost and rounded to base decimals: 4 units
                            ' delivered at 2.50 gives 10.00.
                            Dim value = Decimal.Round(BaseQuantityDeliver * BaseUnitCost, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                            ' Delivery fills the second and fourth amount slots and the second
                            ' quantity slot; the return branch below fills the mirrored slots,
                            ' giving the stock-out and stock-in shapes.
                            result.Add(ICPosting.NewObject(product, Location, 0, value, 0, value, 0, BaseQuantityDeliver,
                                                           Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, trans.TransactionType, Id))
                        End If
                    Case TransactionType.SalesReturn, TransactionType.SalesCredit
                        If BaseQuantityReturn <> 0 Then
                            Dim value = Decimal.Round(BaseQuantityReturn * BaseUnitCost, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                            ' The return's quantity and value go in the first slots, putting stock
                            ' back at the location.
                            result.Add(ICPosting.NewObject(product, Location, value, 0, value, 0, BaseQuantityReturn, 0,
                                                           Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, trans.TransactionType, Id))
                        End If
                End Select
                ' Transaction types other than delivery, invoice, return and credit produce no
                ' inventory posting.
                Return result
            End Get
        End Property

        ''' <summary>
        ''' What a line that builds or sources its product posts before its own stock moves: the
        ''' transfer from the sourced-from product and the materials generated for this line.
        ''' </summary>
        Protected ReadOnly Property MaterialInventoryLines As IEnumerable(Of IICTransactionLine)
            Get
                Dim result As New List(Of IICTransactionLine)
                ' The sourced-from transfer is added ahead of the materials, so it comes first in
                ' the returned sequence.
                If SourcedFrom IsNot Nothing Then result.Add(SourcedFrom)
                If RootParent IsNot Nothing Then
                    ' Materials belong to this line when their TransactionLineId equals its Id,
                    ' and only those that can post inventory are kept.
                    result.AddRange(RootParent.Materials.Where(Function(m) m.TransactionLineId = Id).OfType(Of IICTransactionLine)())
                End If
                Return result
            End Get
        End Property

#End Region

#Region " Tax Posting Handling "

        Protected ReadOnly Property TaxPostings As IEnumerable(Of IPostTaxTransactionLine) Implements ITaxTransactionLine.TaxPostings
            Get
                Dim result As New List(Of IPostTaxTransactionLine)
                ' Parent is cast without a null check, so tax posting also needs an attached line.
                Dim parentTransaction = DirectCast(Parent, ISalesTransactionLineList).RootParent

                'check to see if transaction type requires post tax
                If AccountType <> SalesLineType.DP Then
                    ' Only invoices and credits post tax, and DP lines never do.
                    If parentTransaction.TransactionType = TransactionType.SalesInvoice OrElse parentTransaction.TransactionType = TransactionType.SalesCredit Then
                        ' Invoice amounts are negated and credit amounts kept positive, so the two
                        ' post with opposite signs.
                        Dim amountFactor As Integer = If(parentTransaction.TransactionType = TransactionType.SalesInvoice, -1, 1)
                        ' One posting per tax detail; the line's net amount repeats on each while
                        ' the taxable and tax amounts come from that detail.
                        For Each detail As TaxDetail In vTaxResult.TaxList
                            If PriceEntryMode = TransactionPriceMode.Exclusive Then
                                ' Exclusive charge 100.00 with 10.00 discount posts a net of
                                ' -90.00 on an invoice.
                                result.Add(TaxPosting.NewCustomerObject(detail.TaxCodeId, parentTransaction.InvoiceCustomer, parentTransaction.TransactionId, Id, LineNo, amountFactor * (BaseChargeExclusive - BaseDiscount), amountFactor * detail.TaxableAmount, amountFactor * detail.TaxAmount, Description, parentTransaction.TransactionNumber, parentTransaction.Reference, parentTransaction.TransactionDate, parentTransaction.TransactionType))
                            ElseIf PriceEntryMode = TransactionPriceMode.Inclusive Then
                                ' Tax is subtracted so the net matches the exclusive branch:
                                ' inclusive 115.00, no discount and 15.00 tax post -100.00 on an
                                ' invoice.
                                result.Add(TaxPosting.NewCustomerObject(detail.TaxCodeId, parentTransaction.InvoiceCustomer, parentTransaction.TransactionId, Id, LineNo, amountFactor * (BaseChargeInclusive - BaseDiscount - BaseTax), amountFactor * detail.TaxableAmount, amountFactor * detail.TaxAmount, Description, parentTransaction.TransactionNumber, parentTransaction.Reference, parentTransaction.TransactionDate, parentTransaction.TransactionType))
                            End If
                        Next
                    End If
                End If
                ' Lines on other transaction types return an empty list.
                Return result
            End Get
        End Property

#End Region
    End Class
End Namespace
