' Provides generic CSLA base types for looking at one account's transactions over a date window,
' plus small types that fix generic enquiry classes to projects. AccountTransactionHistory is
' fetched by id through DataPortal_Fetch. That fetch defaults the window to LastMonth and runs the
' DateRange rule, which fills StartDate and EndDate from the system date. It then calls the
' subclass's InvalidateData. AccountTransactionLineInfo is a read-only row built as a data portal
' child from an ExtendedSafeDataReader, and it exposes its fields again through IEnquiryDetail and
' ITransactionLineViewerInfo. AccountTransactionViewCriteria carries an account id with a start
' and end date as immutable values.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Reflection
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Persistence.General_Ledger

Namespace GeneralLedger.Enquiry


    ''' <summary>
    ''' Self-referencing generic base: T must derive from AccountTransactionHistory(Of T), so the
    ''' shared rule methods can take a strongly typed target and RegisterProperty lambdas can name
    ''' members of T. Subclasses supply InvalidateData and any loading of the actual transactions.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class AccountTransactionHistory(Of T As AccountTransactionHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Has no setter and is assigned only by LoadProperty in DataPortal_Fetch, so the id stays
        ''' whatever the fetch criteria carried.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Protected rather than private so subclasses can load this field or check rules against
        ''' it; every change through the setter runs SetStartEndDate.
        ''' </summary>
        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Enumerations.DateChoice) = RegisterProperty(Of Enumerations.DateChoice)(Function(c) c.DateRange)
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                ' Going through SetProperty fires the rule registered for DateRange, so picking a
                ' preset immediately rewrites both dates; choosing Custom leaves the current dates
                ' as they are.
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered as DateTime while the property is typed Date; in Visual Basic these are the
        ''' same type, so the mismatch is only spelling.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                ' CanWriteProperty below refuses this write unless DateRange is Custom, so callers
                ' must switch to Custom before entering their own dates.
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                ' Same Custom-only restriction as StartDate; because EndDate is a dependency of
                ' StartDate, a change here also re-runs ValidateStartEnd.
                SetProperty(_EndDateProperty, value)
            End Set
        End Property


#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Registers two rules and one dependency; the base call comes first so any rules it adds
        ''' are kept alongside these.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()


            ' The start/end check is attached only to StartDate, and the dependency registered
            ' below is what makes edits to EndDate re-run it.
            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
            ' This is a value-setting rule rather than a check: it fires whenever DateRange
            ' changes or its rules are checked, and it recomputes the dates.
            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
            ' Changing EndDate re-runs the rules of StartDate, so one broken-rule entry on
            ' StartDate covers both ends of the window.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

        End Sub

        ''' <summary>
        ''' Fails only when the start is strictly later than the end; equal dates pass, so a
        ''' single-day window is allowed. For example, start 1 May with end 30 April is broken, and
        ''' start 1 May with end 1 May is valid.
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
        ''' Always returns True, so DateRange itself never shows as broken; its only job is to reset
        ''' the dates and then re-check them.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Custom and any value not listed fall through with no change, so the last dates
            ' loaded or typed are kept.
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty is used instead of SetProperty because the dates are not
                    ' writable outside Custom and this code must set them anyway. With a system
                    ' date of 31 March, AddMonths(-1) gives 28 or 29 February, since .NET clamps
                    ' to the last valid day of the month.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate())
                Case DateChoice.LastQuarter
                    ' Each end is read from SystemDate separately. With a system date of 15 March,
                    ' LastQuarter gives 15 December of the year before through 15 March.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate())
                Case DateChoice.LastYear
                    ' AddYears(-1) on 29 February gives 28 February of the prior year, so the
                    ' window can be a day short of a full leap year.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate())
                Case DateChoice.LastThreeYears
                    ' The three-year window still ends on the system date itself, so the range
                    ' includes today's date and both ends are inclusive as far as ValidateStartEnd
                    ' is concerned.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate())
            End Select
            ' LoadProperty does not run rules, so the new dates are validated here explicitly;
            ' this also refreshes any broken rule left by earlier custom dates.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

        ''' <summary>
        ''' Overridden to lock StartDate and EndDate whenever a preset range is active; every other
        ''' property falls back to the base authorization result.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                ' Only Custom unlocks the dates; every preset, including LastMonth which the fetch
                ' sets, makes them read-only through the setters.
                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If
            ' Even for the date properties under Custom, the base check still applies, so this
            ' override can only narrow what is writable, never widen it.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Called by the CSLA data portal through reflection with a SingleCriteria carrying the
        ''' account id. The order matters: id, then range, then rules, then data reload.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            ' The id is loaded first so that InvalidateData, called at the end, already sees which
            ' account to read.
            LoadProperty(_IdProperty, criteria.Value)
            ' Loading the range does not fire its rule, so at this point StartDate and EndDate
            ' still hold their default values.
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ' Explicitly runs SetStartEndDate; without this call the dates would stay at
            ' DateTime.MinValue and the first reload would use an empty window.
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            ' Runs last so the subclass reloads its data with the id and a full date window
            ' already in place.
            InvalidateData()
        End Sub

        ''' <summary>
        ''' Supplied by each concrete history; it is also the entry point that the
        ''' IInvalidateViewData interface exposes to callers outside this class.
        ''' </summary>
        Public MustOverride Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Read-only base for one transaction line row, again self-referencing through T. Values are
    ''' set only while the child fetch of T runs, since none of the properties has a setter.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class AccountTransactionLineInfo(Of T As AccountTransactionLineInfo(Of T))
        Inherits CalvefenReadOnlyBase(Of T)
        Implements IEnquiryDetail
        Implements Common.Enquiry.ITransactionLineViewerInfo

#Region " Business Methods "

#Region "Property Definitions"

        ''' <summary>
        ''' Protected so subclasses can load it during their child fetch; every other field in this
        ''' class follows the same pattern.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Also serves as ITransactionLineViewerInfo.TransactionLineId, so the line's own id and
        ''' the viewer's line id are the same value.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Backs the viewer interface's TransactionId; the IEnquiryDetail interface reports
        ''' HeaderId under that name instead, so the two interfaces can carry different ids.
        ''' </summary>
        Protected Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public ReadOnly Property TransactionId As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyCode)
        Public ReadOnly Property PartyCode As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyDescription)
        Public ReadOnly Property PartyDescription As String
            Get
                Return GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The property shares its name with the enum type; within the class, PartyType refers to
        ''' this property, and it is the value PartyTypeName reads.
        ''' </summary>
        Protected Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) = RegisterProperty(Of PartyType)(Function(c) c.PartyType)
        Public ReadOnly Property PartyType As PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Has no registered field; it is derived on each read from the enum member's name passed
        ''' through the ToFriendlyName extension.
        ''' </summary>
        Public ReadOnly Property PartyTypeName As String
            Get
                Return PartyType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public ReadOnly Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)
        Public ReadOnly Property SalesRepresentativeCode As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)
        Public ReadOnly Property SalesRepresentativeName As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' The registered property name comes from the lambda, so it is QuantityInvoice even though
        ''' the field name says QuantityInvoiced.
        ''' </summary>
        Protected Shared ReadOnly _QuantityInvoicedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityInvoice)
        Public ReadOnly Property QuantityInvoice As Decimal
            Get
                Return GetProperty(_QuantityInvoicedProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOrder)
        Public ReadOnly Property QuantityOrder As Decimal
            Get
                Return GetProperty(_QuantityOrderProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityDeliverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityDeliver)
        Public ReadOnly Property QuantityDeliver As Decimal
            Get
                Return GetProperty(_QuantityDeliverProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DueInProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DueIn)
        Public ReadOnly Property DueIn As Decimal
            Get
                Return GetProperty(_DueInProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DueOutProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DueOut)
        Public ReadOnly Property DueOut As Decimal
            Get
                Return GetProperty(_DueOutProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CompletedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Completed)
        Public ReadOnly Property Completed As Boolean
            Get
                Return GetProperty(_CompletedProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceExclusive)
        Public ReadOnly Property UnitPriceExclusive As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceInclusive)
        Public ReadOnly Property UnitPriceInclusive As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Public ReadOnly Property DiscountAmount As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable so a line without a delivery date can be told apart from one dated
        ''' DateTime.MinValue.
        ''' </summary>
        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate As Nullable(Of DateTime)
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceDocumentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceDocumentId)
        Public ReadOnly Property SourceDocumentId As Integer
            Get
                Return GetProperty(_SourceDocumentIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceDocumentType)
        Public ReadOnly Property SourceDocumentType As String
            Get
                Return GetProperty(_SourceDocumentTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceDocumentNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceDocumentNumber)
        Public ReadOnly Property SourceDocumentNumber As String
            Get
                Return GetProperty(_SourceDocumentNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceLineId)
        Public ReadOnly Property SourceLineId As Integer
            Get
                Return GetProperty(_SourceLineIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)
        Public ReadOnly Property SourceOrderId As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId)
        Public ReadOnly Property SourceOrderLineId As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returned as IEnquiryDetail.TransactionId, which ties the detail view to the header
        ''' record rather than to TransactionId.
        ''' </summary>
        Protected Shared ReadOnly _HeaderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.HeaderId)
        Public ReadOnly Property HeaderId As Integer
            Get
                Return GetProperty(_HeaderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        ''' <summary>
        ''' The enum is exposed directly to the viewer interface; IEnquiryDetail receives the same
        ''' value widened to a nullable type.
        ''' </summary>
        Public ReadOnly Property TransactionType As TransactionType Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed the same way as PartyTypeName and not stored, so it always follows
        ''' TransactionType.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _TransactionUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TransactionUsedorComplete)
        Public ReadOnly Property TransactionUsedorComplete As Boolean
            Get
                Return GetProperty(_TransactionUsedorCompleteProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LineUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LineUsedorComplete)
        Public ReadOnly Property LineUsedorComplete As Boolean
            Get
                Return GetProperty(_LineUsedorCompleteProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)
        Public ReadOnly Property LineNumber As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' A separate field from _ObjectTypeProperty below; this one is exposed publicly, while the
        ''' other feeds IEnquiryDetail.ObjectType.
        ''' </summary>
        Protected Shared ReadOnly _PartyObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.PartyObjectType)
        Public ReadOnly Property PartyObjectType As ObjectType
            Get
                Return GetProperty(_PartyObjectTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyId)
        Public ReadOnly Property PartyId As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderNumber)
        Public ReadOnly Property SourceOrderNumber As String
            Get
                Return GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderReference)
        Public ReadOnly Property SourceOrderReference As String
            Get
                Return GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuoteStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteStatus)
        Public ReadOnly Property QuoteStatus As String
            Get
                Return GetProperty(_QuoteStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered by name with an explicit PropertyInfo because the class has no public
        ''' ObjectType property for a lambda to point at; it is only readable through
        ''' IEnquiryDetail.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(New PropertyInfo(Of ObjectType)("ObjectType"))

        ''' <summary>
        ''' Registered by name in the same way, since no public ObjectId property exists in this
        ''' class.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("ObjectId"))

#End Region

#Region " IEnquiryDetail "

        ''' <summary>
        ''' The IEnquiryDetail members are private explicit implementations, so they are reachable
        ''' only through the interface and do not clash with the public properties of the same
        ''' names.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' The non-nullable TransactionType widens to the nullable interface type here, so this
        ''' member never returns null.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Maps to HeaderId, not TransactionId, so enquiry code that follows this id lands on the
        ''' header record.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return HeaderId
            End Get
        End Property

        ''' <summary>
        ''' Nothing here is a null TransactionType?, which means no alternate transaction type is
        ''' available for any line.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing from an Integer member yields 0, not null.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Read from the by-name _ObjectTypeProperty field, not from the public PartyObjectType.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Reports the party id as the object id, together with the type given by
        ''' IEnquiryDetail_ObjectType.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return PartyId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return SourceOrderId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return SourceOrderLineId
            End Get
        End Property

#End Region

#Region "Shared Factory Methods"

        ''' <summary>
        ''' DataPortal.FetchChild creates a T and passes the reader and transaction type to its
        ''' child fetch, so T must provide a child fetch taking these two arguments. The reader must
        ''' already be positioned on the row to read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal transactionType As TransactionType) As T
            Return DataPortal.FetchChild(Of T)(dr, transactionType)
        End Function

        ''' <summary>
        ''' Overload for readers whose transaction type comes from the row itself; T needs a
        ''' matching one-argument child fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As T
            Return DataPortal.FetchChild(Of T)(edr)
        End Function

#End Region


#Region " Constructor "

        ''' <summary>
        ''' Default constructor made protected for shared factory
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub New()
        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Sealed criteria object; the three values are set once in the constructor and exposed
    ''' read-only, so a criteria instance cannot change after it reaches the data portal.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AccountTransactionViewCriteria
        Inherits CriteriaBase

        ''' <summary>
        ''' The lower-case accountId property name is kept as is; code that binds by name must use
        ''' the same spelling.
        ''' </summary>
        Private _accountId As Integer
        Public ReadOnly Property accountId() As Integer
            Get
                Return _accountId
            End Get

        End Property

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


        ''' <summary>
        ''' Values are stored exactly as passed: no check that startDate &lt;= endDate is made here,
        ''' unlike ValidateStartEnd on the history object.
        ''' </summary>
        Public Sub New(ByVal accountId As Integer, ByVal startDate As DateTime, ByVal endDate As DateTime)
            _accountId = accountId
            _startDate = startDate
            _endDate = endDate
        End Sub
    End Class

    ''' <summary>
    ''' Binds the generic document store list to itself, adding no members of its own.
    ''' </summary>
    <Serializable()> _
   Public Class ProjectDocumentStoreInfoList
        Inherits Common.Enquiry.DocumentStoreInfoList(Of ProjectDocumentStoreInfoList)

#Region "Constructors"

        ''' <summary>
        ''' Default constructor.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Only forwards to the base constructor; all list behaviour comes from
            ' DocumentStoreInfoList.
            MyBase.New()
        End Sub

#End Region

    End Class
    ''' <summary>
    ''' Project form of the generic case file history; its one change is the object type it reports.
    ''' </summary>
    <Serializable()> _
    Public Class ProjectCaseFileHistory
        Inherits ContactManagement.Enquiry.CaseFileHistory(Of ProjectCaseFileHistory)

#Region "Properties"

        ''' <summary>
        ''' Always Project, so any base-class logic that reads ObjectType works with project
        ''' records.
        ''' </summary>
        Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
            Get
                Return Enumerations.ObjectType.Project
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Public, so the type can be created without arguments, with setup left to
        ''' CaseFileHistory.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

#End Region

    End Class

End Namespace
