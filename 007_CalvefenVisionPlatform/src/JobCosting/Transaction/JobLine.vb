' Models one job-costing transaction line as a set of CSLA managed properties: its account,
' costing structure (cost centre, stage and cost category), quantities, costs, charges, markup,
' tax and currency figures. Most money figures are kept in step by validation rules rather than by
' setters. A change to quantity, unit cost, cost, charge, unit charge, markup, cost category or
' exchange rate runs prioritised rules that recompute the linked values, and a processed parent
' stops them. The line reaches its parent transaction through the list holding it, which supplies
' job details, transaction type, processing state and the sibling lines used for stock and
' material figures. Lines filled from templates or other transactions are written with property
' checks bypassed, then revalidated in the OnFetch rule state, in which the amount-recalculating
' rules stay idle.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports Csla
Imports Csla.Core
Imports Csla.Core.FieldManager
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Domain.Rules
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting.Transaction
    <Serializable()> _
    Partial Public MustInherit Class JobLine(Of T As JobLine(Of T))
        Inherits CalvefenGeneralBusinessBase(Of T)
        Implements IJobTransactionLine, ITaxTransactionLine, ICashTaxTransactionLine, ICloneAsNew
        Protected vTaxResult As New TaxEngine.TaxResult

#Region "Business Properties"
        ''' <summary>
        ''' Id is read-only to callers and changes only through LoadProperty. Copy and CloneAsNew
        ''' use this to give a duplicated line a fresh value from GetNextId.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements IJobTransactionLine.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The account type steers much of the class: AccountCode picks its lookup from it,
        ''' HasLicenseValidated checks licence rights against it, and the markup and stock logic
        ''' test specifically for LB and IC lines.
        ''' </summary>
        Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of JobLineType) = RegisterProperty(Of JobLineType)(Function(c) c.AccountType)
        Public Property AccountType() As JobLineType Implements IJobTransactionLine.AccountType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(ByVal value As JobLineType)
                SetProperty(_AccountTypeProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)
        Public Property Account() As Integer Implements IJobTransactionLine.Account
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _Account2Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account2)
        Public Property Account2() As Integer Implements IJobTransactionLine.Account2
            Get
                Return GetProperty(_Account2Property)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_Account2Property, value)
            End Set
        End Property
        Protected Shared ReadOnly _AssemblyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Assembly)
        Public Property Assembly() As Integer Implements IJobTransactionLine.Assembly
            Get
                Return GetProperty(_AssemblyProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AssemblyProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Position in the parent list counted from 1, found by IndexOf on every read, so it shifts
        ''' when earlier lines are removed or reordered. A detached line reports Int32.MaxValue,
        ''' which places it after every listed line when the stock helpers count only lines numbered
        ''' below a given one.
        ''' </summary>
        Public ReadOnly Property LineNo() As Integer Implements IJobTransactionLine.LineNo
            Get
                If Parent Is Nothing Then
                    Return Int32.MaxValue
                Else
                    Return DirectCast(Parent, IList).IndexOf(Me) + 1
                End If
            End Get
        End Property
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public Property Notes() As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _MarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Markup)
        Public Property Markup() As Decimal Implements IJobTransactionLine.Markup
            Get
                Return GetProperty(_MarkupProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Markup is a percentage kept to two places, rounded half away from zero: 12.345
                ' is stored as 12.35 and -12.345 as -12.35. Rules that set it with LoadProperty
                ' skip this setter and round to four places instead.
                SetProperty(_MarkupProperty, Decimal.Round(value, 2, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public Property Charge() As Decimal Implements IJobTransactionLine.Charge
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Charge is rounded to the base currency's decimals, whereas Cost below uses the
                ' line's own currency. With two decimals, 10.005 is stored as 10.01.
                SetProperty(_ChargeProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
        Public Property Cost() As Decimal Implements IJobTransactionLine.Cost
            Get
                Return GetProperty(_CostProperty)
            End Get
            Set(ByVal value As Decimal)
                ' CurrencyDetails may be overridden by a foreign-currency line, so Cost keeps that
                ' currency's precision; BaseCost converts it later.
                SetProperty(_CostProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Protected Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentre)
        Public Property CostCentre() As Integer Implements IJobTransactionLine.CostCentre
            Get
                Return GetProperty(_CostCentreProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostCentreProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _StageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Stage)
        Public Property Stage() As Integer Implements IJobTransactionLine.Stage
            Get
                Return GetProperty(_StageProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StageProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public Property Description() As String Implements IJobTransactionLine.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
        Public Property Location() As Integer Implements IJobTransactionLine.Location
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        Public Property UnitOfMeasure() As Integer Implements IJobTransactionLine.UnitOfMeasure
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public Property Quantity() As Decimal Implements IJobTransactionLine.Quantity
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Quantity is kept to four places. Setting it runs the quantity rules from
                ' AddBusinessRules: totals and the zero check at priority 0, then tax at priority
                ' 5.
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public ReadOnly Property Project() As Integer Implements IJobTransactionLine.Project
            Get
                ' With no line-list parent the Integer result of Nothing is 0. Otherwise the
                ' project id is read from the root transaction's job details.
                If Not TypeOf Parent Is IJobTransactionLineList Then Return Nothing
                Return DirectCast(Parent, IJobTransactionLineList).RootParent.JobDetails.ProjectId
            End Get
        End Property

        Public ReadOnly Property BaseQuantity() As Decimal Implements IJobTransactionLine.BaseQuantity
            Get
                ' Example: a quantity of 2.5 with a factor of 12 gives a base quantity of 30.0000.
                ' With the default factor of 1 it equals the quantity rounded to four places.
                Return Decimal.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property
        ''' <summary>
        ''' The base class assumes no unit conversion. The value multiplies Quantity in BaseQuantity
        ''' and divides the product stock figures in the Qty properties.
        ''' </summary>
        Public Overridable ReadOnly Property UnitOfMeasureFactor() As Decimal Implements IJobTransactionLine.UnitOfMeasureFactor
            Get
                Return 1
            End Get
        End Property

        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        ''' <summary>
        ''' Tax is read-only and filled only by CalculateTax through LoadProperty, in the line's
        ''' currency; BaseTax holds the same tax worked on BaseCost.
        ''' </summary>
        Public ReadOnly Property Tax() As Decimal Implements IJobTransactionLine.Tax
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public Property TaxCode() As Integer Implements IJobTransactionLine.TaxCode
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public Property TransactionNumber() As String Implements IJobTransactionLine.TransactionNumber
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TransactionNumberProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupReference)
        Public Property GroupReference() As String Implements IJobTransactionLine.GroupReference
            Get
                Return GetProperty(_GroupReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupReferenceProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public Property Reference() As String Implements IJobTransactionLine.Reference
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCategory)
        Public Property CostCategory() As Integer Implements IJobTransactionLine.CostCategory
            Get
                Return GetProperty(_CostCategoryProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostCategoryProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.UnitCharge)
        Public Property UnitCharge() As Decimal Implements IJobTransactionLine.UnitCharge
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Unit values keep four places, so a totals rule multiplying them by quantity
                ' still has precision left before rounding to currency decimals.
                SetProperty(_UnitChargeProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Public Property UnitCost() As Decimal Implements IJobTransactionLine.UnitCost
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_UnitCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Protected Shared ReadOnly _SourceDocumentIdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.SourceDocumentId)
        Public Property SourceDocumentId() As Integer Implements IJobTransactionLine.SourceDocumentId
            Get
                Return GetProperty(_SourceDocumentIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SourceDocumentIdProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SourceDocumentType)
        Public Property SourceDocumentType() As String Implements IJobTransactionLine.SourceDocumentType
            Get
                Return GetProperty(_SourceDocumentTypeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SourceDocumentTypeProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _SourceDocumentNumberProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SourceDocumentNumber)
        Public Property SourceDocumentNumber() As String Implements IJobTransactionLine.SourceDocumentNumber
            Get
                Return GetProperty(_SourceDocumentNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SourceDocumentNumberProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.SourceLineId)
        Public Property SourceLineId() As Integer Implements IJobTransactionLine.SourceLineId
            Get
                Return GetProperty(_SourceLineIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SourceLineIdProperty, value)
            End Set
        End Property

        Public ReadOnly Property Currency() As Integer Implements IJobTransactionLine.Currency
            Get
                ' The currency id follows CurrencyDetails, so it is the base currency unless a
                ' derived line overrides that property.
                Return CurrencyDetails.Id
            End Get
        End Property
        Public ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo Implements IJobTransactionLine.BaseCurrencyDetails
            Get
                ' Read from the user default manager on every access, never stored on the line.
                Return UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property
        Public Overridable ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements IJobTransactionLine.CurrencyDetails
            Get
                ' Defaults to the base currency, which makes UseForeignExchange false unless a
                ' derived line supplies another currency.
                Return BaseCurrencyDetails
            End Get
        End Property
        ''' <summary>
        ''' The rate divides foreign amounts into base ones (BaseCost = Cost / ExchangeRate).
        ''' Changing it reruns CostCategoryChanged and CalculateTax at priority 5.
        ''' </summary>
        Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
        Public Property ExchangeRate() As Decimal Implements IJobTransactionLine.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ExchangeRateIsFixed)
        Public Property ExchangeRateIsFixed() As Boolean Implements IJobTransactionLine.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(ByVal value As Boolean)
                ' SuppressException makes a write without permission do nothing instead of
                ' throwing, so PopulateLineData can copy this flag unconditionally.
                SetProperty(_ExchangeRateIsFixedProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property
        Protected Shared ReadOnly _SystemExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SystemExchangeRate)
        Public Property SystemExchangeRate() As Decimal Implements IJobTransactionLine.SystemExchangeRate
            Get
                Return GetProperty(_SystemExchangeRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_SystemExchangeRateProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Override this function if you wish to implement different cost categories
        ''' for specific jobs
        ''' </summary>
        Public Overridable ReadOnly Property AllowedBaseCostCategories() As IEnumerable(Of BaseCostCategory) Implements IJobTransactionLine.AllowedBaseCostCategories
            Get
                ' A new list is built on every read. ValidCostCategory, SetDefaultCostCategory and
                ' Child_Create(source) all consult it, so an override changes validation and
                ' defaulting together.
                Return New List(Of BaseCostCategory) From _
                {
                   BaseCostCategory.Equipment, _
                   BaseCostCategory.Purchases, _
                   BaseCostCategory.Subcontractor
                }
            End Get
        End Property

        Protected Shared ReadOnly _BaseTaxProperty As _
            PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseTax)
        ''' <summary>
        ''' Returns the base tax converted
        ''' </summary>
        Friend ReadOnly Property BaseTax() As Decimal Implements IJobTransactionLine.BaseTax
            Get
                ' Filled only by CalculateTax, from BaseCost at the base currency's decimals.
                Return GetProperty(_BaseTaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the unit cost converted (if required) to the base currency
        ''' </summary>
        Friend ReadOnly Property BaseUnitCost() As Decimal Implements IJobTransactionLine.BaseUnitCost
            Get
                ' Uses SafeDivide, as base cost does, since the rate may be zero. Example: unit
                ' cost 10 at rate 0.8 gives 12.5000.
                Return Math.Round(DecimalExtensions.SafeDivide(Me.UnitCost, Me.ExchangeRate), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property
        Public ReadOnly Property BaseCost() As Decimal Implements IJobTransactionLine.BaseCost
            Get
                ' Example: a cost of 50 at a rate of 2 gives 25, then rounded to the base
                ' currency's decimals, so 25.00 with two places.
                Return DecimalExtensions.SafeDivide(Me.Cost, Me.ExchangeRate) _
                .Round(BaseCurrencyDetails.Decimals)
            End Get
        End Property
        Protected Shared ReadOnly _StockValueProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.StockValue)
        Friend ReadOnly Property StockValue() As Decimal
            Get
                Return GetProperty(_StockValueProperty)
            End Get
        End Property
        Protected ReadOnly Property RootParent() As IJobTransaction
            Get
                ' A line reaches its transaction only through an IJobTransactionLineList parent. A
                ' detached line gets Nothing, and most rules and helpers return early in that
                ' case.
                If TypeOf Parent Is IJobTransactionLineList Then Return DirectCast(Parent, IJobTransactionLineList).RootParent
                Return Nothing
            End Get
        End Property

        Protected ReadOnly Property ParentProcessed() As Boolean
            Get
                ' The Boolean result of Nothing is False, so a detached line counts as not
                ' processed.
                If TypeOf Parent Is IJobTransactionLineList Then Return CType(Me.RootParent, IProcessable).IsProcessed
                Return Nothing
            End Get
        End Property
        Public Overridable ReadOnly Property UseForeignExchange() As Boolean Implements IJobTransactionLine.UseForeignExchange
            Get
                ' Foreign exchange applies only when the currency details are valid and differ
                ' from the base currency.
                Return Me.CurrencyDetails.IsValid AndAlso _
                Not Me.CurrencyDetails.IsBaseCurrency
            End Get
        End Property
        Public ReadOnly Property CostCentreDetails() As CostCentreDetailInfo
            Get
                ' The details properties resolve their ids through DetailInfoCache on each read
                ' rather than keeping a reference on the line.
                Return DetailInfoCache.GetCache.GetObject(Of CostCentreDetailInfo)(Me.CostCentre)
            End Get
        End Property
        Public ReadOnly Property StageDetails() As StageDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of StageDetailInfo)(Me.Stage)
            End Get
        End Property
        Protected Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourRate)
        Public Property LabourRate() As Integer Implements IJobTransactionLine.LabourRate
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LabourRateProperty, value)
            End Set
        End Property
        Public ReadOnly Property LabourRateDetails() As LabourRateDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourRateDetailInfo)(Me.LabourRate)
            End Get
        End Property
        Protected Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourType)
        Public Property LabourType() As Integer Implements IJobTransactionLine.LabourType
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LabourTypeProperty, value)
            End Set
        End Property
        Public ReadOnly Property LabourTypeDetails() As LabourTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourTypeDetailInfo)(Me.LabourType)
            End Get
        End Property
        Public ReadOnly Property CostCategoryDetails() As CostCategoryDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(Me.CostCategory)
            End Get
        End Property
        Public ReadOnly Property LocationIsValid() As Boolean Implements IJobTransactionLine.LocationIsValid
            Get
                ' Only Error-severity broken rules on Location count. A warning or information
                ' message there still leaves the location valid.
                Return Me.BrokenRulesCollection.FirstOrDefault(Function(o) o.Property = "Location" AndAlso o.Severity = RuleSeverity.Error) Is Nothing
            End Get
        End Property
        Protected Shared ReadOnly _BaseQuantityManufactureProperty As PropertyInfo(Of Decimal) = _
                RegisterProperty(Of Decimal)(Function(c) c.BaseQuantityManufacture)
        Public Property BaseQuantityManufacture() As Decimal Implements IJobTransactionLine.BaseQuantityManufacture
            Get
                Return GetProperty(_BaseQuantityManufactureProperty)
            End Get
            Friend Set(ByVal value As Decimal)
                ' The Friend setter uses LoadProperty, so no rules run. GenerateMaterials and
                ' ResetQuantityManufacture set this value the same way.
                LoadProperty(_BaseQuantityManufactureProperty, value)
            End Set
        End Property
#End Region

#Region "Calculated Properties"
        Public ReadOnly Property QtyAvailable() As Decimal?
            Get
                If CheckQtyInfoProvided() Then
                    ' Example: 120 units available at the location with a unit-of-measure factor
                    ' of 12 shows as 10.0000 in the line's unit.
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockAvailable(Location) / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property QtyBackOrder() As Decimal?
            Get
                If CheckQtyInfoProvided() Then
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockOnSalesOrder(Location) / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property QtyFree() As Decimal?
            Get
                If CheckQtyInfoProvided() Then
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockFree(Location) / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property QtyNet() As Decimal?
            Get
                If CheckQtyInfoProvided() Then
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockNet(Location) / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property QtyManufacturable() As Decimal?
            Get
                ' Manufacturable stock is shown only for products that are assemblies; any other
                ' product gives Nothing even when the other quantity checks pass.
                If CheckQtyInfoProvided() AndAlso DirectCast(Me, IProductDetail).ProductDetails.IsAssembly Then
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockManufacturable(Location) / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property TotalQtyAvailable() As Decimal?
            Get
                ' The total variants pass True, so no location is needed, and they ask the product
                ' for stock across all locations.
                If CheckQtyInfoProvided(True) Then
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockAvailable() / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property TotalQtyBackOrder() As Decimal?
            Get
                If CheckQtyInfoProvided(True) Then
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockOnSalesOrder() / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property TotalQtyFree() As Decimal?
            Get
                If CheckQtyInfoProvided(True) Then
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockFree() / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property TotalQtyNet() As Decimal?
            Get
                If CheckQtyInfoProvided(True) Then
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockNet() / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property TotalQtyManufacturable() As Decimal?
            Get
                If CheckQtyInfoProvided(True) AndAlso DirectCast(Me, IProductDetail).ProductDetails.IsAssembly Then
                    Return (DirectCast(Me, IProductDetail).ProductDetails.GetStockManufacturable() / UnitOfMeasureFactor) _
                    .Round(4)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property AccountCode() As String
            Get
                Select Case AccountType
                    Case JobLineType.GL, JobLineType.CB
                        ' The label is the code followed by the description in brackets, for
                        ' example "1000 (Bank)". Each branch falls back to an empty string when
                        ' the line does not expose the matching details interface or the details
                        ' are missing.
                        Dim accountDetail As AccountDetailInfo = TryCast(Me, IAccountDetail)?.AccountDetails

                        AccountCode = If(accountDetail Is Nothing, _
                         String.Empty, _
                         String.Format("{0} ({1})", accountDetail.Code, accountDetail.Description))
                    Case JobLineType.IC
                        Dim productDetail As ProductDetailInfo = TryCast(Me, IProductDetail)?.ProductDetails
                        AccountCode = If(productDetail Is Nothing, _
                          String.Empty, _
                          String.Format("{0} ({1})", productDetail.Code, productDetail.Description))
                    Case JobLineType.LB
                        Dim staffDetail As StaffDetailInfo = TryCast(Me, IStaffDetail)?.StaffDetails
                        AccountCode = If(staffDetail Is Nothing, _
                         String.Empty, _
                         String.Format("{0} ({1} {2})", staffDetail.Code, staffDetail.FirstName, staffDetail.LastName))
                    Case JobLineType.CR
                        ' Creditor lines look the supplier up in the cache by Account, because the
                        ' line exposes no supplier details interface.
                        Dim supplierDetail As SupplierDetailInfo = DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(Me.Account)
                        AccountCode = If(supplierDetail Is Nothing, _
                          String.Empty, _
                          String.Format("{0} ({1})", supplierDetail.Code, supplierDetail.Name))
                    Case Else
                        AccountCode = String.Empty
                End Select
            End Get
        End Property
        Public ReadOnly Property Account2Code() As String
            Get
                ' Only creditor lines show a second code, taken from the product details, so
                ' Account2 there holds a product.
                Select Case AccountType
                    Case JobLineType.CR
                        Dim productDetail As ProductDetailInfo = TryCast(Me, IProductDetail)?.ProductDetails
                        Account2Code = If(productDetail Is Nothing, _
                         String.Empty, _
                         String.Format("{0} ({1})", productDetail.Code, productDetail.Description))
                    Case Else
                        Account2Code = String.Empty
                End Select
            End Get
        End Property
#End Region

#Region "Methods"
        Private Function CheckQtyInfoProvided(Optional ByVal isTotal As Boolean = False) As Boolean
            ' Stock figures are offered only when the line carries product details, has a root
            ' parent and a unit of measure, and has a location (unless totals are requested). The
            ' parent must also be unprocessed or open to write after processing, and the product
            ' must diminish stock. The AndAlso chain stops early, so product details are read
            ' last.
            Return TypeOf (Me) Is IProductDetail AndAlso RootParent IsNot Nothing AndAlso _
                                   Me.UnitOfMeasure > 0 AndAlso (Me.Location > 0 OrElse isTotal) AndAlso _
                                   (Not CType(RootParent, IProcessable).IsProcessed OrElse RootParent.AllowWriteAfterProcess) AndAlso _
                                   DirectCast(Me, IProductDetail).ProductDetails.IsDiminishingStock

        End Function
        Friend Sub RunLineValidationRefreshRules()
            ' Runs the rules in the OnFetch state. In that state the rules that recompute amounts
            ' return without acting, while validations such as cost centre and stage still report.
            Me.CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Exposed only through the interface, so callers holding an IJobTransactionLine can
        ''' revalidate a new line without touching the rule-state API.
        ''' </summary>
        Private Sub ValidateNewLine() Implements IJobTransactionLine.ValidateNewLine
            RunLineValidationRefreshRules()
        End Sub

        Protected Overridable Function GetClonedForeignExchangeObject() As ForeignExchange Implements IJobTransactionLine.GetClonedForeignExchangeObject
            ' No foreign exchange object in the base line; currency-aware lines override this.
            Return Nothing
        End Function

        Public Sub TemplatePopulateLineData(ByVal line As JobEstimateTemplateLine, ByVal template As JobEstimateTemplate) Implements IJobTransactionLine.TemplatePopulateLineData
            'Set standard items on the line
            Dim updateCharge As Boolean = template.IsFixedCharge OrElse Me.AccountType = JobLineType.CR OrElse Me.AccountType = JobLineType.CR
            Dim updateCost As Boolean = template.IsFixedCost OrElse Me.AccountType = JobLineType.CR OrElse Me.AccountType = JobLineType.CR
            Dim updateCostCategory As Boolean = (Not updateCharge OrElse line.AccountType = JobLineType.LB)
            ' Inside BypassPropertyChecks the assignments run no rules. The amounts and categories
            ' that need rules are set after the block.
            Using BypassPropertyChecks
                Account = line.Account
                Description = line.Description
                Quantity = line.Quantity
                Notes = line.Notes
                ' The template line's id is kept as the source line id, linking the new line back
                ' to its template.
                SourceLineId = line.Id

                Dim exProperty As IExtendedProperty = TryCast(Me, IExtendedProperty)
                If exProperty IsNot Nothing Then exProperty.ExtendedProperties.CopyExtendedProperties(line)

                ' In this class CanWriteProperty returns False for Account2, Location,
                ' UnitOfMeasure, TransactionNumber, Reference, GroupReference, LabourType,
                ' LabourRate and TaxCode. These guarded copies therefore take effect only where a
                ' derived line's override allows them.
                If CanWriteProperty("Account2") Then Account2 = line.Account2
                ' When the cost is not imposed, Location becomes 0 (the Integer value of Nothing)
                ' here. It is set again after the block so its rules run.
                If CanWriteProperty("Location") Then Location = If(updateCost, line.Location, Nothing)
                If CanWriteProperty("UnitOfMeasure") Then UnitOfMeasure = line.UnitOfMeasure
                If CanWriteProperty("CostCentre") Then Me.CostCentre = line.CostCentre
                If CanWriteProperty("Stage") Then Me.Stage = line.Stage
                ' The placeholder -1 makes the later assignment of the template category differ
                ' from the current value, so that assignment counts as a change and fires the
                ' category rules.
                If CanWriteProperty("CostCategory") Then Me.CostCategory = If(updateCostCategory, -1, line.CostCategory)
                If CanWriteProperty("TransactionNumber") Then TransactionNumber = line.TransactionNumber
                If CanWriteProperty("Reference") Then Reference = line.Reference
                If CanWriteProperty("GroupReference") Then GroupReference = line.GroupReference
                If CanWriteProperty("LabourType") Then LabourType = line.LabourType
                If CanWriteProperty("LabourRate") Then Me.LabourRate = line.LabourRate
                If CanWriteProperty("TaxCode") Then TaxCode = line.TaxCode
            End Using

            ' These assignments run outside the bypass, so setting UnitCost fires UnitCostUpdated,
            ' which recomputes Cost as UnitCost × Quantity.
            If CanWriteProperty("Cost") AndAlso updateCost Then
                'Set unit cost - will work out totals
                Me.UnitCost = line.UnitCost
            ElseIf CanWriteProperty("Location") AndAlso Not updateCost Then
                'Set location - will work out average cost
                Me.Location = line.Location
            End If

            If CanWriteProperty("Charge") Then
                'The first logic step will calculate the charge based on category margin/labour markup.
                If updateCharge Then

                    ' Setting the unit charge fires UnitChargeUpdated, which recomputes Charge
                    ' and, since the rule fires for UnitCharge itself, the markup.
                    Me.UnitCharge = line.UnitCharge
                End If
            End If
            If CanWriteProperty("CostCategory") Then
                ' Set last, so CostCategoryChanged recomputes charge, markup and unit charge from
                ' the final quantity and cost.
                If updateCostCategory Then Me.CostCategory = line.CostCategory
            End If
        End Sub
        Public Sub PopulateLineData(ByVal source As IJobTransaction, ByVal parentType As Type, ByVal line As IJobTransactionLine) Implements IJobTransactionLine.PopulateLineData
            'Populate the default information
            Using Me.BypassPropertyChecks
                ' Everything is copied without rules, so a copied amount is taken as it stands
                ' rather than recomputed from units. The single rule pass comes at the end, in
                ' OnFetch state.
                Me.Account = line.Account
                Me.Account2 = line.Account2
                Me.Assembly = line.Assembly
                Me.Description = line.Description
                Me.Quantity = line.Quantity
                Me.Notes = line.Notes
                Me.SourceDocumentId = source.TransactionId
                Me.SourceDocumentNumber = source.TransactionNumber
                ' The source type is recorded as the runtime class name of the source transaction,
                ' not as a fixed code.
                Me.SourceDocumentType = source.GetType.Name
                Me.SourceLineId = line.Id
                Me.Location = line.Location
                Me.UnitOfMeasure = line.UnitOfMeasure
                Me.CostCentre = line.CostCentre
                Me.Stage = line.Stage
                Me.CostCategory = line.CostCategory

                Me.TransactionNumber = line.TransactionNumber
                Me.Reference = line.Reference
                Me.GroupReference = line.GroupReference

                'Handle foreign
                If line.UseForeignExchange Then
                    ' The fixed-rate flag and rate are copied only from lines that use foreign
                    ' exchange. A floating rate is left for the line's own logic.
                    Me.ExchangeRateIsFixed = line.ExchangeRateIsFixed
                    If Me.ExchangeRateIsFixed Then
                        Me.ExchangeRate = line.ExchangeRate
                        ' CostCategoryChanged is called directly here because the bypass stops the
                        ' exchange rate rule from firing. Its charge, unit charge and markup are
                        ' overwritten by the copies that follow.
                        CostCategoryChanged(Me, New Csla.Validation.RuleArgs(_ExchangeRateIsFixedProperty))
                    End If
                End If
                Me.LabourRate = line.LabourRate
                Me.LabourType = line.LabourType
                ' These copies run after the exchange-rate handling on purpose, so the source
                ' line's exact amounts win over anything recalculated above.
                Me.Cost = line.Cost
                Me.UnitCost = line.UnitCost
                Me.Charge = line.Charge
                Me.UnitCharge = line.UnitCharge
                Me.Markup = line.Markup
                Me.TaxCode = line.TaxCode
                ' Revalidates while still inside the bypass. OnFetch leaves the copied amounts
                ' untouched while cost centre, stage and similar checks report.
                Me.RunLineValidationRefreshRules()
            End Using
        End Sub
        ''' <summary>
        ''' Hooks that fill the lists returned by TaxPostings and CashTaxPostings; the base line
        ''' adds nothing, so both lists are empty unless a derived line overrides them.
        ''' </summary>
        Protected Overridable Sub AddTaxPostings(ByVal Postings As List(Of IPostTaxTransactionLine))
            'Mu default behaviour is to do nothing
        End Sub
        Protected Overridable Sub AddCashTaxPostings(ByVal Postings As List(Of IPostTaxTransactionLine))
            'Mu default behaviour is to do nothing
        End Sub

#Region "Can Write Property"
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' These names are always refused here before the base check is consulted. A derived
            ' line must override this method to make any of them writable.
            If propertyName.Equals(_LocationProperty.Name) OrElse _
            propertyName.Equals(_UnitOfMeasureProperty.Name) Then Return False

            If propertyName.Equals(_TransactionNumberProperty.Name) OrElse _
           propertyName.Equals(_GroupReferenceProperty.Name) OrElse _
           propertyName.Equals(_ReferenceProperty.Name) Then Return False

            If propertyName.Equals(_TaxCodeProperty.Name) Then Return False

            If propertyName.Equals(_LabourRateProperty.Name) OrElse _
           propertyName.Equals(_LabourTypeProperty.Name) Then Return False

            If propertyName.Equals(_Account2Property.Name) Then Return False

            ' Tracking and Materials are matched by literal name because their properties are
            ' declared on derived lines, not here.
            If propertyName.Equals("Tracking") Then Return False

            If propertyName.Equals("Materials") Then Return False

            Return MyBase.CanWriteProperty(propertyName)
        End Function
#End Region

#End Region

#Region "Rule Handling"
        Protected Overrides Sub OnPropertyChanging(ByVal propertyName As String)
            ' The tracking flag brackets a change to Tracking: set before the change notification
            ' and cleared after it, so code reacting in between can tell a tracking edit is under
            ' way.
            If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals("Tracking") Then DirectCast(Me, ITrackingTransactionLine).TrackingIsChanging = True
            MyBase.OnPropertyChanging(propertyName)
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
            If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals("Tracking") Then DirectCast(Me, ITrackingTransactionLine).TrackingIsChanging = False
            MyBase.OnPropertyChanged(propertyName)
        End Sub

        ''' <summary>
        ''' Lower priority numbers run first. The processed check (-5) runs first, then sign and tax
        ''' code checks (-1), then the amount updates (0), then markup and category validity (1),
        ''' category recalculation (2), and finally tax and exchange-rate driven recalculation (5),
        ''' which see the totals already updated.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Add validation rules
            MyBase.AddBusinessRules()

            For Each prop As IPropertyInfo In FieldManager.GetRegisteredProperties
                ' Registered on every property, so a processed, write-locked parent stops all
                ' later rules for whichever property changes.
                ValidationRules.AddRule(Of T)(AddressOf PreventValidationRulesWhenProcessed, prop, -5)
            Next

            ValidationRules.AddRule(Of T)(AddressOf HasLicenseValidated, _AccountTypeProperty)
            ValidationRules.AddRule(Of T)(AddressOf CostUpdated, _CostProperty, 0)
            ValidationRules.AddRule(Of T)(AddressOf UnitCostUpdated, _UnitCostProperty, 0)
            ValidationRules.AddRule(Of T)(AddressOf ChargeUpdated, _ChargeProperty, 0)
            ValidationRules.AddRule(Of T)(AddressOf MarkupUpdated, _MarkupProperty, 1)
            ValidationRules.AddRule(Of T)(AddressOf UnitChargeUpdated, _UnitChargeProperty, 0)

            ' A quantity change recalculates Charge and Cost from the unit values, not the other
            ' way round, so unit prices stay fixed as quantity moves.
            ValidationRules.AddRule(Of T)(AddressOf CalculateTotals, _QuantityProperty, 0)

            ValidationRules.AddRule(Of T)(AddressOf ValidCostCentre, _CostCentreProperty, 0)
            ValidationRules.AddRule(Of T)(AddressOf ValidStage, _StageProperty, 0)

            ' CostCategoryChanged is shared by two triggers: the category (after ValidCostCategory
            ' at 1) and the exchange rate (at 5, alongside tax).
            ValidationRules.AddRule(Of T)(AddressOf CostCategoryChanged, _CostCategoryProperty, 2)
            ValidationRules.AddRule(Of T)(AddressOf ValidCostCategory, _CostCategoryProperty, 1)
            ValidationRules.AddRule(Of T)(AddressOf CostCategoryChanged, _ExchangeRateProperty, 5)
            ' CheckSign runs before CostUpdated and ChargeUpdated. When the sign is wrong it stops
            ' processing, so no unit or markup values are derived from the bad amount.
            ValidationRules.AddRule(Of T)(AddressOf CheckSign, _CostProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf CheckSign, _ChargeProperty, -1)

            ' Tax is recomputed after every change that moves Cost or BaseCost, always at the last
            ' priority so it uses the updated figures.
            ValidationRules.AddRule(Of T)(AddressOf CalculateTax, _TaxCodeProperty, 5)
            ValidationRules.AddRule(Of T)(AddressOf CalculateTax, _QuantityProperty, 5)
            ValidationRules.AddRule(Of T)(AddressOf CalculateTax, _CostProperty, 5)
            ValidationRules.AddRule(Of T)(AddressOf CalculateTax, _UnitCostProperty, 5)
            ValidationRules.AddRule(Of T)(AddressOf CalculateTax, _ExchangeRateProperty, 5)
            ValidationRules.AddRule(Of T)(AddressOf QuantityCannotBeZero, _QuantityProperty, 0)

            ValidationRules.AddRule(Of T)(AddressOf CommonRules.ValidTaxCode, _TaxCodeProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf CommonRules.ValidJobLabourRate, _LabourRateProperty, 0)

        End Sub

        Protected Sub GenerateMaterials()
            ' percentageComplete is false for a job-cost line with positive quantity and for a
            ' non-job-cost line with negative quantity. Otherwise it is true: job-cost returns,
            ' and non-job-cost lines with positive quantity.
            Dim percentageComplete = If((Me.RootParent.TransactionType = TransactionType.JobCost AndAlso Me.Quantity > 0) OrElse _
                                        (Me.RootParent.TransactionType <> TransactionType.JobCost AndAlso Me.Quantity < 0), 0, 1) = 1
            Dim completeAssembly As AssemblyDetailInfo = DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(Me.Assembly)
            ' Materials are generated only for a non-zero quantity of an assembly that can be
            ' manufactured on delivery and does not allow negative stock. Any other case clears
            ' them in the Else branch.
            If completeAssembly.CanManufacture AndAlso completeAssembly.CanManufactureOnDelivery _
            AndAlso Not completeAssembly.ProductDetails.AllowNegativeStock AndAlso Me.Quantity <> 0 Then

                Dim baseQuantity As Decimal = Me.BaseQuantity
                Dim materialQty As Decimal = baseQuantity
                If Not percentageComplete Then
                    Dim stockOnHand = completeAssembly.ProductDetails.GetStockOnHand(Me.Location)

                    If completeAssembly.IsCurrentVersion Then
                        ' Needed to manufacture = -(on hand - used by earlier lines + already
                        ' manufactured by earlier lines - this line). Example: on hand 5, used 2,
                        ' manufactured 0, base quantity 10 gives 5 - 2 + 0 - 10 = -7, negated to
                        ' 7. With 20 on hand it gives -8 and later clears materials.
                        materialQty = stockOnHand - Me.GetStockUsedForLocation(Me.Location, Me.LineNo) + _
                                                    Me.GetStockOnManufactureForLocation(Me.Location, Me.LineNo) - _
                                                    baseQuantity

                        materialQty = materialQty * -1
                    End If
                End If
                ' Never build more than the line itself needs. For an assembly that is not the
                ' current version, materialQty stays at the full base quantity.
                If materialQty > baseQuantity Then materialQty = baseQuantity

                If percentageComplete Then
                    ' On this path materialQty equals the signed base quantity, so only a negative
                    ' quantity qualifies. For example, a job-cost quantity of -3 requests 3 and
                    ' stores 3, unless 3 is already recorded.
                    If materialQty < 0 AndAlso Math.Abs(materialQty) <> Math.Abs(Me.BaseQuantityManufacture) Then
                        'Remove the sign and pass the quantity required
                        DirectCast(Me.RootParent, IMaterials).Materials.GenerateMaterials(Me, -1, percentageComplete, Math.Abs(materialQty))
                        LoadProperty(_BaseQuantityManufactureProperty, Math.Abs(materialQty))
                    End If
                Else
                    ' Regenerates only when the needed amount changed from the recorded one, which
                    ' avoids rebuilding materials on every pass.
                    If materialQty > 0 AndAlso materialQty <> Me.BaseQuantityManufacture Then
                        DirectCast(Me.RootParent, IMaterials).Materials.GenerateMaterials(Me, -1, percentageComplete, Math.Abs(materialQty))
                        LoadProperty(_BaseQuantityManufactureProperty, materialQty)
                    ElseIf materialQty <= 0 Then
                        DirectCast(Me.RootParent, IMaterials).Materials.ClearMaterials(Me.Id)
                        LoadProperty(_BaseQuantityManufactureProperty, 0)
                    End If
                End If

            Else
                ' Also reached for a zero quantity, so clearing a line's quantity removes its
                ' materials and resets the recorded amount.
                DirectCast(Me.RootParent, IMaterials).Materials.ClearMaterials(Me.Id)

                LoadProperty(_BaseQuantityManufactureProperty, 0)
            End If
        End Sub
        Protected Function GetStockOnManufactureForLocation(ByVal locationId As Integer, Optional ByVal lineNo As Integer = Int32.MaxValue) As Decimal
            ' Totals what earlier lines (LineNo below the given one) of the same product and
            ' location already plan to manufacture, ignoring this line and negative values. The
            ' default Int32.MaxValue covers every other line.
            Return If(RootParent Is Nothing, 0, RootParent.TransactionLines.Cast(Of IJobTransactionLine).Where( _
                  Function(obj) obj.Id <> Me.Id AndAlso obj.LineNo < lineNo AndAlso obj.Location = locationId AndAlso obj.AccountType = JobLineType.IC AndAlso obj.Account = Me.Account AndAlso obj.BaseQuantityManufacture >= 0).ToList _
                  .Sum(Function(obj) obj.BaseQuantityManufacture)
                  )
        End Function
        Protected Overridable Function GetStockUsedForLocation(ByVal locationId As Integer, Optional ByVal lineNo As Integer = Int32.MaxValue) As Decimal
            ' Totals the base quantity of earlier matching lines, each worked as quantity × factor
            ' rounded to four places. The matching lines are read through IMaterialsLine.
            Return If(RootParent Is Nothing, 0, RootParent.TransactionLines.Cast(Of IJobTransactionLine).Where( _
                 Function(obj) obj.Id <> Me.Id AndAlso obj.LineNo < lineNo AndAlso obj.Location = locationId AndAlso obj.AccountType = JobLineType.IC AndAlso obj.Account = Me.Account).Cast(Of IMaterialsLine).ToList _
                 .Sum(Function(obj) (obj.Quantity * obj.UnitOfMeasureFactor).Round(4)) _
                 )
        End Function
#End Region

#Region "Validation"
        ''' <summary>
        ''' Reset quantity manufact in case their is an invalid lookup value
        ''' </summary>
        Protected Shared Function ResetQuantityManufacture(ByVal target As T, ByVal e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.RootParent.AutoGeneratedTransaction Then Return True
            Dim returned As Boolean = target.Quantity < 0
            Select Case target.RuleState
                Case ValidationRuleState.Normal
                    Dim assembly As AssemblyDetailInfo = DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(target.Assembly)
                    ' In the Normal state the amount is zeroed when a non-return already has
                    ' enough stock on hand for the current assembly version, when the current
                    ' version has serial or lot tracked components, or when a non-return product
                    ' allows negative stock.
                    If Not returned AndAlso assembly.IsCurrentVersion AndAlso assembly.ProductDetails.GetStockOnHand(target.Location) >= target.BaseQuantity Then
                        target.LoadProperty(_BaseQuantityManufactureProperty, 0)
                    ElseIf assembly.IsCurrentVersion AndAlso assembly.Components.Any(Function(comp) comp.ProductDetails.IsSerialTracked OrElse comp.ProductDetails.IsLotTracked) Then
                        'the join line info will be stripped, load it to 0 so we can calculate correct values
                        target.LoadProperty(_BaseQuantityManufactureProperty, 0)
                    ElseIf Not returned AndAlso assembly.ProductDetails.AllowNegativeStock Then
                        target.LoadProperty(_BaseQuantityManufactureProperty, 0)
                    End If
                Case ValidationRuleState.OnFetch
                    ' On fetch the amount is always reset, so GenerateMaterials rebuilds it from
                    ' the loaded lines.
                    target.LoadProperty(_BaseQuantityManufactureProperty, 0)
            End Select
            Return True
        End Function
        ''' <summary>
        ''' A check that we will issue the correct number of materials 
        ''' </summary>
        Protected Shared Function GenerateMaterials(ByVal target As T, ByVal e As RuleArgs) As Boolean
            ' Removing the assembly clears the line's materials and the recorded amount before any
            ' other check.
            If target.Assembly = 0 Then
                'clear the materials
                Dim materials As IMaterials = DirectCast(target.RootParent, IMaterials)
                If materials Is Nothing Then Return True
                materials.Materials.ClearMaterials(target.Id)
                'load the placehoder back to 0
                target.LoadProperty(_BaseQuantityManufactureProperty, 0)
                Return True
            End If
            If target.RootParent Is Nothing OrElse Not target.LocationIsValid OrElse target.UnitOfMeasure = 0 Then Return True
            If target.RootParent?.AutoGeneratedTransaction Then Return True

            ' Finds the registered property matching the triggering name, so the same rule can
            ' hang on several properties and react only when that one is dirty.
            Dim manufactureProp As IPropertyInfo = target.FieldManager.GetRegisteredProperties.First(Function(prop) prop.Name = e.PropertyName)

            If target.FieldManager.IsFieldDirty(manufactureProp) OrElse target.RuleState = ValidationRuleState.OnFetch Then
                ' Materials are rebuilt on fetch, or when nothing is recorded yet. A non-zero
                ' recorded amount otherwise prevents regeneration here.
                If target.RuleState = ValidationRuleState.OnFetch OrElse target.BaseQuantityManufacture = 0 Then
                    target.GenerateMaterials()
                    ' The product cost update runs right after regeneration and needs the line to
                    ' be an ICJobCostLine.
                    ICJobCostLine.UpdateProductCost(CType(CObj(target), ICJobCostLine), e)
                End If
            End If


            If e.PropertyName.Equals(_QuantityProperty.Name) Then

                ' Nothing is announced when nothing is manufactured or the product allows negative
                ' stock.
                If target.BaseQuantityManufacture = 0 OrElse CType(target, IProductDetail)?.ProductDetails.AllowNegativeStock Then Return True

                e.Severity = RuleSeverity.Information
                ' Example: 7 recorded on a job-cost line with positive quantity reads "7.00
                ' assemblies will be issued"; 2.125 keeps its extra digits as "2.125".
                ' Non-job-cost transactions say "requested".
                e.Description = String.Format("{0:0.00##} assemblies will be {1}", target.BaseQuantityManufacture, _
                                              If(target.RootParent.TransactionType <> TransactionType.JobCost, "requested", _
                                                 If(target.Quantity < 0, "returned", "issued")))
                ' Returning False with Information severity shows the message without making the
                ' line invalid, since CSLA counts only Error severity against validity.
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Tax on the line's cost at its tax code: the foreign figure from Cost into Tax, the base
        ''' figure from BaseCost into BaseTax. Lines without an account keep their tax.
        ''' </summary>
        Protected Shared Function CalculateTax(ByVal target As T, ByVal e As RuleArgs) As Boolean
            ' Skipped during updates and when Tax is not writable, keeping the stored tax.
            If target.RuleState = ValidationRuleState.OnUpdate OrElse Not target.CanWriteProperty(_TaxProperty.Name) Then Return True
            If target.Account > 0 Then
                ' Exclusive tax is worked twice: on Cost at the line currency's decimals, and on
                ' BaseCost at the base currency's decimals.
                target.LoadProperty(_TaxProperty, Core.Transaction.TaxEngine.CalculateExclusiveTax(target.Cost, target.TaxCode, target.CurrencyDetails.Decimals).TotalTax)
                target.LoadProperty(_BaseTaxProperty, Core.Transaction.TaxEngine.CalculateExclusiveTax(target.BaseCost, target.TaxCode, target.BaseCurrencyDetails.Decimals).TotalTax)
            End If
            Return True
        End Function

        Private Shared Function CalculateTotals(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.RuleState
                Case ValidationRuleState.Normal, ValidationRuleState.All
                    ' Example: unit charge 12.3456 × quantity 3 = 37.0368, stored as 37.04 with
                    ' two base decimals. Only the Normal and All states recompute.
                    target.LoadProperty(_ChargeProperty, (target.UnitCharge * target.Quantity).Round(target.BaseCurrencyDetails.Decimals))
                    target.LoadProperty(_CostProperty, (target.UnitCost * target.Quantity).Round(target.BaseCurrencyDetails.Decimals))
                    ' Rechecking Charge and Cost in OnFetch state runs their checks, such as
                    ' CheckSign, while ChargeUpdated and CostUpdated stay idle. Otherwise they
                    ' would recompute unit values from the totals just derived.
                    target.CheckRules(ValidationRuleState.OnFetch, _ChargeProperty)
                    target.CheckRules(ValidationRuleState.OnFetch, _CostProperty)
            End Select

            Return True
        End Function

        Private Shared Function PreventValidationRulesWhenProcessed(ByVal target As T, ByVal e As RuleArgs) As Boolean
            ' With no root parent both comparisons yield Nothing, which If treats as false, so
            ' rules keep running for detached lines.
            If CType(target.RootParent, IProcessable)?.IsProcessed = True _
                AndAlso target.RootParent?.AllowWriteAfterProcess = False Then
                e.StopProcessing = True
            End If
            Return True
        End Function

        Private Shared Function CheckSign(ByVal target As T, ByVal e As RuleArgs) As Boolean
            ' The value is read late-bound by property name, which lets one rule serve both Cost
            ' and Charge.
            Dim value As Decimal = Convert.ToDecimal(CallByName(target, e.PropertyName, CallType.Get))
            ' Example: quantity -2 with charge 10 fails. A quantity of 0 accepts any sign, since
            ' both halves then hold for the matching value.
            Dim isOk As Boolean = (target.Quantity <= 0 AndAlso value <= 0) OrElse (target.Quantity >= 0 AndAlso value >= 0)
            e.StopProcessing = Not isOk
            e.Description = "Value must match quantity sign"
            Return isOk
        End Function

        ''' <summary>
        ''' For labour lines only, this rebuilds unit cost, unit charge, charge and markup from the
        ''' labour rate and labour type coefficient. It is skipped on fetch and for detached lines.
        ''' </summary>
        Protected Shared Function LabourRateOrTypeChanged(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.RuleState
                Case ValidationRuleState.OnFetch
                    Return True
            End Select

            If target.RootParent Is Nothing Then Return True

            'Recalculate the unit cost line if wasnt triggered from unit cost
            'When the labour rate changes the unit charge and cost are recalculated but dont need to be marked dirty 
            'in the fiedl manage

            If target.AccountType = JobLineType.LB Then
                Dim labourTypeCoeff As Decimal = 1
                labourTypeCoeff = target.LabourTypeDetails.Coefficient
                If Not e.PropertyName.Equals(_UnitCostProperty.Name) AndAlso Not e.PropertyName.Equals(_CostProperty.Name) Then
                    ' Unit cost is taken from the rate only when the trigger was not UnitCost or
                    ' Cost, so an entered cost is kept. Example: cost rate 30 × coefficient 1.5 =
                    ' 45, and quantity 8 gives 360.
                    target.LoadProperty(_UnitCostProperty, target.LabourRateDetails.CostRate * labourTypeCoeff)
                    target.LoadProperty(_CostProperty, (target.UnitCost * target.Quantity))
                End If
                ' Example: charge rate 40 × coefficient 1.5 gives a unit charge of 60.0000. The
                ' absolute value keeps it positive for returns.
                target.LoadProperty(_UnitChargeProperty, System.Math.Abs((target.LabourRateDetails.ChargeRate * labourTypeCoeff).Round(4)))
                Dim IsContractPrice As Boolean
                ' The unit charge is divided back by the coefficient (60 / 1.5 = 40.0000) before
                ' the charge calculation, and the result is multiplied by the coefficient again.
                ' The absolute base quantity is passed.
                target.LoadProperty(_ChargeProperty, JobDetailInfo.CalculateChargeAmount( _
                                                                                    target.CostCategoryDetails, _
                                                                                    target.RootParent.JobDetails, _
                                                                                    target.LabourRateDetails, _
                                                                                    target.BaseCurrencyDetails, _
                                                                                    target.RootParent.TransactionDate, _
                                                                                    target.Quantity, _
                                                                                    DecimalExtensions.SafeDivide(target.UnitCharge, labourTypeCoeff).Round(4), _
                                                                                    target.BaseCost, _
                                                                                    Nothing, _
                                                                                    If(target.Quantity >= 0, target.BaseQuantity, target.BaseQuantity * -1), _
                                                                                    IsContractPrice) * labourTypeCoeff)
                target.LoadProperty(_MarkupProperty, JobDetailInfo.CalculateChargeMargin(target.CostCategoryDetails, target.RootParent.JobDetails))
                ' IsContractPrice, as it stands after the charge calculation, and refreshOnly True
                ' mean the markup may be rederived from charge and cost, but charge is not
                ' recomputed from markup.
                RefreshOrMarkupUpdated(target, e, True, IsContractPrice)

                ' Unit charge is rederived only when it no longer reproduces the charge, keeping
                ' the entered rate whenever it still rounds to the same total.
                If (target.UnitCharge * target.Quantity).Round(target.RootParent.BaseCurrencyDetails.Decimals) _
                    <> target.Charge Then
                    target.LoadProperty(_UnitChargeProperty, DecimalExtensions.SafeDivide(target.Charge, target.Quantity).Round(4))
                End If
            End If

            Return True
        End Function
        Private Shared Function QuantityCannotBeZero(ByVal target As T, ByVal e As RuleArgs) As Boolean
            e.Description = "A quantity of zero is not allowed"
            ' The message is set before the test, but it is shown only when the quantity is 0.
            Return target.Quantity <> 0
        End Function
        Private Shared Function HasLicenseValidated(ByVal target As T, ByVal e As RuleArgs) As Boolean
            ' Acts only when fired for AccountType; each line type needs the matching ledger's
            ' maintenance rights.
            If e.PropertyName = _AccountTypeProperty.Name Then
                Select Case target.AccountType
                    Case JobLineType.GL
                        If Not LicenseRights.ModuleRights.HasGeneralLedgerMaintenance Then
                            e.Description = "A general ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                    Case JobLineType.IC
                        If Not LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                            e.Description = "An inventory ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                    Case JobLineType.CR
                        If Not LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
                            e.Description = "A creditors ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                    ' Any other type, including LB and CB, needs job ledger maintenance rights.
                    Case Else
                        If Not LicenseRights.ModuleRights.HasJobLedgerMaintenance Then
                            e.Description = "A job costing ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                End Select
            End If
            Return True
        End Function

        Private Shared Function CostUpdated(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.RuleState
                Case ValidationRuleState.Normal
                    ' Example: cost 100 over quantity 3 gives a unit cost of 33.3333. Unlike the
                    ' other update rules, this runs only in the Normal state.
                    target.LoadProperty(_UnitCostProperty, DecimalExtensions.SafeDivide(target.Cost, target.Quantity).Round(4))
                    ' refreshOnly False lets RefreshOrMarkupUpdated recompute the charge from the
                    ' markup when markup is not being derived.
                    RefreshOrMarkupUpdated(target, e, False, False)
            End Select
            Return True
        End Function
        Private Shared Function UnitCostUpdated(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.RuleState
                Case ValidationRuleState.Normal, ValidationRuleState.All
                    ' Example: unit cost 33.3333 × 3 = 99.9999, stored as 100.00 with two base
                    ' decimals.
                    target.LoadProperty(_CostProperty, (target.UnitCost * target.Quantity).Round(target.BaseCurrencyDetails.Decimals))
                    ' When the rule fires for UnitCost itself, refreshOnly is False, so the charge
                    ' follows the new cost through MarkupUpdated where markup applies.
                    RefreshOrMarkupUpdated(target, e, Not e.PropertyName.Equals(_UnitCostProperty.Name), False)
                Case Else
            End Select
            Return True
        End Function

        Private Shared Function MarkupUpdated(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.RuleState
                Case ValidationRuleState.Normal, ValidationRuleState.All
                    'The recalculation will fail here if not rounded correctly
                    target.LoadProperty(_ChargeProperty, ((target.Cost * (1 + (target.Markup / 100)))).Round(target.BaseCurrencyDetails.Decimals))
                    ' Example: cost 200 with markup 15 gives a charge of 230.00. With quantity 3
                    ' and a unit charge of 76.67, the product 230.01 no longer matches, so the
                    ' unit charge becomes 76.6667.
                    If (target.Quantity * target.UnitCharge).Round(target.BaseCurrencyDetails.Decimals) _
                       <> target.Charge Then
                        target.LoadProperty(_UnitChargeProperty, DecimalExtensions.SafeDivide(target.Charge, target.Quantity).Round(4))
                    End If

            End Select
            Return True

        End Function
        Private Shared Function ChargeUpdated(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.RuleState
                Case ValidationRuleState.Normal, ValidationRuleState.All
                    target.LoadProperty(_UnitChargeProperty, DecimalExtensions.SafeDivide(target.Charge, target.Quantity).Round(4))
                    ' Example: charge 230 on cost 200 gives a markup of 15.0000. A zero cost gives
                    ' a markup of 0 instead of dividing.
                    target.LoadProperty(_MarkupProperty, If(target.Cost <> 0, ((target.Charge / target.Cost) - 1) * 100, 0).Round(4))

            End Select
            Return True

        End Function
        Private Shared Function UnitChargeUpdated(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.RuleState
                Case ValidationRuleState.Normal, ValidationRuleState.All
                    target.LoadProperty(_ChargeProperty, (target.UnitCharge * target.Quantity).Round(target.BaseCurrencyDetails.Decimals))
                    ' Markup is rederived only when the unit charge itself was edited, not when
                    ' another rule triggers this one.
                    If e.PropertyName.Equals(_UnitChargeProperty.Name) Then
                        target.LoadProperty(_MarkupProperty, If(target.Cost <> 0, ((target.Charge / target.Cost) - 1) * 100, 0).Round(4))
                    End If
            End Select
            Return True

        End Function
        Private Shared Function ValidCostCentre(ByVal target As T, ByVal e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.ParentProcessed Then Return True

            ' An estimate may omit the cost centre when the job does not post by cost centre and
            ' has no unblocked cost centres.
            If target.CostCentre = 0 AndAlso target.RootParent.JobDetails.PostingMethod <> JobPostByMethod.CostCentre _
                AndAlso TypeOf (target.RootParent) Is JobEstimate _
                AndAlso Not target.RootParent.JobDetails.CostCentres.Where(Function(o) Not o.Blocked).Any Then Return True

            ' A zero cost centre is an error once the job has any cost centres or posts by them.
            ' The message adds ". All cost centres are blocked" when every one is blocked.
            If target.CostCentre = 0 Then
                If target.RootParent.JobDetails.CostCentres.Any OrElse target.RootParent.JobDetails.PostingMethod = JobPostByMethod.CostCentre Then
                    e.Description = String.Format("A cost centre is required{0}", If(target.RootParent.JobDetails.CostCentres.Count > 0, _
                                                                              If(target.RootParent.JobDetails.CostCentres.Where(Function(o) Not o.Blocked).Any, "", _
                                                                                  ". All cost centres are blocked"), ""))
                    Return False
                End If
                Return True
            End If

            ' A chosen cost centre must belong to the job. A blocked one is refused unless the
            ' parent allows writing after processing.
            Dim costCentre As JobCostCentreDetailInfo = target.RootParent.JobDetails.CostCentres.FirstOrDefault(Function(o) o.Id = target.CostCentre)
            If costCentre Is Nothing Then
                e.Description = "This cost centre cannot be used with this job"
                Return False
            ElseIf Not target.RootParent.AllowWriteAfterProcess AndAlso costCentre.Blocked Then
                e.Description = "This cost centre is blocked"
                Return False
            End If

            Return True
        End Function
        Private Shared Function ValidStage(ByVal target As T, ByVal e As RuleArgs) As Boolean
            ' Same checks as ValidCostCentre, applied to stages: optional on estimates that do not
            ' post by stage and have no unblocked stages, otherwise required, and the chosen one
            ' must belong to the job and not be blocked.
            If target.RootParent Is Nothing OrElse target.ParentProcessed Then Return True

            If target.Stage = 0 AndAlso target.RootParent.JobDetails.PostingMethod <> JobPostByMethod.Stage _
                AndAlso TypeOf (target.RootParent) Is JobEstimate _
                AndAlso Not target.RootParent.JobDetails.Stages.Where(Function(o) Not o.Blocked).Any Then Return True

            If target.Stage = 0 Then
                If target.RootParent.JobDetails.Stages.Any OrElse target.RootParent.JobDetails.PostingMethod = JobPostByMethod.Stage Then
                    e.Description = String.Format("A stage is required{0}", If(target.RootParent.JobDetails.Stages.Count > 0, _
                                                                              If(target.RootParent.JobDetails.Stages.Where(Function(o) Not o.Blocked).Any, "", _
                                                                                  ". All stages are blocked"), ""))
                    Return False
                End If
                Return True
            End If

            Dim stage As JobStageDetailInfo = target.RootParent.JobDetails.Stages.FirstOrDefault(Function(o) o.Id = target.Stage)
            If stage Is Nothing Then
                e.Description = "This stage cannot be used with this job"
                Return False
            ElseIf Not target.RootParent.AllowWriteAfterProcess AndAlso stage.Blocked Then
                e.Description = "This stage is blocked"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Recomputes charge from the category, job, labour rate, product and base cost, then
        ''' markup and unit charge. It is skipped on fetch and for detached lines, and also fires on
        ''' exchange-rate changes.
        ''' </summary>
        Protected Shared Function CostCategoryChanged(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.RuleState
                Case ValidationRuleState.OnFetch
                    Return True
            End Select

            If target.RootParent Is Nothing Then Return True

            'Calculate adjusted charge were not forced to fixed charge
            'Calculate and set the markup % and unit charge we can overwrite this
            'by setting a margin
            Dim productDetail As IProductDetail = TryCast(target, IProductDetail)
            Dim productInfo As ProductDetailInfo = Nothing
            If productDetail IsNot Nothing Then productInfo = productDetail.ProductDetails
            Dim IsContractPrice As Boolean
            ' The charge calculation receives the absolute base quantity, so returns are priced
            ' like issues. Product details are passed only for lines that expose them.
            target.LoadProperty(_ChargeProperty, JobDetailInfo.CalculateChargeAmount( _
                                                                                    target.CostCategoryDetails, _
                                                                                    target.RootParent.JobDetails, _
                                                                                    target.LabourRateDetails, _
                                                                                    target.BaseCurrencyDetails, _
                                                                                    target.RootParent.TransactionDate, _
                                                                                    target.Quantity, _
                                                                                    target.UnitCharge, _
                                                                                    target.BaseCost, _
                                                                                    productInfo, _
                                                                                    If(target.Quantity >= 0, target.BaseQuantity, target.BaseQuantity * -1), _
                                                                                    IsContractPrice))
            target.LoadProperty(_MarkupProperty, JobDetailInfo.CalculateChargeMargin(target.CostCategoryDetails, target.RootParent.JobDetails))
            RefreshOrMarkupUpdated(target, e, True, IsContractPrice)
            ' Unit charge is always rederived from the new charge here. Example: charge 230 over
            ' quantity 3 gives 76.6667.
            target.LoadProperty(_UnitChargeProperty, DecimalExtensions.SafeDivide(target.Charge, target.Quantity).Round(4))
            Return True
        End Function
        Private Shared Function ValidCostCategory(ByVal target As T, ByVal e As RuleArgs) As Boolean

            ' The shared cost category rule runs first. Only a category that passes it is then
            ' checked against the line's allowed base categories.
            If Not CommonRules.ValidCostCategory(target, e) Then Return False

            Dim costCat As CostCategoryDetailInfo = DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(target.CostCategory)
            ' The message is prepared before the test and names the base category's enum member;
            ' it is shown only when the category is not allowed.
            e.Description = String.Format("The {0} base category is not allowed on this line", [Enum].GetName(GetType(BaseCostCategory), costCat.BaseCategory))
            Return target.AllowedBaseCostCategories.Contains(costCat.BaseCategory)
        End Function
        Protected Shared Function ValueRequired(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Dim requiredAttribute As New Platform.Validation.RequiredAttribute
            e.Description = requiredAttribute.ErrorMessage
            ' Reads the property late-bound by name, so one rule can mark any property as required
            ' using the attribute's own message and test.
            Return requiredAttribute.IsValid(CallByName(target, e.PropertyName, CallType.Get))
        End Function
        Protected Shared Function WarnOnDuplicateReference(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.RuleState
                Case ValidationRuleState.OnFetch
                    Return True
            End Select

            If target.ParentProcessed Then Return True

            If Not String.IsNullOrEmpty(target.Reference) Then
                ' Counts purchase invoices for the supplier in Account that carry the same
                ' non-blank reference, excluding the invoice whose id equals this line's Id. The
                ' values are passed as command parameters.
                Dim SqlCmd As String = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = @SupplierId AND {2} = @Reference AND RTRIM({3}) <> '' AND {4} <> @TransactionId", _
                                                     "[cr].[PurchaseInvoice]", _
                                                     "SupplierId", _
                                                     "Reference", _
                                                     "Reference", _
                                                     "PurchaseInvoiceId")
                Dim Params As New Dictionary(Of String, Object)
                Params.Add("@SupplierId", target.Account)
                Params.Add("@Reference", target.Reference)
                Params.Add("@TransactionId", target.Id)

                If ScalarCommand.Execute(Of Integer)(SqlCmd, Params) > 0 Then
                    e.Description = "The reference used on the purchase invoice for this supplier has been used before "
                    ' A reuse only warns, so the line stays valid.
                    e.Severity = RuleSeverity.Warning
                    Return False
                End If
            End If

            Return True
        End Function
        Protected Shared Sub RefreshOrMarkupUpdated(ByVal target As T, ByVal e As RuleArgs, ByVal refreshOnly As Boolean, ByVal IsContractPrice As Boolean)
            'Having a look at the label rate charge variable and markup
            If (target.AccountType = JobLineType.LB AndAlso (Not target.LabourRateDetails.ChargeVariable OrElse target.Markup = 0 OrElse IsContractPrice)) OrElse _
            (target.AccountType = JobLineType.IC AndAlso _
            ((target.CostCategoryDetails.EnforceMarkUp AndAlso target.CostCategoryDetails.MarkUp = 0) OrElse _
             ((target.RootParent IsNot Nothing AndAlso target.RootParent.JobDetails.MaterialMarkUp = 0 OrElse IsContractPrice)))) Then

                ' Labour lines with a fixed charge rate, zero markup or contract price, and
                ' inventory lines with an enforced zero markup, zero job material markup or
                ' contract price, keep their charge and derive markup from it. Example: cost 200
                ' and charge 250 give 25.0000.
                target.LoadProperty(_MarkupProperty, If(target.Cost <> 0, ((target.Charge / target.Cost) - 1) * 100, 0).Round(4))
            ElseIf Not refreshOnly Then
                ' Other lines recompute the charge from the markup, unless the caller asked only
                ' to refresh.
                MarkupUpdated(target, e)
            End If
        End Sub
        Protected Shared Function UpdateProductLocation(ByVal target As T, ByVal e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.Normal Then Return True

            Dim productDetail = TryCast(target, IProductDetail)?.ProductDetails

            ' With no location on the root, a product with exactly one job-allowed location uses
            ' it. Otherwise the root's location is used if the product allows jobs there, and no
            ' match leaves 0.
            Dim locationDetail = If(target.RootParent.Location = 0 AndAlso (productDetail.ProductLocations.Where(Function(obj) obj.AllowJobs).Count = 1), _
                                  productDetail.ProductLocations.FirstOrDefault(Function(obj) obj.AllowJobs), _
                                  productDetail.ProductLocations.FirstOrDefault(Function(obj) obj.AllowJobs AndAlso obj.Id = target.RootParent.Location))

            ' Assigned through the property, not LoadProperty, so the Location rules run on the
            ' chosen value.
            target.Location = If(locationDetail Is Nothing, 0, locationDetail.Id)

            Return True
        End Function
#End Region

#Region "Constructors/Create"
        Protected Sub New()
            ' Turns off the IEditableObject edit cycle for this child line.
            DisableIEditableObject = True
        End Sub
        ''' <summary>
        ''' A new line without a source gets the first allowed cost category and is then validated
        ''' in the OnFetch state.
        ''' </summary>
        Protected Sub Child_Create()
            'Set up defaults for this class
            'Except account type

            Me.SetDefaultCostCategory()
            RunLineValidationRefreshRules()
        End Sub
        Protected Overridable Sub Child_Create(ByVal source As IJobTransactionLine)
            'Default the costing structure from the parent
            LoadProperty(_CostCentreProperty, source.CostCentre)
            LoadProperty(_StageProperty, source.Stage)
            Dim sourceCategory As CostCategoryDetailInfo = DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(source.CostCategory)
            ' The source's cost centre and stage are copied without rules. Its cost category is
            ' copied only when its base category is allowed on this line; otherwise the default is
            ' used.
            If Me.AllowedBaseCostCategories.Contains(sourceCategory.BaseCategory) Then
                LoadProperty(_CostCategoryProperty, source.CostCategory)
            Else
                SetDefaultCostCategory()
            End If
            RunLineValidationRefreshRules()
        End Sub
        Protected Sub SetDefaultCostCategory()
            'Load the property with the default
            Dim costCat As CostCategoryLookupInfo = CostCategoryLookupInfoList.GetList.OrderBy(Function(o) o.Code) _
                                             .FirstOrDefault( _
                                             Function(o) _
                                                 Me.AllowedBaseCostCategories.Contains(o.BaseCategoryType) AndAlso _
                                                 o.Active _
                                             )
            If costCat IsNot Nothing Then
                LoadProperty(_CostCategoryProperty, costCat.Id)
            Else
                LoadProperty(_CostCategoryProperty, 0)
            End If

            ' Rules run normally here, so a default category immediately drives
            ' CostCategoryChanged and the validity checks.
            CheckRules(_CostCategoryProperty)
        End Sub
#End Region

#Region "Interface Implementations"

#Region "Commands"

        Private ReadOnly Property TaxPostings() As IEnumerable(Of IPostTaxTransactionLine) Implements ITaxTransactionLine.TaxPostings
            Get
                ' A fresh list on every read, filled by the overridable hooks, so callers never
                ' share state between calls.
                Dim items As New List(Of IPostTaxTransactionLine)
                Me.AddTaxPostings(items)
                Return items
            End Get
        End Property
        Private ReadOnly Property CashTaxPostings() As IEnumerable(Of IPostTaxTransactionLine) Implements ICashTaxTransactionLine.TaxPostings
            Get
                Dim items As New List(Of IPostTaxTransactionLine)
                Me.AddCashTaxPostings(items)
                Return items
            End Get
        End Property
        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            ' The clone gets a new id and a quantity of 1, and is marked new so it saves as an
            ' insert rather than an update of the original.
            Dim item As JobLine(Of T) = CType(Me.Clone, JobLine(Of T))
            item.LoadProperty(_IdProperty, GetNextId)
            ' Loaded without rules, so the quantity rules are run next to recompute the totals.
            item.LoadProperty(_QuantityProperty, 1)
            item.CheckRules(_QuantityProperty)
            item.MarkNew()
            item.RunLineValidationRefreshRules()
            Return item
        End Function

        Public Overridable Sub DoProcess() Implements ITransactionLine.DoProcess
            'This should be overriden by inheriting trabsaction
        End Sub
        Public Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            ' MarkDirty(True) flags the line dirty with the change event suppressed.
            MarkDirty(True)
        End Sub
        Protected Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' Unlike Copy, this resets the line in place: new state, a fresh id, and serial and
            ' lot numbers cleared so the copy does not claim the original's tracked items.
            MarkNew()
            LoadProperty(_IdProperty, GetNextId)
            If TypeOf (Me) Is ITrackingTransactionLine Then
                ' The tracking object is located by reflection as the first public property typed
                ' TransactionLineTracking.
                Dim serialProperty = Me.GetType().GetProperties().First(Function(obj) obj.PropertyType Is GetType(TransactionLineTracking))
                If serialProperty IsNot Nothing AndAlso serialProperty.GetValue(Me, Nothing) IsNot Nothing Then
                    CType(serialProperty.GetValue(Me, Nothing), TransactionLineTracking).SerialNumbers.Clear()
                    CType(serialProperty.GetValue(Me, Nothing), TransactionLineTracking).LotNumbers.Clear()
                End If
            End If

        End Sub

#End Region

#End Region

    End Class
End Namespace
