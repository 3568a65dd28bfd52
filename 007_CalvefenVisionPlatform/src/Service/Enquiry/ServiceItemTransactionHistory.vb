' Two generic CSLA base classes for a service item's transaction enquiry, each closed over its own
' derived type. The editable header holds an item id and a date window. Picking a preset DateRange
' fills StartDate and EndDate from the system date through a validation rule, and only the Custom
' choice leaves those two dates writable. Fetch loads the id, selects LastMonth, runs the rules so
' the dates are filled, then calls InvalidateData, which each derived class supplies. The
' read-only line class holds one transaction line's values, is built as a data portal child from a
' data reader, and maps a subset onto the enquiry-detail interface.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Enquiry

    ''' <summary>
    ''' The constraint makes T the derived class itself, so rule methods typed Of T receive the
    ''' concrete object and the CSLA base works with that type. Serializable lets the object cross
    ''' the data portal.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class ServiceItemTransactionHistory(Of T As ServiceItemTransactionHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData


#Region "business properties"

        ''' <summary>
        ''' The Id has no setter; it is loaded only from the fetch criteria.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Declared Protected so derived classes can reach it. Setting DateRange runs
        ''' SetStartEndDate, which rewrites both dates unless the choice is Custom.
        ''' </summary>
        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Enumerations.DateChoice) = RegisterProperty(Of Enumerations.DateChoice)(Function(c) c.DateRange)
        Public Property DateRange As Enumerations.DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As Enumerations.DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only when DateRange is Custom (see CanWriteProperty). It carries the
        ''' start-after-end rule.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Has no rule of its own. It is registered as a dependency of StartDate, so changing it
        ''' re-checks StartDate's rule.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

#End Region

#Region "business methods"

        ''' <summary>
        ''' The start-after-end check is attached to StartDate, so a broken range is reported
        ''' against StartDate. SetStartEndDate is attached to DateRange and runs as a side effect
        ''' whenever that property's rules are checked.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
            ' Makes a change to EndDate re-run StartDate's rules. Without it, moving the end date
            ' before the start would leave no error until StartDate itself changed.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

        End Sub

        ''' <summary>
        ''' Equal values pass, because only a strictly later start fails. Times of day take part in
        ''' the comparison: a start one hour after the end on the same day is broken.
        ''' </summary>
        Private Shared Function ValidateStartEnd(target As T, e As Csla.Validation.RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Always returns True, so DateRange never shows as broken. LoadProperty writes the values
        ''' directly, which avoids the write-lock in CanWriteProperty and skips the per-property
        ''' rule run. That is why the StartDate rules are checked explicitly afterwards.
        ''' </summary>
        Private Shared Function SetStartEndDate(target As T, e As Csla.Validation.RuleArgs) As Boolean
            ' Custom, and any value not listed, leaves both dates untouched. A window the user
            ' typed, or the last preset's window, therefore survives a switch to Custom.
            Select Case target.DateRange
                ' End is the system date and start is one calendar month earlier. AddMonths clamps
                ' the day, so a system date on the 31st gives a start on the 30th when the
                ' previous month has 30 days.
                Case Enumerations.DateChoice.LastMonth
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                ' Three calendar months back, with the same day clamping as AddMonths(-1).
                Case Enumerations.DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                ' AddYears(-1) from the 29th of February gives the 28th of February of the year
                ' before.
                Case Enumerations.DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                ' Three years back. The end is again the system date.
                Case Enumerations.DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select

            ' Re-validates the range because LoadProperty ran no rules. After a preset the start
            ' is never after the end, so any earlier error clears. Under Custom, the current
            ' values are checked again.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True

        End Function

        ''' <summary>
        ''' Reports StartDate and EndDate as not writable while a preset range is in force, so only
        ''' SetStartEndDate can change them then. Other property names defer to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso DateRange <> Enumerations.DateChoice.Custom Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region "control methods"

        ''' <summary>
        ''' Called by the data portal with a criteria carrying the item id. The order matters.
        ''' LoadProperty on DateRange does not run rules, so the explicit CheckRules is what
        ''' triggers SetStartEndDate to fill the dates. InvalidateData comes last so the derived
        ''' class sees the final window.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of T, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            ' The default window is one month back from the system date.
            LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

        ''' <summary>
        ''' Derived classes implement this. It runs at the end of every fetch and is also exposed
        ''' through IInvalidateViewData for other callers.
        ''' </summary>
        Public MustOverride Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

#End Region

    End Class

    ''' <summary>
    ''' An immutable snapshot of one transaction line, with T again being the derived type. All
    ''' values are loaded when the object is created and no property has a setter.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class ServiceItemTransactionLineInfo(Of T As ServiceItemTransactionLineInfo(Of T))
        Inherits platform.Core.CalvefenReadOnlyBase(Of T)
        Implements Core.IEnquiryDetail
        Implements Common.Enquiry.ITransactionLineViewerInfo


#Region "Properties"

        ''' <summary>
        ''' Also serves as the line id for ITransactionLineViewerInfo.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' This defaults to 0 (no type) when the row supplies no transaction type.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType, CType(0, Enumerations.TransactionType))
        Public ReadOnly Property TransactionType As Enumerations.TransactionType Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionTypeName)
        ''' <summary>
        ''' Computed from TransactionType rather than read from its registered field, so it always
        ''' follows the loaded type. For an undefined value such as the default 0, the enum's
        ''' ToString yields its digits before ToFriendlyName is applied.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public ReadOnly Property TransactionId As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the source row has no transaction date. The same applies to DeliveryDate.
        ''' </summary>
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date?
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)
        Public ReadOnly Property LineNumber As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate() As Date?
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' The quantity and money values are nullable, so a missing figure stays Nothing rather
        ''' than becoming zero. Consumers must handle Nothing before doing arithmetic.
        ''' </summary>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity As Decimal?
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitCostExclusiveProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitCostExclusive)
        Public ReadOnly Property UnitCostExclusive As Decimal?
            Get
                Return GetProperty(_UnitCostExclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitCostInclusiveProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitCostInclusive)
        Public ReadOnly Property UnitCostInclusive As Decimal?
            Get
                Return GetProperty(_UnitCostInclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice As Decimal?
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage As Decimal?
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.DiscountAmount)
        Public ReadOnly Property DiscountAmount As Decimal?
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Tax)
        Public ReadOnly Property Tax As Decimal?
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Total)
        Public ReadOnly Property Total As Decimal?
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Integer key with its Code and Description text. The same triple repeats for project, tax
        ''' code, party, sales representative and unit of measure.
        ''' </summary>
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

        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public ReadOnly Property Project() As Integer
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

        ''' <summary>
        ''' Party and PartyObjectType together identify the counterparty object and feed
        ''' IEnquiryDetail's ObjectId and ObjectType.
        ''' </summary>
        Protected Shared ReadOnly _PartyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Party)
        Public ReadOnly Property Party As Integer
            Get
                Return GetProperty(_PartyProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyObjectTypeProperty As PropertyInfo(Of Enumerations.ObjectType) = RegisterProperty(Of Enumerations.ObjectType)(Function(c) c.PartyObjectType)
        Public ReadOnly Property PartyObjectType As Enumerations.ObjectType
            Get
                Return GetProperty(_PartyObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered by name with no public property in this class, so its value is reachable only
        ''' through the property-info field.
        ''' </summary>
        Protected Shared ReadOnly _PartyTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(New PropertyInfo(Of String)("PartyTypeName"))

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

        Protected Shared ReadOnly _SalesRepresentativeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeDescription)
        Public ReadOnly Property SalesRepresentativeDescription As String
            Get
                Return GetProperty(_SalesRepresentativeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        ''' <summary>
        ''' Non-nullable, so an unloaded value reads as Date's default rather than Nothing. The same
        ''' holds for LastModifiedOn.
        ''' </summary>
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuoteStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteStatus)
        Public ReadOnly Property QuoteStatus As String
            Get
                Return GetProperty(_QuoteStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' The source order fields link this line back to the order line it came from. The two ids
        ''' are also exposed through IEnquiryDetail.
        ''' </summary>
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

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _RequisitionStatusProperty As PropertyInfo(Of Enumerations.PurchaseRequisitionStatus) = RegisterProperty(Of Enumerations.PurchaseRequisitionStatus)(Function(c) c.RequisitionStatus)
        Public ReadOnly Property RequisitionStatus As Enumerations.PurchaseRequisitionStatus
            Get
                Return GetProperty(_RequisitionStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' The "g" format gives the enum member's name, or its digits when the value is undefined,
        ''' and ToFriendlyName is applied to that text.
        ''' </summary>
        Public ReadOnly Property RequistionStatusName As String
            Get
                Return RequisitionStatus.ToString("g").ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Like PartyTypeName, this is registered by name with no public property here.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(New PropertyInfo(Of Integer)("ObjectId"))

#Region "IEnquiryDetail"

        ''' <summary>
        ''' The IEnquiryDetail members are implemented privately, so they are reachable only through
        ''' the interface and simply forward to the public properties.
        ''' </summary>
        Private ReadOnly Property LineNumberImpl As Integer Implements Core.IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens to a nullable type but always returns a value, including 0 when no type was
        ''' supplied.
        ''' </summary>
        Private ReadOnly Property TransactionTypeImpl As Enumerations.TransactionType? Implements Core.IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionIdImpl As Integer Implements Core.IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' The alternate type is always Nothing, which is an empty nullable.
        ''' </summary>
        Private ReadOnly Property TransactionTypeAlternateImpl As Enumerations.TransactionType? Implements Core.IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing converted to Integer is 0, so the alternate id always reads 0.
        ''' </summary>
        Private ReadOnly Property TransactionIdAlternateImpl As Integer Implements Core.IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property PartyObjectTypeImpl As Enumerations.ObjectType Implements Core.IEnquiryDetail.ObjectType
            Get
                Return PartyObjectType
            End Get
        End Property

        Private ReadOnly Property PartyImpl As Integer Implements Core.IEnquiryDetail.ObjectId
            Get
                Return Party
            End Get
        End Property

        Private ReadOnly Property AuditNoImpl As String Implements Core.IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        Private ReadOnly Property SourceOrderIdImpl As Integer Implements Core.IEnquiryDetail.SourceOrderId
            Get
                Return SourceOrderId
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineIdImpl As Integer Implements Core.IEnquiryDetail.SourceOrderLineId
            Get
                Return SourceOrderLineId
            End Get
        End Property

#End Region

#End Region

#Region "factory methods"

        ''' <summary>
        ''' Protected, so only derived classes and the data portal create instances.
        ''' </summary>
        Protected Sub New()
            'require use of factory methods
        End Sub

        ''' <summary>
        ''' FetchChild creates T on the local side and hands the reader to T's child fetch handler,
        ''' so the reader must already be on the row for this line. Friend limits construction to
        ''' this assembly.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As T
            Return DataPortal.FetchChild(Of T)(dr)
        End Function

#End Region

    End Class

End Namespace
