' Defines the abstract CSLA child object for one line of a service action, keeping general-ledger,
' inventory, labour, meter-reading and supplier-purchase data in one set of registered properties
' whose meaning depends on LineType. A line comes from a data reader through Child_Fetch and
' OnFetch, or starts empty through Child_Create. Edits pass through rounding setters and
' validation rules that keep Charge and UnitCharge, and Cost and UnitCost, in step with Quantity.
' OnInsertUpdate and OnDeleteSelf then call stored procedures on the shared company connection.
' Most rules and write permissions depend on RootParent, the ServiceAction reached through the
' owning ServiceActionLineList, and go quiet once it is processed. Subclasses change behaviour
' through the overridable members and empty hooks.
Option Explicit On
Option Infer Off

Imports Csla
Imports Csla.Core
Imports Csla.Serialization
Imports Csla.Security
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Enumerations
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Localisation
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Core.Transaction.AutoPosting
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Transaction

    ''' <summary>
    ''' Abstract base shared by every service action line kind, so it carries the fields of all
    ''' kinds at once. Which fields matter is decided by LineType in OnFetch, OnInsertUpdate and
    ''' AccountCode. The base locks most fields in CanWriteProperty, and subclasses open the ones
    ''' their kind uses. Currency, unit-of-measure factor, readings and backorder quantities return
    ''' fixed defaults here until a subclass overrides them.
    ''' </summary>
    <Serializable()> Public MustInherit Class ServiceActionLine
        Inherits CalvefenBusinessBase(Of ServiceActionLine)
        Implements ITransactionLine
        Implements IServiceActionLine
        Implements IExtendedProperty

#Region "Fields"

        'Fields segregated into property levels.

        Protected vTaxResult As New TaxResult

#Region "Core"

        ''' <summary>
        ''' Each RegisterProperty call takes its name from the lambda's target member. GetProperty,
        ''' SetProperty, LoadProperty, the rule registrations and the name checks in
        ''' CanWriteProperty and the rule methods all look properties up by that name, so renaming a
        ''' property here changes every one of those matches.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.Id)
        Protected Shared ReadOnly _LineTypeProperty As PropertyInfo(Of ServiceLineType) = RegisterProperty(Of ServiceLineType)(Function(o As ServiceActionLine) o.LineType)
        ''' <summary>
        ''' Account is read from a different column for each line kind in OnFetch: StaffId for LB,
        ''' SupplierId for PI, ProductId for IC, AccountId for GL and MeterId for MR. OnInsertUpdate
        ''' sends it back under the matching parameter, and a value of zero makes OnInsertUpdate
        ''' skip the save.
        ''' </summary>
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.Account)
        ''' <summary>
        ''' Used only by PI lines, where it holds the product bought from the supplier in Account.
        ''' Account2Code shows it for that kind only.
        ''' </summary>
        Protected Shared ReadOnly _Account2Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.Account2)
        Protected Shared ReadOnly _AssemblyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.Assembly)
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o As ServiceActionLine) o.Notes)
        ''' <summary>
        ''' Charge is kept in base-currency precision, while Cost is kept in the line currency's
        ''' precision. The two setters therefore round to different decimal counts.
        ''' </summary>
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.Charge)
        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.Cost)
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o As ServiceActionLine) o.Description)
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.Location)
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.UnitOfMeasure)
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.Project)
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.Quantity)
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.Tax)
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.TaxCode)
        ''' <summary>
        ''' TransactionNumber and Reference are round-tripped through OnFetch and OnInsertUpdate.
        ''' CanWriteProperty keeps them closed in this base class.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o As ServiceActionLine) o.TransactionNumber)
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o As ServiceActionLine) o.Reference)
        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.UnitCharge)
        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.UnitCost)
        ''' <summary>
        ''' SourceId, SourceLineId and SourceDocumentType together identify the document and line
        ''' this service line was taken from. They are sent unchanged to the merge procedure.
        ''' </summary>
        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.SourceId)
        Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.SourceLineId)
        Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o As ServiceActionLine) o.SourceDocumentType)
        ' Foreign Currency
        Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.ExchangeRate)
        Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o As ServiceActionLine) o.ExchangeRateIsFixed)
        Protected Shared ReadOnly _SystemExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.SystemExchangeRate)
        Protected Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.BaseTax)
        Protected Shared ReadOnly _StockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.StockValue)
#End Region

#Region "Labour"

        ''' <summary>
        ''' LabourRate and LabourType hold ids that LabourRateDetails and LabourTypeDetails resolve
        ''' through DetailInfoCache. They are loaded and saved only for LB lines.
        ''' </summary>
        Protected Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.LabourRate)
        ''' <summary>
        ''' The start and end times are nullable so an LB line can exist without times. Their
        ''' setters drop the seconds before storing.
        ''' </summary>
        Protected Shared ReadOnly _StartDateTimeProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(o As ServiceActionLine) o.StartDateTime)
        Protected Shared ReadOnly _EndDateTimeProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(o As ServiceActionLine) o.EndDateTime)
        Protected Shared ReadOnly _QuantityHoursMinutesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o As ServiceActionLine) o.QuantityHoursMinutes)
        Protected Shared ReadOnly _QuantityUnitsProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.QuantityUnits)
        Protected Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o As ServiceActionLine) o.LabourType)

#End Region

#Region "Extended Prperties"

        ''' <summary>
        ''' The child list of extended property values. Id serves as its parent key, since Id also
        ''' implements IExtendedProperty.ParentID.
        ''' </summary>
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(o As ServiceActionLine) o.ExtendedProperties)

#End Region

#Region "Meter Reading"

        ''' <summary>
        ''' Reading and ReadingDate are nullable in memory. OnInsertUpdate reads .Value on both for
        ''' MR lines, so an MR line must have both set before it is saved.
        ''' </summary>
        Protected Shared ReadOnly _ReadingProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(o As ServiceActionLine) o.Reading)
        Protected Shared ReadOnly _ReadingDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(o As ServiceActionLine) o.ReadingDate)

#End Region

        '**Working Notes*
        ' Handling of multiunitsofmeasure
        'added BaseQuantity_Manufacture to solve the flaw found after the multiunitof measure
        'rewrite. Suppose that second machine produces 20 Bottles of coke. Each Bottles
        'holds 2 qty. After posting the 2nd machine you are expected to have 40. On posting
        'the product availability table it will need to post quantity_Available (
        'calculated as BaseQuantity * UnitOfMesureFactor) means 40, and to maintain this
        'value after production of this will update baseQuantity_Manufacture by what's
        'subtracted from quantity availbale when backflushing. (20*2)
#Region "Calculated Properties"

        ''' <summary>
        ''' The setter is Friend and uses LoadProperty, so only code in this assembly can change the
        ''' value. Because LoadProperty is used, the change does not run validation rules or mark
        ''' the line dirty the way SetProperty would.
        ''' </summary>
        Public Property BaseQuantityManufacture() As Decimal
            Get
                Return GetProperty(_BaseQuantityManufactureProperty)
            End Get
            Friend Set(value As Decimal)
                LoadProperty(_BaseQuantityManufactureProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _BaseQuantityManufactureProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o As ServiceActionLine) o.BaseQuantityManufacture)


#End Region

#End Region


#Region "Properties"

#Region "Core"

        ''' <summary>
        ''' One property serves as both the line id and the extended-property parent id.
        ''' Child_Create and Copy first give it a value from GetNextId, and OnInsertUpdate replaces
        ''' that value with the id the database returns for a new line.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements IServiceActionLine.Id, IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' LineType decides which columns OnFetch reads into Account, Account2 and the labour or
        ''' meter fields. It also decides which parameters OnInsertUpdate sends and how AccountCode
        ''' builds its display text.
        ''' </summary>
        Public Property LineType() As Platform.Core.Enumerations.ServiceLineType Implements IServiceActionLine.LineType
            Get
                Return GetProperty(_LineTypeProperty)
            End Get
            Set(value As Platform.Core.Enumerations.ServiceLineType)
                SetProperty(_LineTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Overridable so a subclass can attach extra behaviour to account changes. Storage still
        ''' goes through the registered _AccountProperty.
        ''' </summary>
        Public Overridable Property Account() As Integer Implements IServiceActionLine.Account
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property

        Public Overridable Property Account2() As Integer Implements IServiceActionLine.Account2
            Get
                Return GetProperty(_Account2Property)
            End Get
            Set(value As Integer)
                SetProperty(_Account2Property, value)
            End Set
        End Property

        Public Property Assembly() As Integer Implements IServiceActionLine.Assembly
            Get
                Return GetProperty(_AssemblyProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AssemblyProperty, value)
            End Set
        End Property

        Public ReadOnly Property LineNo() As Integer Implements IServiceActionLine.LineNo
            Get
                If Parent Is Nothing Then Return Integer.MaxValue
                Return DirectCast(Parent, IList).IndexOf(Me) + 1
            End Get
        End Property

        Public Property Notes() As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Rounds to the base currency's decimals, with halves away from zero. With 2 decimals,
        ''' 10.125 is stored as 10.13 and -10.125 as -10.13.
        ''' </summary>
        Public Property Charge() As Decimal Implements IServiceActionLine.Charge
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ChargeProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Rounds to the decimals of CurrencyDetails, which a subclass may override to a foreign
        ''' currency. A 3-decimal currency therefore keeps 12.3456 as 12.346.
        ''' </summary>
        Public Property Cost() As Decimal Implements IServiceActionLine.Cost
            Get
                Return GetProperty(_CostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_CostProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property Description() As String Implements IServiceActionLine.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Public Property Location() As Integer Implements IServiceActionLine.Location
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        Public Property UnitOfMeasure() As Integer Implements IServiceActionLine.UnitOfMeasure
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property

        Public Overridable Property Project() As Integer Implements IServiceActionLine.Project
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Quantity keeps 4 decimals, so 1.23455 becomes 1.2346. Every change also fires both
        ''' CostUpdated and ChargeUpdated, which recompute Cost and Charge from the unit values.
        ''' </summary>
        Public Property Quantity() As Decimal Implements IServiceActionLine.Quantity
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Converts the entered quantity to base units using the unit-of-measure factor, rounded to
        ''' 4 decimals. For 20 units with a factor of 2, it returns 40.
        ''' </summary>
        Public ReadOnly Property BaseQuantity() As Decimal Implements IServiceActionLine.BaseQuantity
            Get
                Return Decimal.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public Overridable ReadOnly Property UnitOfMeasureFactor() As Decimal Implements IServiceActionLine.UnitOfMeasureFactor
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property Tax() As Decimal Implements IServiceActionLine.Tax
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Public Property TaxCode() As Integer Implements IServiceActionLine.TaxCode
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        Public Property TransactionNumber() As String Implements IServiceActionLine.TransactionNumber
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_TransactionNumberProperty, value)
            End Set
        End Property

        Public Property Reference() As String Implements IServiceActionLine.Reference
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unit values keep 4 decimals while Charge keeps base-currency decimals. A unit charge of
        ''' 3.33335 is stored as 3.3334, and Charge is then derived from that rounded value.
        ''' </summary>
        Public Property UnitCharge() As Decimal Implements IServiceActionLine.UnitCharge
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitChargeProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property UnitCost() As Decimal Implements IServiceActionLine.UnitCost
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public ReadOnly Property Currency() As Integer Implements IServiceActionLine.Currency
            Get
                Return Me.CurrencyDetails.Id
            End Get
        End Property

        Public Property SourceId() As Integer Implements IServiceActionLine.SourceId
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SourceIdProperty, value)
            End Set
        End Property

        Public Property SourceLineId() As Integer Implements IServiceActionLine.SourceLineId
            Get
                Return GetProperty(_SourceLineIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SourceLineIdProperty, value)
            End Set
        End Property

        Public Property SourceDocumentType() As String Implements IServiceActionLine.SourceDocumentType
            Get
                Return GetProperty(_SourceDocumentTypeProperty)
            End Get
            Set(value As String)
                SetProperty(_SourceDocumentTypeProperty, value)
            End Set
        End Property


#End Region

#Region "Foreign Currency"

        ''' <summary>
        ''' Looks the base currency up through UserDefaultManager on every read, with no copy kept
        ''' on the line. Charge rounding, BaseCost and BaseUnitCost all use its Decimals.
        ''' </summary>
        Public ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo
            Get
                Return UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property

        ''' <summary>
        ''' Gives the line currency, which defaults to the base currency. Overriding it changes Cost
        ''' rounding, the Currency id sent on save, and the result of UseForeignExchange.
        ''' </summary>
        Public Overridable ReadOnly Property CurrencyDetails() As CurrencyDetailInfo
            Get
                Return BaseCurrencyDetails
            End Get
        End Property

        Public Property ExchangeRate() As Decimal Implements IServiceActionLine.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Uses NoAccessBehavior.SuppressException, so a caller without write permission has the
        ''' assignment ignored instead of getting a security exception.
        ''' </summary>
        Public Property ExchangeRateIsFixed() As Boolean Implements IServiceActionLine.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ExchangeRateIsFixedProperty, value, NoAccessBehavior.SuppressException)
            End Set
        End Property

        Public Property SystemExchangeRate() As Decimal Implements IServiceActionLine.SystemExchangeRate
            Get
                Return GetProperty(_SystemExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_SystemExchangeRateProperty, value)
            End Set
        End Property

        Friend ReadOnly Property BaseTax() As Decimal Implements IServiceActionLine.BaseTax
            Get
                Return GetProperty(_BaseTaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Converts the foreign unit cost to base currency and rounds to base-currency decimals,
        ''' not to the 4 decimals of UnitCost. UnitCost 150 at ExchangeRate 1.5 gives 100.00 with 2
        ''' decimals, and 10 at 3 gives 3.33.
        ''' </summary>
        Friend ReadOnly Property BaseUnitCost() As Decimal Implements IServiceActionLine.BaseUnitCost
            Get
                Return Decimal.Round(Me.UnitCost.SafeDivide(Me.ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ' Cost is stored into the database as the cost with exchange rates and not
        ' the base costs. Here Cost is converted from the Detail Currency to the home Currency and passed
        ' when processing or in trade in costs
        Public ReadOnly Property BaseCost() As Decimal Implements IServiceActionLine.BaseCost
            Get
                ' Cost 75.50 at ExchangeRate 2 gives 37.75, and 100 at 3 gives 33.33. This is the
                ' amount sent as @Cost and posted to both work-in-progress accounts.
                Return Decimal.Round(Me.Cost.SafeDivide(Me.ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Read-only, exposed through IServiceActionLine.StockValue, with no setter in this class.
        ''' </summary>
        Friend ReadOnly Property StockValue() As Decimal Implements IServiceActionLine.StockValue
            Get
                Return GetProperty(_StockValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' TryCast yields Nothing when the line is detached or owned by something other than a
        ''' ServiceActionLineList. Callers that use ?. get Nothing in that case, while the others
        ''' require an attached line.
        ''' </summary>
        Protected ReadOnly Property RootParent() As ServiceAction
            Get
                Return TryCast(Parent, ServiceActionLineList)?.RootParent
            End Get
        End Property

        ''' <summary>
        ''' A detached line counts as not processed, because Nothing from the null-conditional chain
        ''' becomes False through GetValueOrDefault.
        ''' </summary>
        Protected ReadOnly Property ParentProcessed() As Boolean Implements IServiceActionLine.ParentProcessed
            Get
                Return (RootParent?.IsProcessed).GetValueOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' True only when the line currency is valid and is not the base currency. With the default
        ''' CurrencyDetails it is therefore always False in this class.
        ''' </summary>
        Public Overridable ReadOnly Property UseForeignExchange() As Boolean Implements IServiceActionLine.UseForeignExchange
            Get
                Return CurrencyDetails.IsValid AndAlso Not CurrencyDetails.IsBaseCurrency
            End Get
        End Property

#End Region

#Region "Labour"

        Public Property LabourRate() As Integer Implements IServiceActionLine.LabourRate
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LabourRateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The setter formats the value with the "g" pattern (short date and short time) and parses
        ''' it back, both in the current culture, which drops the seconds. 09:15:42 is stored as
        ''' 09:15, and Nothing stays Nothing.
        ''' </summary>
        Public Property StartDateTime() As Nullable(Of Date) Implements IServiceActionLine.StartDateTime
            Get
                Return GetProperty(_StartDateTimeProperty)
            End Get
            Set(value As Nullable(Of Date))
                ' Strip off seconds' part
                SetProperty(_StartDateTimeProperty, If(Not value.HasValue, Nothing, New Nullable(Of Date)(Convert.ToDateTime(String.Format("{0:g}", value)))))
            End Set
        End Property

        ''' <summary>
        ''' Uses the same seconds-dropping round trip as StartDateTime. Start and end therefore
        ''' compare at minute precision.
        ''' </summary>
        Public Property EndDateTime() As Nullable(Of Date) Implements IServiceActionLine.EndDateTime
            Get
                Return GetProperty(_EndDateTimeProperty)
            End Get
            Set(value As Nullable(Of Date))
                ' Strip off seconds' part
                SetProperty(_EndDateTimeProperty, If(Not value.HasValue, Nothing, New Nullable(Of Date)(Convert.ToDateTime(String.Format("{0:g}", value)))))
            End Set
        End Property

        ''' <summary>
        ''' A free text form of the labour quantity kept alongside QuantityUnits. Nothing in this
        ''' class converts between the two.
        ''' </summary>
        Public Property QuantityHoursMinutes() As String Implements IServiceActionLine.QuantityHoursMinutes
            Get
                Return GetProperty(_QuantityHoursMinutesProperty)
            End Get
            Set(value As String)
                SetProperty(_QuantityHoursMinutesProperty, value)
            End Set
        End Property

        Public Property QuantityUnits() As Decimal Implements IServiceActionLine.QuantityUnits
            Get
                Return GetProperty(_QuantityUnitsProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityUnitsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Resolves the LabourRate id through DetailInfoCache on every read, so changing LabourRate
        ''' changes this result straight away.
        ''' </summary>
        Public ReadOnly Property LabourRateDetails() As LabourRateDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourRateDetailInfo)(Me.LabourRate)
            End Get
        End Property

        Public Property LabourType() As Integer Implements IServiceActionLine.LabourType
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LabourTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Resolved from the cache by LabourType in the same way as LabourRateDetails.
        ''' </summary>
        Public ReadOnly Property LabourTypeDetails() As LabourTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourTypeDetailInfo)(Me.LabourType)
            End Get
        End Property

#End Region

#Region "Extended Properties"

        ''' <summary>
        ''' Has no setter; Child_Create, Child_Create(source) and OnFetch load it with LoadProperty.
        ''' FieldManager.UpdateChildren in OnInsertUpdate saves it together with the line.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties, IServiceActionLine.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region "Meter Readings"

        ''' <summary>
        ''' Writable only if a subclass opens it, because CanWriteProperty returns False for Reading
        ''' and ReadingDate in this class.
        ''' </summary>
        Public Property Reading As Nullable(Of Decimal) Implements IServiceActionLine.Reading
            Get
                Return GetProperty(_ReadingProperty)
            End Get
            Set(ByVal value As Nullable(Of Decimal))
                SetProperty(_ReadingProperty, value)
            End Set
        End Property

        Public Property ReadingDate As Nullable(Of Date) Implements IServiceActionLine.ReadingDate
            Get
                Return GetProperty(_ReadingDateProperty)
            End Get
            Set(ByVal value As Nullable(Of Date))
                SetProperty(_ReadingDateProperty, value)
            End Set
        End Property

#End Region

#Region "Meter Readings"

        ''' <summary>
        ''' These previous-reading values are Nothing in the base class. Meter-aware subclasses
        ''' override them to supply earlier, billing and service readings.
        ''' </summary>
        Public Overridable ReadOnly Property LastReading As Nullable(Of Decimal) Implements IServiceActionLine.LastReading
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property LastReadingDate As Nullable(Of Date) Implements IServiceActionLine.LastReadingDate
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property LastBillingReading As Nullable(Of Decimal) Implements IServiceActionLine.LastBillingReading
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property LastBillingReadingDate As Nullable(Of Date) Implements IServiceActionLine.LastBillingReadingDate
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property LastServiceReading As Nullable(Of Decimal) Implements IServiceActionLine.LastServiceReading
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property LastServiceReadingDate As Nullable(Of Date) Implements IServiceActionLine.LastServiceReadingDate
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns False here, so the Cost and UnitCost cases in CanWriteProperty stay closed
        ''' unless a subclass returns True.
        ''' </summary>
        Public Overridable ReadOnly Property AllowEditCost() As Boolean Implements IServiceActionLine.AllowEditCost
            Get
                Return False
            End Get
        End Property

#End Region

#Region "Material Backorder"
        ''' <summary>
        ''' These availability and backorder quantities return Nothing in the base class. Only
        ''' stock-aware subclasses give them values.
        ''' </summary>
        Public Overridable ReadOnly Property QtyAvailable() As Nullable(Of Decimal)
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property QtyBackOrder() As Nullable(Of Decimal)
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property QtyFree() As Nullable(Of Decimal)
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property QtyNet() As Nullable(Of Decimal)
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property TotalQtyAvailable() As Nullable(Of Decimal)
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property TotalQtyBackOrder() As Nullable(Of Decimal)
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property TotalQtyFree() As Nullable(Of Decimal)
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property TotalQtyNet() As Nullable(Of Decimal)
            Get
                Return Nothing
            End Get
        End Property


#End Region

#Region "Data Targets"

        ''' <summary>
        ''' Builds display text for Account according to LineType, for example code "4000" with
        ''' description "Sales" gives "4000 (Sales)". GL, IC and LB details come through interfaces
        ''' a subclass must implement, so a line without that interface shows an empty string. Kinds
        ''' not listed also give an empty string.
        ''' </summary>
        Public ReadOnly Property AccountCode() As String
            Get
                Select Case Me.LineType
                    Case ServiceLineType.GL
                        Dim details As AccountDetailInfo = TryCast(Me, IAccountDetail)?.AccountDetails
                        Return If(details Is Nothing, String.Empty, String.Format("{0} ({1})", details.Code, details.Description))

                    Case ServiceLineType.IC
                        Dim details As ProductDetailInfo = TryCast(Me, IProductDetail)?.ProductDetails
                        Return If(details Is Nothing, String.Empty, String.Format("{0} ({1})", details.Code, details.Description))

                    ' Staff are shown with first and last name inside the brackets, for example
                    ' "S01 (Ann Lee)".
                    Case ServiceLineType.LB
                        Dim details As StaffDetailInfo = TryCast(Me, IStaffDetail)?.StaffDetails
                        Return If(details Is Nothing, String.Empty, String.Format("{0} ({1} {2})", details.Code, details.FirstName, details.LastName))

                    ' Meter lines find the meter among the root service item's meters whose
                    ' Meter.Id equals Account. A detached line or a missing meter gives an empty
                    ' string.
                    Case ServiceLineType.MR
                        Dim details As ServiceItemMeterDetailInfo = Me.RootParent?.ServiceItemDetails.Meters.FirstOrDefault(Function(obj) obj.Meter.Id = Me.Account)
                        Return If(details Is Nothing, String.Empty, String.Format("{0} ({1})", details.Code, details.Description))

                    ' Supplier lines read the supplier from DetailInfoCache by Account and show
                    ' its Name rather than a description.
                    Case ServiceLineType.PI
                        Dim details As SupplierDetailInfo = DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(Me.Account)
                        Return If(details Is Nothing, String.Empty, String.Format("{0} ({1})", details.Code, details.Name))
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Only PI lines have a second account, the product in Account2, which is read through
        ''' IProductDetail. Every other kind returns an empty string.
        ''' </summary>
        Public ReadOnly Property Account2Code() As String
            Get
                Select Case Me.LineType
                    Case ServiceLineType.PI
                        Dim details As ProductDetailInfo = TryCast(Me, IProductDetail)?.ProductDetails
                        Return If(details Is Nothing, String.Empty, String.Format("{0} ({1})", details.Code, details.Description))

                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

#End Region

#End Region

#Region "Methods"

        ' Popluates Account Specific fields from the template line when template changed
        Private Sub IServiceActionLine_TemplatePopulateLineData(line As ServiceActionTemplateLine, dfProject As Platform.Core.Enumerations.TransactionLevelMethod) Implements IServiceActionLine.TemplatePopulateLineData

            ' Account, Description and Notes are copied from the template line unconditionally.
            ' The remaining fields are copied only where write permission allows it.
            Account = line.Account
            Description = line.Description
            Notes = line.Notes

            ' Populate project only if Transactino header project not set
            If Me.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByLine AndAlso line.Project <> 0 Then
                Project = line.Project
            End If

            ' These fields are copied when this line allows writing them. In this class
            ' CanWriteProperty closes Account2, Location and UnitOfMeasure, so only overriding
            ' subclasses receive them, while Quantity falls through to the base check.
            If CanWriteProperty(NameOf(Account2)) Then Account2 = line.Account2
            If CanWriteProperty(NameOf(Location)) Then Location = line.Location
            If CanWriteProperty(NameOf(UnitOfMeasure)) Then UnitOfMeasure = line.UnitOfMeasure
            If CanWriteProperty(NameOf(Quantity)) Then Quantity = line.Quantity

            ' The paired fields need permission on both lines, so a template line of a kind that
            ' hides labour or costs does not overwrite this line.
            If CanWriteProperty(NameOf(LabourType)) AndAlso line.CanWriteProperty(NameOf(LabourType)) Then LabourType = line.LabourType
            If CanWriteProperty(NameOf(LabourRate)) AndAlso line.CanWriteProperty(NameOf(LabourRate)) Then LabourRate = line.LabourRate

            ' The order matters because each assignment fires the cost and charge rules. Cost and
            ' Charge are set first, and then UnitCost and UnitCharge recompute them. A template
            ' with Cost 90 and UnitCost 25 at quantity 4 ends with Cost 100.
            If CanWriteProperty(NameOf(Cost)) AndAlso line.CanWriteProperty(NameOf(Cost)) Then Cost = line.Cost
            If CanWriteProperty(NameOf(Charge)) AndAlso line.CanWriteProperty(NameOf(Charge)) Then Charge = line.Charge


            If CanWriteProperty(NameOf(UnitCost)) AndAlso line.CanWriteProperty(NameOf(UnitCost)) Then UnitCost = line.UnitCost
            If CanWriteProperty(NameOf(UnitCharge)) AndAlso line.CanWriteProperty(NameOf(UnitCharge)) Then UnitCharge = line.UnitCharge

            If CanWriteProperty(NameOf(TaxCode)) AndAlso line.CanWriteProperty(NameOf(TaxCode)) Then TaxCode = line.TaxCode
            ' Runs after the per-line check above, so wherever both lines allow writing Project,
            ' the template's project is applied here as well.
            If CanWriteProperty(NameOf(Project)) AndAlso line.CanWriteProperty(NameOf(Project)) Then Project = line.Project
        End Sub


        ''' <summary>
        ''' Adds two automatic postings of BaseCost for the root's transaction number, reference,
        ''' date and line project. The amount sits in the first amount slot on the service group's
        ''' work-in-progress control and in the second slot on its closing control, so the pair
        ''' balances. The line must be attached, since the root's service item details are used
        ''' without a null check.
        ''' </summary>
        Friend Overridable Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))

            Dim parent As ServiceAction = Me.RootParent
            Dim ServiceGroup As ServiceGroupDetailInfo = parent.ServiceItemDetails.ServiceGroup
            AutoPostings.Add(GLPosting.NewObject(ServiceGroup.WorkInProgressControl.Id, Me.BaseCost, Decimal.Zero, "AUTOPOSTING", parent.TransactionNumber, parent.Reference, parent.TransactionDate, Calvefen.Vision.Platform.Core.Enumerations.TransactionType.ServiceAction, Me.Project))
            AutoPostings.Add(GLPosting.NewObject(ServiceGroup.ClosingWorkInProgressControl.Id, Decimal.Zero, Me.BaseCost, "AUTOPOSTING", parent.TransactionNumber, parent.Reference, parent.TransactionDate, Calvefen.Vision.Platform.Core.Enumerations.TransactionType.ServiceAction, Me.Project))

        End Sub

        ''' <summary>
        ''' An empty hook; subclasses that post to the service ledger add their lines to Postings.
        ''' </summary>
        Protected Friend Overridable Sub AddServiceLedgerPostings(ByVal Postings As List(Of IPostSVTransactionLine))

        End Sub

#Region "Biz Rules"

        ''' <summary>
        ''' Closes most fields in the base class, and subclasses reopen them by overriding.
        ''' "Tracking" and "Materials" are matched by literal name because they are not registered
        ''' properties of this class. Any name not listed falls back to the CSLA base authorization
        ''' check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Select Case propertyName

                Case _Account2Property.Name
                    Return False

                Case _AssemblyProperty.Name,
                     _UnitOfMeasureProperty.Name,
                     _LocationProperty.Name
                    Return False

                Case _TaxCodeProperty.Name,
                     _TaxProperty.Name,
                     _ReferenceProperty.Name,
                     _TransactionNumberProperty.Name
                    Return False

                Case _LabourRateProperty.Name,
                     _LabourTypeProperty.Name,
                     _StartDateTimeProperty.Name,
                     _EndDateTimeProperty.Name,
                     _QuantityHoursMinutesProperty.Name,
                     _QuantityUnitsProperty.Name
                    Return False

                Case _CostProperty.Name,
                     _UnitCostProperty.Name
                    ' Cost fields open only while the root action is unprocessed and AllowEditCost
                    ' is True. Since AllowEditCost is False here, they stay closed in this class,
                    ' and the line must be attached for RootParent.IsProcessed to be read.
                    Return Not RootParent.IsProcessed AndAlso AllowEditCost

                Case _ReadingDateProperty.Name,
                     _ReadingProperty.Name

                    Return False

                Case "Tracking", "Materials"
                    Return False

                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        ''' <summary>
        ''' Each property gets a priority -5 rule first, ahead of the other rules. The cost rules at
        ''' priority 6 then run before the charge rules at 7, so a Quantity change recomputes Cost
        ''' before Charge. ProjectRequired is added without a priority.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Set Rule to stop validation whilst transaction is posted
            For Each prop As IPropertyInfo In FieldManager.GetRegisteredProperties
                ' Registers the processed-state guard on every property known to the field
                ' manager, so no later rule for a property runs on a processed action.
                ValidationRules.AddRule(AddressOf PreventValidationRulesWhenProcessed, prop, -5)
            Next

            ValidationRules.AddRule(AddressOf ProjectRequired, _ProjectProperty)
            ValidationRules.AddRule(AddressOf ChargeUpdated, _UnitChargeProperty, 7)
            ValidationRules.AddRule(AddressOf ChargeUpdated, _ChargeProperty, 7)
            ValidationRules.AddRule(AddressOf ChargeUpdated, _QuantityProperty, 7)
            ValidationRules.AddRule(AddressOf CostUpdated, _UnitCostProperty, 6)
            ValidationRules.AddRule(AddressOf CostUpdated, _CostProperty, 6)
            ValidationRules.AddRule(AddressOf CostUpdated, _QuantityProperty, 6)
        End Sub

        Private Shared Function PreventValidationRulesWhenProcessed(target As ServiceActionLine, e As Csla.Validation.RuleArgs) As Boolean
            ' A detached line gives Nothing, which the If treats as False, so rules still run. The
            ' guard returns True so it never adds a broken rule; it only stops the rules after it.
            If target.RootParent?.IsProcessed Then e.StopProcessing = True
            Return True
        End Function

        '********************************************************' 
        ' Rule Name   : Value Required
        ' Created     : 23.May.2008
        ' Used by     : Quantity, Unit Cost, Cost, Unit Charge, Charge
        ' Business Rule:
        '********************************************************'
        Protected Shared Function ValueRequired(ByVal target As ServiceActionLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Dim RuleCheck As New Platform.Validation.RequiredAttribute
            e.Description = RuleCheck.ErrorMessage

            Return RuleCheck.IsValid(CallByName(target, e.PropertyName, CallType.Get))

        End Function


        '********************************************************' 
        ' Rule Name   : Charge Updated
        ' Created     : 21.MAY.2008
        ' Used by     : UNIT CHARGE, Charge
        ' Business Rule:
        ' Must update unit Price or Price.
        '   This also triggers recalc of gross price.
        '********************************************************'
        Protected Shared Function ChargeUpdated(ByVal target As ServiceActionLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' When RuleState is set on the line, the rule returns at once without recalculating.
            If target.RuleState Then Return True
            ' BypassPropertyChecks stops the assignments below from firing these rules again. Each
            ' value still passes through its rounding setter.
            Using target.BypassPropertyChecks
                If e.PropertyName.Equals(_UnitChargeProperty.Name) OrElse
                   e.PropertyName.Equals(_QuantityProperty.Name) Then

                    ' A change to UnitCharge or Quantity recomputes Charge. UnitCharge 12.5 with
                    ' Quantity 3 gives Charge 37.50.
                    target.Charge = target.UnitCharge * target.Quantity

                ElseIf e.PropertyName.Equals(_ChargeProperty.Name) Then

                    ' A change to Charge recomputes UnitCharge, passing the current UnitCharge as
                    ' the third argument of SafeDivide. Charge 100 with Quantity 3 gives 33.3333
                    ' after the setter's 4-decimal rounding.
                    target.UnitCharge = target.Charge.SafeDivide(target.Quantity, target.UnitCharge)

                End If
            End Using
            Return True
        End Function


        '********************************************************' 
        ' Rule Name   : Cost Updated
        ' Created     : 21.MAY.2008
        ' Used by     : Unit Cost, Cost
        ' Business Rule:
        ' Must update unit Cost or Cost.
        '   This also triggers recalc of gross Cost.
        '********************************************************'
        Protected Shared Function CostUpdated(ByVal target As ServiceActionLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Mirrors ChargeUpdated for cost values, including the RuleState early exit.
            If target.RuleState Then Return True
            Using target.BypassPropertyChecks
                If e.PropertyName.Equals(_UnitCostProperty.Name) OrElse
                   e.PropertyName.Equals(_QuantityProperty.Name) Then

                    ' UnitCost 2.3456 with Quantity 3 gives 7.0368, which the Cost setter rounds
                    ' to 7.04 for a 2-decimal currency.
                    target.Cost = target.UnitCost * target.Quantity

                ElseIf e.PropertyName.Equals(_CostProperty.Name) Then

                    ' A change to Cost recomputes UnitCost from Quantity, passing the current
                    ' UnitCost as SafeDivide's third argument, and the setter keeps 4 decimals.
                    target.UnitCost = target.Cost.SafeDivide(target.Quantity, target.UnitCost)

                End If
            End Using
            Return True
        End Function


        '********************************************************' 
        ' Rule Name   : Project Required
        ' Created     : 4.FEB.2009
        ' Used by     : Project
        ' Business Rule:
        ' Validate project is valid where project level = 'By Line'
        '********************************************************'
        Private Shared Function ProjectRequired(ByVal target As ServiceActionLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' A processed action always passes. A detached line is checked normally.
            If target.RootParent?.IsProcessed Then Return True

            ' Fails only when a project is forced, set per line, and still zero. Every other case
            ' is left to CommonRules.ValidProject.
            If target.Defaults.SV.ForceProject AndAlso target.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByLine AndAlso target.Project = 0 Then
                e.Description = "A project is required"
                Return False
            Else
                Return CommonRules.ValidProject(target, e)
            End If
        End Function


#End Region
#Region "Transaction Interface"

        ''' <summary>
        ''' An empty hook that processing reaches through ITransactionLine.DoProcess. Subclasses put
        ''' their line-level processing here.
        ''' </summary>
        Protected Overridable Sub DoProcess()
        End Sub

        Private Sub ITransactionLine_DoProcess() Implements ITransactionLine.DoProcess
            DoProcess()
        End Sub
        Friend Sub MarkAsDirty()
            ' Marks the line dirty even if no field changed, so the next save includes it. The
            ' True argument is CSLA's suppressEvent flag, which skips the unknown-property-changed
            ' notification.
            MarkDirty(True)
        End Sub
        Private Sub ITransactionLine_MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MarkAsDirty()
        End Sub
        Private Function ITransactionLine_Copy() As ITransactionLine Implements ITransactionLine.Copy
            ' Clone makes a deep copy, extended properties included. The copy then gets a fresh id
            ' and is marked new, so saving inserts it rather than updating the source row, and its
            ' rules are rerun against the copied values.
            Dim newLine As ServiceActionLine = MyBase.Clone
            newLine.LoadProperty(_IdProperty, GetNextId())
            newLine.MarkNew()
            newLine.RunLineValidationRefreshRules()
            Return newLine
        End Function

#End Region


#End Region


#Region "Constructor and Factory Methods"
        '*Working Notes*
        'this class no longer has a factory mehthod
        'ServiceActionLine has been set to disable editable object
        'to ensure that RootList cancel edit  will be called on the ServiceAction object
        'this will ensure that the child loses is parent relationship and becomes valid/invalid 
        Protected Sub New()
            MyBase.New()
            ' CSLA's DisableIEditableObject makes data-binding BeginEdit, CancelEdit and EndEdit
            ' calls do nothing on the line, leaving edit levels to the owning ServiceAction.
            DisableIEditableObject = True
        End Sub

#Region "Main Factory"

        ''' <summary>
        ''' This method calls will be invoked from the ServiceActionLinelist
        ''' </summary>
        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean)
            ' Forwards to the overridable OnFetch so subclasses can read their own columns after
            ' the shared ones.
            OnFetch(edr, IsPosted)
        End Sub

        Protected Sub Child_Create()
            ' A new line gets an id from GetNextId until OnInsertUpdate replaces it, and starts at
            ' quantity 1 so unit values equal totals. Its extended properties are read for parent
            ' id 0. Rules run in the OnFetch state.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_QuantityProperty, Decimal.One)
            LoadProperty(_ReadingDateProperty, Nothing)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ServiceActionLine).Name, 0))
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        Protected Sub Child_Create(ByVal source As ServiceActionLine)
            ' Runs the normal creation first. Only the extended properties are taken from the
            ' source, as a clone, so the two lines do not share one list.
            Child_Create()

            ' Copy extnded properties list
            If source.ExtendedProperties IsNot Nothing Then
                LoadProperty(_ExtendedPropertiesProperty, source.ExtendedProperties.Clone)
            End If
        End Sub


        Protected Overridable Sub OnFetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal IsPosted As Boolean)
            ' LineType is read before the Select because it decides which column fills Account.
            ' LoadProperty is used throughout, so loading neither runs rules nor marks the line
            ' dirty.
            LoadProperty(_IdProperty, edr.GetInteger("ServiceActionLineId"))
            LoadProperty(_LineTypeProperty, edr.GetEnum(Of ServiceLineType)("ServiceActionLineTypeId"))

            LoadProperty(_SourceIdProperty, edr.GetInteger("SourceId"))
            LoadProperty(_SourceLineIdProperty, edr.GetInteger("SourceLineId"))

            Select Case LineType
                Case ServiceLineType.LB
                    LoadProperty(_AccountProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
                    LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
                    LoadProperty(_StartDateTimeProperty, edr.GetNullableDateTime("StartDateTime"))
                    LoadProperty(_EndDateTimeProperty, edr.GetNullableDateTime("EndDateTime"))


                Case ServiceLineType.PI
                    LoadProperty(_AccountProperty, edr.GetInteger("SupplierId"))
                    LoadProperty(_Account2Property, edr.GetInteger("ProductId"))
                    ' PI lines keep the supplier in Account and the product in Account2, and are
                    ' the only kind that loads Tax.
                    LoadProperty(_TaxProperty, edr.GetDecimal("ForeignTax"))

                Case ServiceLineType.IC
                    LoadProperty(_AccountProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
                    LoadProperty(_AssemblyProperty, edr.GetInteger("AssemblyId"))

                Case ServiceLineType.GL
                    LoadProperty(_AccountProperty, edr.GetInteger("AccountId"))

                Case ServiceLineType.MR
                    LoadProperty(_AccountProperty, edr.GetInteger("MeterId"))
                    LoadProperty(_ReadingProperty, edr.GetNullableDecimal("Reading"))
                    LoadProperty(_ReadingDateProperty, edr.GetNullableDateTime("ReadingDate"))
            End Select

            ' Cost and UnitCost are loaded from their foreign columns, so the stored in-memory
            ' values are in line currency. BaseCost and BaseUnitCost derive base amounts from them
            ' on demand.
            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_UnitChargeProperty, edr.GetDecimal("UnitCharge"))
            LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
            LoadProperty(_UnitCostProperty, edr.GetDecimal("ForeignUnitCost"))
            LoadProperty(_CostProperty, edr.GetDecimal("ForeignCost"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            LoadProperty(_ExchangeRateIsFixedProperty, edr.GetBoolean("ExchangeRateIsFixed"))
            LoadProperty(_ExchangeRateProperty, edr.GetDecimal("ExchangeRate"))
            LoadProperty(_SystemExchangeRateProperty, edr.GetDecimal("SystemExchangeRate"))
            LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            ' Loads the extended properties after Id is set, because Id is the key the list is
            ' read by.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ServiceActionLine).Name, Id))
        End Sub

#Region "Save Data"
        Protected Sub OnInsertUpdate(ByVal parent As ServiceAction, ByVal IsPosted As Boolean)

            ' A line with no account is neither inserted nor updated, and its children are not
            ' saved either.
            If Account = 0 Then Exit Sub

            ' ConnectionManager shares one open connection per context, so every line in a save
            ' uses the same connection as the parent.
            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Runs the subclass hook before the command is built, so values it changes are the
                ' ones that get sent.
                OnBeforeInsertUpdate(IsPosted)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceActionLine]"

                    ' The id goes in both directions. The procedure receives the current or
                    ' temporary id and returns the stored id, which is used below when the line is
                    ' new.
                    Dim ServiceActionLineIdParameter As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@ServiceActionLineId", Id)       ' Pass ID as input param as well
                    ServiceActionLineIdParameter.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@ServiceActionId", parent.Id)
                    cmd.Parameters.AddWithValue("@ServiceActionLineTypeId", LineType)

                    cmd.Parameters.AddWithValue("@SourceId", SourceId)
                    cmd.Parameters.AddWithValue("@SourceLineId", SourceLineId)
                    cmd.Parameters.AddWithValue("@SourceDocumentType", SourceDocumentType)

                    Select Case LineType
                        Case ServiceLineType.GL
                            cmd.Parameters.AddWithValue("@AccountId", Account)

                        Case ServiceLineType.MR
                            ' MR lines must be MRServiceTaskLine instances, or the cast throws.
                            ' They send the service item meter id from MeterDetails, not the raw
                            ' Account value.
                            Dim Line As MRServiceTaskLine = CType(Me, MRServiceTaskLine)
                            cmd.Parameters.AddWithValue("@ServiceItemMeterId", Line.MeterDetails.Id)
                            cmd.Parameters.AddWithValue("@Reading", Me.Reading.Value)
                            cmd.Parameters.AddWithValue("@ReadingDate", Me.ReadingDate.Value)

                        Case ServiceLineType.LB
                            cmd.Parameters.AddWithValue("@StaffId", Account)
                            cmd.Parameters.AddWithValue("@LabourRateId", LabourRate)
                            cmd.Parameters.AddWithValue("@LabourTypeId", LabourType)
                            cmd.Parameters.AddWithValue("@StartDateTime", StartDateTime)
                            cmd.Parameters.AddWithValue("@EndDateTime", EndDateTime)

                        Case ServiceLineType.IC
                            cmd.Parameters.AddWithValue("@ProductId", Account)
                            cmd.Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                            cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                            cmd.Parameters.AddWithValue("@AssemblyId", Assembly)

                        Case ServiceLineType.PI
                            cmd.Parameters.AddWithValue("@SupplierId", Account)
                            ' The product and unit of measure are sent only when the purchase has
                            ' a product in Account2.
                            If Account2 <> 0 Then
                                cmd.Parameters.AddWithValue("@ProductId", Account2)
                                cmd.Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                                cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                            End If

                    End Select

                    ' Computed from the line's current position, so reordering the list changes
                    ' the stored line number on the next save.
                    cmd.Parameters.AddWithValue("@LineNo", LineNo)
                    cmd.Parameters.AddWithValue("@TransactionNumber", TransactionNumber)
                    cmd.Parameters.AddWithValue("@Reference", Reference)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@LocationId", Location)

                    cmd.Parameters.AddWithValue("@Quantity", Quantity)

                    cmd.Parameters.AddWithValue("@UnitCharge", UnitCharge)

                    cmd.Parameters.AddWithValue("@TaxCodeId", TaxCode)
                    cmd.Parameters.AddWithValue("@CurrencyId", Currency)

                    ' The project follows the root's setting: the header project, the line
                    ' project, or DBNull when projects are off. Any other setting sends no
                    ' @ProjectId parameter.
                    Select Case RootParent.Defaults.SV.ProjectLevel
                        Case TransactionLevelMethod.ByHeader
                            cmd.Parameters.AddWithValue("@ProjectId", RootParent.Project)
                        Case TransactionLevelMethod.ByLine
                            cmd.Parameters.AddWithValue("@ProjectId", Project)
                        Case TransactionLevelMethod.None
                            cmd.Parameters.AddWithValue("@ProjectId", DBNull.Value)
                    End Select

                    cmd.Parameters.AddWithValue("@Charge", Charge)
                    ' The unconverted columns get base-currency amounts and the Foreign columns
                    ' get line-currency amounts. A Cost of 75.50 at rate 2 sends 37.75 as @Cost
                    ' and 75.50 as @ForeignCost.
                    cmd.Parameters.AddWithValue("@UnitCost", Me.BaseUnitCost)
                    cmd.Parameters.AddWithValue("@Cost", Me.BaseCost)
                    cmd.Parameters.AddWithValue("@Tax", Me.BaseTax)

                    cmd.Parameters.AddWithValue("@ForeignUnitCost", UnitCost)
                    cmd.Parameters.AddWithValue("@ForeignCost", Cost)
                    cmd.Parameters.AddWithValue("@ForeignTax", Tax)

                    cmd.Parameters.AddWithValue("@ExchangeRate", ExchangeRate)
                    cmd.Parameters.AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)

                    ' Handles database entitiy properties
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    cmd.ExecuteNonQuery()

                    ' Fetch new ID from database
                    If Me.IsNew Then
                        ' The materials list is re-keyed from the temporary id to the database id
                        ' before the line's own Id changes. Running the two steps the other way
                        ' round would lose the old key.
                        parent.Materials.UpdateLineId(Id, Convert.ToInt32(ServiceActionLineIdParameter.Value))
                        LoadProperty(_IdProperty, Convert.ToInt32(ServiceActionLineIdParameter.Value))
                    End If

                    ' Update Child Objects
                    FieldManager.UpdateChildren(Me, IsPosted)

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' A line of a processed action is never deleted from the database.
        ''' </summary>
        Protected Sub OnDeleteSelf(ByVal parent As ServiceAction)

            If parent.IsProcessed Then Exit Sub
            ' Delete Self part
            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteServiceActionLine]"
                    cmd.Parameters.AddWithValue("@ServiceActionLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using

            End Using

        End Sub

        ''' <summary>
        ''' An empty hook that runs inside OnInsertUpdate on the open connection, just before the
        ''' merge command.
        ''' </summary>
        Protected Overridable Sub OnBeforeInsertUpdate(ByVal isPosted As Boolean)

        End Sub

        ''' <summary>
        ''' Acts only for lines implementing ITrackingTransactionLine, and only when Account or
        ''' Location changed since the last load. Non-IC lines send ProductId -1, so an edited IC
        ''' line with product 12 sends 12 while other kinds send -1.
        ''' </summary>
        Protected Sub DeleteOldTrackingDetails(ByVal transactionType As TransactionType, ByVal transactionLineId As Integer)

            If TypeOf Me Is ITrackingTransactionLine Then
                If FieldManager.IsFieldDirty(_AccountProperty) OrElse
                    FieldManager.IsFieldDirty(_LocationProperty) Then
                    ScalarCommand.ExecuteNonQuery("[ic].[deleteTransactionLineTrackingDetails]", New Dictionary(Of String, Object) From {
                        {"@TransactionTypeId", transactionType},
                        {"@TransactionLineId", transactionLineId},
                        {"@ProductId", If(Me.LineType = ServiceLineType.IC, Me.Account, -1)},
                        {"@LocationId", Location}
                    }, False)
                End If
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Reruns all rules in the OnFetch state. Copy and ValidateNewLine both use it, and
        ''' subclasses can override it to add refresh steps.
        ''' </summary>
        Protected Friend Overridable Sub RunLineValidationRefreshRules()
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Lets callers holding only the interface trigger the same rule refresh as a copied line.
        ''' </summary>
        Private Sub IServiceActionLine_ValidateNewLine() Implements IServiceActionLine.ValidateNewLine
            Me.RunLineValidationRefreshRules()
        End Sub


#End Region

#End Region

    End Class
End Namespace
