' Defines the generic base types behind job transaction enquiries. The history type is an editable
' date window. It holds a preset range choice, which fills the start and end dates from the system
' date. Fetching it stores the id, defaults the range to the last month, runs the range rule to
' fill both dates, and then calls the subclass's InvalidateData. The line type is a read-only view
' of one job transaction line and maps its fields onto IEnquiryDetail. Instances are created by
' GetObject from a data reader, and only for JobCost or JobEstimate transactions. The criteria
' class carries a job id and a start and end date to a fetch.
Imports System.Data.SqlClient
Imports System.Transactions
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.ComponentModel.DataAnnotations
Imports Csla.Validation

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' The self-referencing type parameter T lets the rules and registered properties be typed
    ''' against the concrete subclass. StartDate and EndDate can only be written by callers while
    ''' DateRange is Custom. Subclasses supply InvalidateData, which runs at the end of every fetch.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class JobTransactionHistory(Of T As JobTransactionHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements Platform.Enquiry.IInvalidateViewData

#Region " Business Methods "


#Region "Properties"

        ''' <summary>
        ''' StartDate carries the start/end validation rule. Preset ranges fill it with
        ''' LoadProperty, which skips the CanWriteProperty lock and the rules. That is why
        ''' SetStartEndDate re-checks the rules itself.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                ' SetProperty goes through the framework's write check, which consults the
                ' CanWriteProperty override below. A caller's assignment is therefore refused
                ' unless DateRange is Custom.
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' EndDate has no rule of its own. It is registered as a dependent of StartDate, so
        ''' changing it re-runs the start/end comparison.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                ' Same write restriction as StartDate: only honoured while DateRange is Custom.
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Changing DateRange triggers SetStartEndDate, which overwrites both dates for any preset
        ''' value. The field is Protected so the fetch and derived classes can load it directly.
        ''' </summary>
        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                ' Setting a preset here immediately recomputes StartDate and EndDate from the
                ' system date. Setting Custom leaves the current dates in place and unlocks them
                ' for editing.
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Id is loaded only by DataPortal_Fetch from the criteria value. It has no setter, so it
        ''' stays fixed for the life of the object.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(JobTransactionHistory(Of T)._IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The rules are registered per type, and derived rules are added after the base ones via
        ''' MyBase. The DateRange rule is registered here for its side effect of loading the dates,
        ''' not to report errors.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The comparison is attached to StartDate, so an inverted window is reported against
            ' StartDate rather than EndDate.
            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, JobTransactionHistory(Of T)._StartDateProperty)
            ' Makes a change to EndDate re-run StartDate's rules, so moving EndDate before
            ' StartDate is caught without touching StartDate.
            ValidationRules.AddDependentProperty(JobTransactionHistory(Of T)._EndDateProperty, JobTransactionHistory(Of T)._StartDateProperty)
            ' SetStartEndDate always returns True, so DateRange never shows a broken rule. It only
            ' recomputes the dates when the range changes.
            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        ''' <summary>
        ''' Equal start and end dates pass, because only a strictly later start fails. For example,
        ''' a start of day 10 and an end of day 9 of the same month is broken, while both on day 10
        ''' is valid.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Every preset ends the window at the system date and starts it one month, three months,
        ''' one year or three years earlier. AddMonths clamps the day. From the last day of a 31-day
        ''' month, LastMonth starts on the last day of the shorter previous month. Custom and any
        ''' value not listed fall through and leave both dates unchanged.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty writes the value even though CanWriteProperty locks the date
                    ' for non-Custom ranges. Using SetProperty here would be refused.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            End Select

            ' LoadProperty does not run validation, so the start/end rule is re-run explicitly.
            ' This clears or raises the broken rule for the newly loaded dates. With presets the
            ' start is always before the end, so any earlier broken state is cleared.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            ' Always reports DateRange as valid, whatever the dates were set to.
            Return True

        End Function

        ''' <summary>
        ''' Locks StartDate and EndDate against writes unless DateRange is Custom. Every other
        ''' property, and the dates under Custom, defer to the base authorization check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = JobTransactionHistory(Of T)._StartDateProperty.Name OrElse propertyName = JobTransactionHistory(Of T)._EndDateProperty.Name Then
                ' A preset range owns the dates, so they may only be written through LoadProperty
                ' in SetStartEndDate.
                If Not Me.DateRange = DateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' No database access happens here. The fetch only sets Id, chooses a default range,
        ''' derives the dates and hands off to the subclass. The order matters: DateRange must be
        ''' loaded before its rule runs, or the dates stay at their default values.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))

            LoadProperty(JobTransactionHistory(Of T)._IdProperty, criteria.Value)
            ' LoadProperty does not fire the DateRange rule, so the default range alone does not
            ' set any dates. The CheckRules call below does that.
            LoadProperty(JobTransactionHistory(Of T)._DateRangeProperty, DateChoice.LastMonth)

            ' Running the DateRange rules invokes SetStartEndDate. This loads a window ending at
            ' the system date and starting one month earlier, and then validates StartDate.
            ValidationRules.CheckRules(_DateRangeProperty.Name)

            ' Called last so the subclass sees Id and the populated date window when it rebuilds
            ' its view data.
            InvalidateData()

        End Sub

        ''' <summary>
        ''' Implemented by each concrete enquiry and invoked at the end of DataPortal_Fetch, once
        ''' the dates are set.
        ''' </summary>
        Public MustOverride Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData

#End Region

    End Class

    ''' <summary>
    ''' A read-only transaction line that stores every field as a registered property. It also
    ''' satisfies IEnquiryDetail through private members, so the interface view stays off the public
    ''' surface. Instances come from GetObject, which only accepts job cost and job estimate
    ''' transaction types.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class JobTransactionLineInfo(Of T As JobTransactionLineInfo(Of T))
        Inherits CalvefenReadOnlyBase(Of T)
        Implements IEnquiryDetail

#Region " Business Methods "

#Region "Properties"

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _HeaderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.HeaderId)
        Public ReadOnly Property HeaderId() As Integer
            Get
                Return GetProperty(_HeaderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Derived on each read from the TransactionType enum name, passed through the
        ''' ToFriendlyName string extension. Nothing extra is stored.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return TransactionType.ToString().ToFriendlyName()
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of JobLineType) = RegisterProperty(Of JobLineType)(Function(c) c.AccountType)
        Public ReadOnly Property AccountType() As JobLineType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)
        Public ReadOnly Property Account() As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)
        Public ReadOnly Property AccountCode() As String
            Get
                Return GetProperty(_AccountCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription)
        Public ReadOnly Property AccountDescription() As String
            Get
                Return GetProperty(_AccountDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)
        Public ReadOnly Property LineNo() As Integer
            Get
                Return GetProperty(_LineNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationId)
        Public ReadOnly Property LocationId() As Integer
            Get
                Return GetProperty(_LocationIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)
        Public ReadOnly Property LocationCode() As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
        Public ReadOnly Property LocationDescription() As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasureId)
        Public ReadOnly Property UnitOfMeasureId() As Integer
            Get
                Return GetProperty(_UnitOfMeasureIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StageIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StageId)
        Public ReadOnly Property StageId() As Integer
            Get
                Return GetProperty(_StageIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageCode)
        Public ReadOnly Property StageCode() As String
            Get
                Return GetProperty(_StageCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StageDescription)
        Public ReadOnly Property StageDescription() As String
            Get
                Return GetProperty(_StageDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostCentreIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentreId)
        Public ReadOnly Property CostCentreId() As Integer
            Get
                Return GetProperty(_CostCentreIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostCentreCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreCode)
        Public ReadOnly Property CostCentreCode() As String
            Get
                Return GetProperty(_CostCentreCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostCentreDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentreDescription)
        Public ReadOnly Property CostCentreDescription() As String
            Get
                Return GetProperty(_CostCentreDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Protected Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Outstanding)
        Public ReadOnly Property Outstanding() As Decimal
            Get
                Return GetProperty(_OutstandingProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Public ReadOnly Property UnitCost() As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
        Public ReadOnly Property Cost() As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCharge)
        Public ReadOnly Property UnitCharge() As Decimal
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public ReadOnly Property Charge() As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupReference)
        Public ReadOnly Property GroupReference() As String
            Get
                Return GetProperty(_GroupReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LineReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LineReference)
        Public ReadOnly Property LineReference() As String
            Get
                Return GetProperty(_LineReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostCategoryIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCategoryId)
        Public ReadOnly Property CostCategoryId() As Integer
            Get
                Return GetProperty(_CostCategoryIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostCategoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategoryCode)
        Public ReadOnly Property CostCategoryCode() As String
            Get
                Return GetProperty(_CostCategoryCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostCategoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategoryDescription)
        Public ReadOnly Property CostCategoryDescription() As String
            Get
                Return GetProperty(_CostCategoryDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCodeId)
        Public ReadOnly Property TaxCodeId() As Integer
            Get
                Return GetProperty(_TaxCodeIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription() As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ForeignUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignUnitCost)
        Public ReadOnly Property ForeignUnitCost() As Decimal
            Get
                Return GetProperty(_ForeignUnitCostProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ForeignTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignTax)
        Public ReadOnly Property ForeignTax() As Decimal
            Get
                Return GetProperty(_ForeignTaxProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CurrencyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CurrencyId)
        Public ReadOnly Property CurrencyId() As Integer
            Get
                Return GetProperty(_CurrencyIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CurrencyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyCode)
        Public ReadOnly Property CurrencyCode() As String
            Get
                Return GetProperty(_CurrencyCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CurrencyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyDescription)
        Public ReadOnly Property CurrencyDescription() As String
            Get
                Return GetProperty(_CurrencyDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ExchangeRateIsFixed)
        Public ReadOnly Property ExchangeRateIsFixed() As Boolean
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
        Public ReadOnly Property ExchangeRate() As Decimal
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SystemExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SystemExchangeRate)
        Public ReadOnly Property SystemExchangeRate() As Decimal
            Get
                Return GetProperty(_SystemExchangeRateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureFactorProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitOfMeasureFactor)
        Public ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return GetProperty(_UnitOfMeasureFactorProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)
        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)
        Public ReadOnly Property SalesRepresentativeName() As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Private, so ObjectType is visible to callers only through IEnquiryDetail.ObjectType.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        Private ReadOnly Property ObjectType() As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)


        ''' <summary>
        ''' The IEnquiryDetail members below are private implementations. They can only be reached
        ''' by casting to the interface, and each one reads an existing property or returns a fixed
        ''' value.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                ' The enquiry line number is the same value as the public LineNo property.
                Return Me.LineNo
            End Get
        End Property

        ''' <summary>
        ''' Wraps the non-nullable TransactionType in a Nullable. The interface value is therefore
        ''' never Nothing for these lines.
        ''' </summary>
        Private ReadOnly Property TransactionTypeDetail() As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                ' The interface's transaction id is this line's HeaderId, not its own Id.
                Return Me.HeaderId
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType() As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                ' Job lines carry no alternate transaction, so the nullable type is Nothing.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                ' Nothing converted to Integer is 0, so the alternate id is always 0.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                ' The enquiry object id is reported as the Account value. It does not come from
                ' the registered object id property.
                Return Me.Account
            End Get
        End Property

        Private ReadOnly Property ObjectTypeDetail() As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Me.ObjectType
            End Get
        End Property

        Private ReadOnly Property AuditNoDetail() As String Implements IEnquiryDetail.AuditNo
            Get
                ' Reads the same backing field as the public AuditNo property, so both always
                ' agree.
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Private ReadOnly Property SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                ' Returns 0, because Nothing converts to 0 for an Integer. The same applies to
                ' SourceOrderLineId below.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Protected so the class is only built by derived types and through the data portal's
        ''' child fetch in GetObject.
        ''' </summary>
        Protected Sub New()
            ' factory methods are used.
        End Sub

        ''' <summary>
        ''' The transaction type is checked before the reader is touched. Only JobCost and
        ''' JobEstimate reach DataPortal.FetchChild, which passes the reader and type on to T's
        ''' child fetch. Any other type throws InvalidOperationException without consuming a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader, ByVal JobTransactionType As TransactionType) As T

            If JobTransactionType = TransactionType.JobCost OrElse JobTransactionType = TransactionType.JobEstimate Then
                Return DataPortal.FetchChild(Of T)(dr, JobTransactionType)
            Else
                Throw New InvalidOperationException("Only job transaction types are allowed")
            End If

        End Function

#End Region

    End Class

    ''' <summary>
    ''' Criteria class to view transactions
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobTransactionViewCriteria
        Inherits CriteriaBase

        ''' <summary>
        ''' The fields are set once in the constructor and exposed read-only, so a criteria object
        ''' cannot change after it is built. The constructor does not compare the start and end
        ''' dates.
        ''' </summary>
        Private _startDate, _endDate As Date
        Private _jobid As Integer
        Public ReadOnly Property StartDate() As Date
            Get
                Return _startDate
            End Get
        End Property
        Public ReadOnly Property EndDate() As Date
            Get
                Return _endDate
            End Get
        End Property
        Public ReadOnly Property JobId() As Integer
            Get
                Return _jobid
            End Get
        End Property
        ''' <summary>
        ''' The argument order is job id, then start date, then end date.
        ''' </summary>
        Public Sub New(ByVal JobId As Integer, ByVal startDate As Date, ByVal endDate As Date)
            _startDate = startDate
            _endDate = endDate
            _jobid = JobId

        End Sub
    End Class

End Namespace
