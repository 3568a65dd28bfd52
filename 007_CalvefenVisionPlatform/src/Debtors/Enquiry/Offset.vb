' Defines read-only rows and lists for outstanding sales orders and outstanding ledger
' transactions, plus an editable Offset object that holds a date window and a header list loaded
' on demand. Each list's Child_Fetch walks a data reader and calls the item's GetObject once per
' row, which goes through DataPortal.FetchChild into the item's Child_Fetch to copy the current
' row's columns. Offset is fetched by Id with DateRange preset to LastMonth. Its rules turn the
' DateRange choice into StartDate and EndDate. HeaderList is built from Id and those dates on
' first read, and InvalidateData clears it so the next read rebuilds it.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry

Namespace Debtors.Enquiry

''' <summary>
''' One read-only outstanding sales order row. Instances come only from GetObject, using a reader
''' already positioned on a row.
''' </summary>
<Serializable()> _
Public Class OutstandingOrderInfo
    Inherits CalvefenReadOnlyBase(Of OutstandingOrderInfo)

#Region " Business Properties and Methods "

    ' define the fields
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Holds the SalesOrderId column of the row.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _OrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OrderNumber)
    Public ReadOnly Property OrderNumber() As String
        Get
            Return GetProperty(_OrderNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate() As DateTime
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
    Public ReadOnly Property Total() As Decimal
        Get
            Return GetProperty(_TotalProperty)
        End Get
    End Property

    ''' <summary>
    ''' Not stored or read from data: every instance reports SalesOrder. This gives order rows the
    ''' same TransactionType member that OutstandingTransactionInfo loads from its data.
    ''' </summary>
    Public ReadOnly Property TransactionType As TransactionType
        Get
            Return Enumerations.TransactionType.SalesOrder
        End Get
    End Property

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Private so that instances are created only by the data portal in GetObject.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Does not move the reader. The caller must already have called Read, as the list's
    ''' Child_Fetch does, and FetchChild passes dr on to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As OutstandingOrderInfo
        Return DataPortal.FetchChild(Of OutstandingOrderInfo)(dr)
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Copies columns by name from the current row, so the query feeding the reader must return
    ''' these exact column names.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("SalesOrderId"))
            LoadProperty(_OrderNumberProperty, .GetString("SalesOrderNumber"))
            LoadProperty(_ReferenceProperty, .GetString("Reference"))
            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            LoadProperty(_TotalProperty, .GetDecimal("Total"))
        End With
    End Sub

#End Region

End Class

''' <summary>
''' Read-only collection of OutstandingOrderInfo, filled once from a reader.
''' </summary>
<Serializable()>
Public Class OutstandingOrderInfoList
    Inherits CalvefenReadOnlyListBase(Of OutstandingOrderInfoList, OutstandingOrderInfo)

#Region " Factory Methods "

    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Consumes the reader to its end and adds one item per row, so an empty result set gives an
    ''' empty list.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        ' The list is read-only outside loading, and Add is refused while IsReadOnly is set, so it
        ' is lifted only for the duration of the loop.
        IsReadOnly = False
        ' Suppresses a change notification for every added row. Both flags are restored after the
        ' loop.
        RaiseListChangedEvents = False
        Do While edr.Read()
            Add(OutstandingOrderInfo.GetObject(edr))
        Loop
        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

#End Region

End Class

''' <summary>
''' One read-only outstanding ledger transaction row, with amounts taken from the foreign-currency
''' columns.
''' </summary>
<Serializable()>
Public Class OutstandingTransactionInfo
    Inherits CalvefenReadOnlyBase(Of OutstandingTransactionInfo)

#Region " Business Properties and Methods "

    ' define the fields
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
    Public ReadOnly Property SourceId() As Integer
        Get
            Return GetProperty(_SourceIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
    Public ReadOnly Property ParentSourceId() As Integer
        Get
            Return GetProperty(_ParentSourceIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate() As DateTime
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the integer TransactionTypeId column and converted to the enumeration in
    ''' Child_Fetch.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    Public ReadOnly Property TransactionType() As TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Filled from the Reference column, while the Reference property below comes from
    ''' ExternalReference.
    ''' </summary>
    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
    Public ReadOnly Property TransactionNumber() As String
        Get
            Return GetProperty(_TransactionNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
    End Property

    ''' <summary>
    ''' Net amount of the row, computed in Child_Fetch as ForeignDebit minus ForeignCredit, so a
    ''' credit-side row is negative.
    ''' </summary>
    Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
    Public ReadOnly Property Total() As Decimal
        Get
            Return GetProperty(_TotalProperty)
        End Get
    End Property

    ''' <summary>
    ''' Read directly from ForeignOutstanding. It is not derived from Total and can differ from it.
    ''' </summary>
    Private Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Outstanding)
    Public ReadOnly Property Outstanding() As Decimal
        Get
            Return GetProperty(_OutstandingProperty)
        End Get
    End Property

    Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
    Public ReadOnly Property AuditNo As String
        Get
            Return GetProperty(_AuditNoProperty)
        End Get
    End Property

#End Region


#Region "Factory Methods"

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Same contract as the order row: the reader must already be on a row, and this call does not
    ''' advance it.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As OutstandingTransactionInfo
        Return DataPortal.FetchChild(Of OutstandingTransactionInfo)(dr)
    End Function

#End Region

#Region "Data Access"

    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            LoadProperty(_IdProperty, .GetInteger("TransactionId"))
            LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
            LoadProperty(_ParentSourceIdProperty, .GetInteger("ParentSourceId"))
            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            ' The raw integer is converted to TransactionType, so every TransactionTypeId in the
            ' data must correspond to a member of that enumeration.
            LoadPropertyConvert(Of TransactionType, Integer)(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
            LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
            LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
            ' Example: ForeignDebit 150 and ForeignCredit 40 give a Total of 110. ForeignDebit 0
            ' and ForeignCredit 75 give -75.
            LoadProperty(_TotalProperty, .GetDecimal("ForeignDebit") - .GetDecimal("ForeignCredit"))
            LoadProperty(_OutstandingProperty, .GetDecimal("ForeignOutstanding"))
            LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
        End With

    End Sub

#End Region

End Class

<Serializable()>
Public Class OutstandingTransactionInfoList
    Inherits CalvefenReadOnlyListBase(Of OutstandingTransactionInfoList, OutstandingTransactionInfo)

#Region " Factory Methods "

    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Same loading pattern as OutstandingOrderInfoList: one child per reader row, with the
    ''' read-only flag and list events switched off only while adding.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        IsReadOnly = False
        RaiseListChangedEvents = False
        Do While edr.Read()
            Add(OutstandingTransactionInfo.GetObject(edr))
        Loop
        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

#End Region

End Class

''' <summary>
''' Editable date-window criteria for one Id. The date window controls which headers HeaderList
''' loads.
''' </summary>
<Serializable()> _
Public Class Offset
    Inherits CalvefenBusinessBase(Of Offset)
    Implements IInvalidateViewData

#Region " Business Properties and Methods "

    ' define the fields
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    ''' <summary>
    ''' Writable through the setter only when DateRange is Custom (see CanWriteProperty). For other
    ''' choices the value comes from SetStartEndDate.
    ''' </summary>
    Public Property StartDate() As DateTime
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(value As DateTime)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    Public Property EndDate() As DateTime
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(value As DateTime)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
    ''' <summary>
    ''' Setting this runs the SetStartEndDate rule, which overwrites StartDate and EndDate for every
    ''' choice except Custom.
    ''' </summary>
    Public Property DateRange() As DateChoice
        Get
            Return GetProperty(_DateRangeProperty)
        End Get
        Set(value As DateChoice)
            SetProperty(_DateRangeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of OffsetHeaderInfoList) = RegisterProperty(Of OffsetHeaderInfoList)(Function(c) c.HeaderList)
    ''' <summary>
    ''' Cached after first read. Changing StartDate or EndDate does not reload it by itself, because
    ''' InvalidateData must clear it first.
    ''' </summary>
    Public ReadOnly Property HeaderList As OffsetHeaderInfoList
        Get
            If ReadProperty(_HeaderListProperty) Is Nothing Then
                ' Uses the current Id and dates at the moment of first access, so they should be
                ' set before HeaderList is read.
                LoadProperty(_HeaderListProperty, OffsetHeaderInfoList.GetList(Id, StartDate, EndDate))
            End If
            Return GetProperty(_HeaderListProperty)
        End Get
    End Property

#End Region

#Region " Validation "

    ''' <summary>
    ''' Add validation rules
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()
        ' The start/end comparison is attached to StartDate only, so errors are reported against
        ' StartDate.
        ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
        ' Makes a change to EndDate rerun StartDate's rules, so an EndDate edit can also raise or
        ' clear the start/end error.
        ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

        'Set the start date rules
        ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)

    End Sub

    ''' <summary>
    ''' Equal dates pass. Only a StartDate strictly later than EndDate fails, e.g. start 10 March
    ''' and end 9 March.
    ''' </summary>
    Private Shared Function ValidateStartEnd(ByVal target As Offset, ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.StartDate > target.EndDate Then
            e.Description = "Start date cannot be greater than the end date"
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Used as a rule to set values rather than to validate, and it always returns True. Dates are
    ''' counted back from the system date. Example: a system date of 31 March with LastMonth gives a
    ''' start of 28 or 29 February, because AddMonths clamps to the month's last day. LastQuarter
    ''' gives 31 December.
    ''' </summary>
    Private Shared Function SetStartEndDate(ByVal target As Offset, ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' Custom and any unlisted value fall through, leaving the dates as they were.
        Select Case target.DateRange
            Case DateChoice.LastMonth
                ' LoadProperty skips the CanWriteProperty check and does not trigger rules, which
                ' is why StartDate is written here although the setter would refuse it outside
                ' Custom.
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            Case DateChoice.LastQuarter
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            Case DateChoice.LastYear
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            Case DateChoice.LastThreeYears
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        End Select
        ' Because LoadProperty did not trigger the start/end rule, it is run explicitly for the
        ' dates just written.
        target.ValidationRules.CheckRules(_StartDateProperty.Name)
        Return True

    End Function

#End Region

#Region " Authorization "

    ''' <summary>
    ''' Can the current user write this property
    ''' </summary>
    ''' <param name="propertyName">Name of the property to be authorized</param>
    ''' <returns>Whether writable or not</returns>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        ' Locks both dates unless DateRange is Custom, so preset ranges stay consistent with
        ' SetStartEndDate. Other properties go straight to the base authorization.
        If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
            If DateRange <> DateChoice.Custom Then
                Return False
            End If
        End If

        Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Loads the Id from the criteria and starts every fetched object on the LastMonth range. No
    ''' data is read here.
    ''' </summary>
    Private Shadows Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Offset, Integer))
        LoadProperty(_IdProperty, criteria.Value)
        LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
        ' Asks the base class to check rules for the fetch state, now that DateRange is set.
        CheckRules(ValidationRuleState.OnFetch)

        ' Leaves HeaderList empty so that it is built on first read with the dates set here.
        InvalidateData()
    End Sub

    Private Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Clears the cached header list. The next read of HeaderList reloads it with the then-current
    ''' Id, StartDate and EndDate.
    ''' </summary>
    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
        LoadProperty(_HeaderListProperty, CType(Nothing, OffsetHeaderInfoList))
    End Sub

End Class

End Namespace
