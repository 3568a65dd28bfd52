' Provides a date-bounded transaction history for one record id, with lines that carry running
' charge and cost totals. TransactionHistory holds the id, a financial period choice and start/end
' dates. It loads its TransactionLineInfoList lazily on first read of LineList and drops that list
' whenever InvalidateData is called. DataPortal_Fetch sets the id and CurrentPeriod, runs the
' period rules and then clears the list, so the first read queries with the resulting dates. Each
' TransactionLineInfo is a read-only row built from a data reader. Its running totals are passed
' in by the caller rather than read from the row.
Imports Csla
Imports CoreEnum = Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.CommonDeclarations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Validation

Namespace Service.Enquiry

  ''' <summary>
  ''' Editable only in its period and date fields. All other state is loaded by the data portal and
  ''' the lazy line list.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class TransactionHistory
    Inherits CalvefenBusinessBase(Of TransactionHistory)
    Implements IInvalidateViewData, IDateRange

#Region " Properties & Methods "

#Region " Properties "

    ' Define the fields we would like to expose.

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Loaded only by DataPortal_Fetch from the criteria value. It is also the id handed to
    ''' TransactionLineInfoList.GetList.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of CoreEnum.FinancialPeriodAndDateChoice) = RegisterProperty(Of CoreEnum.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    ''' <summary>
    ''' Controls date editing. Any value other than Custom makes CanWriteProperty refuse StartDate
    ''' and EndDate.
    ''' </summary>
    Public Property PeriodChoice() As CoreEnum.FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
      Get
        Return GetProperty(_PeriodChoiceProperty)
      End Get
      Set(ByVal value As CoreEnum.FinancialPeriodAndDateChoice)
        SetProperty(_PeriodChoiceProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    Public Property StartDate() As DateTime Implements IDateRange.StartDate
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(ByVal value As DateTime)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    Public Property EndDate() As DateTime Implements IDateRange.EndDate
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal value As DateTime)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of TransactionLineInfoList) = RegisterProperty(Of TransactionLineInfoList)(Function(c) c.LineList)
    ''' <summary>
    ''' The cached list is reused while non-null. Changing StartDate or EndDate afterwards has no
    ''' effect on it until InvalidateData sets it back to Nothing and the next read fetches with the
    ''' current Id and dates.
    ''' </summary>
    Public ReadOnly Property LineList() As TransactionLineInfoList
      Get
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, TransactionLineInfoList.GetList(Id, StartDate, EndDate))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Private so that instances come only through the data portal, which calls DataPortal_Fetch.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Locks the date fields unless the user chose a custom period. For example, with PeriodChoice
    ''' = CurrentPeriod, a request for StartDate returns False without consulting the base, while
    ''' with Custom the base decides.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      ' Other logic to control when the field is writeable by the UI
      Select Case propertyName
        Case _StartDateProperty.Name, _EndDateProperty.Name
          If PeriodChoice <> CoreEnum.FinancialPeriodAndDateChoice.Custom Then Return False
      End Select
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Hooks the shared financial date-range rules to the three properties and gives them
    ''' UpdatePeriodChoice as the callback for period changes.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      With ValidationRules
        'Tell Csla about the rules
        CommonRules.AddFinancialDateRangeRules(Of TransactionHistory)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

      End With
    End Sub

    ''' <summary>
    ''' Wraps the shared period routine in BypassPropertyChecks, so any SetProperty calls it makes
    ''' on the target skip CanWriteProperty and rule checking. Without this, writes to StartDate or
    ''' EndDate would be refused whenever PeriodChoice is not Custom. Returns the routine's result
    ''' unchanged.
    ''' </summary>
    Private Shared Function UpdatePeriodChoice(ByVal target As TransactionHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
      Dim result As Boolean
      Using target.BypassPropertyChecks
        result = CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
      End Using
      Return result
    End Function

    ''' <summary>
    ''' Clearing the field with LoadProperty forces the next LineList read to re-query. Callers do
    ''' this after changing the period or dates.
    ''' </summary>
    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
      LoadProperty(_LineListProperty, CType(Nothing, TransactionLineInfoList))
    End Sub

    ''' <summary>
    ''' The order of steps matters: id first, then the default period, then the rule check, and only
    ''' then the list reset. A LineList read never happens before the rules have run.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of TransactionHistory, Integer))
      LoadProperty(_IdProperty, criteria.Value)
      ' LoadProperty sets the default without running rules or passing write checks, so the rules
      ' are run explicitly on the next line.
      LoadProperty(_PeriodChoiceProperty, CoreEnum.FinancialPeriodAndDateChoice.CurrentPeriod)
      ' Runs the rules registered against PeriodChoice, so the dates those rules leave are in
      ' place before the first line query.
      ValidationRules.CheckRules(_PeriodChoiceProperty.Name)
      InvalidateData()
    End Sub

  End Class

  ''' <summary>
  ''' One read-only row of the transaction history. A row whose TransactionTypeId is Nothing has no
  ''' charge, cost or offset of its own and is shown bolded.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class TransactionLineInfo
    Inherits CalvefenReadOnlyBase(Of TransactionLineInfo)
    Implements IEnquiryDetail

#Region " Properties "

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
    Public ReadOnly Property TransactionNumber() As String
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
    End Property

    Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference() As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property

    Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate() As DateTime
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property

    ''' <summary>
    ''' Nullable. The value stays Nothing when the reader column is DBNull, and several members
    ''' branch on that.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of CoreEnum.TransactionType?) = RegisterProperty(Of CoreEnum.TransactionType?)(Function(c) c.TransactionTypeId)
    Public ReadOnly Property TransactionTypeId() As CoreEnum.TransactionType?
      Get
        Return GetProperty(_TransactionTypeIdProperty)
      End Get
    End Property

    Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
    Public ReadOnly Property TransactionType() As String
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property

    Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
    Public ReadOnly Property Charge() As Decimal
      Get
        Return GetProperty(_ChargeProperty)
      End Get
    End Property

    Private Shared ReadOnly _RunningChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCharge)
    Public ReadOnly Property RunningCharge() As Decimal
      Get
        Return GetProperty(_RunningChargeProperty)
      End Get
    End Property

    Private Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
    Public ReadOnly Property Cost() As Decimal
      Get
        Return GetProperty(_CostProperty)
      End Get
    End Property

    Private Shared ReadOnly _RunningCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCost)
    Public ReadOnly Property RunningCost() As Decimal
      Get
        Return GetProperty(_RunningCostProperty)
      End Get
    End Property

    Private Shared ReadOnly _CostOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CostOffset)
    Public ReadOnly Property CostOffset() As Decimal
      Get
        Return GetProperty(_CostOffsetProperty)
      End Get
    End Property

    Private Shared ReadOnly _RunningCostOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCostOffset)
    Public ReadOnly Property RunningCostOffset() As Decimal
      Get
        Return GetProperty(_RunningCostOffsetProperty)
      End Get
    End Property

    ''' <summary>
    ''' Derived on each read, not stored, and it ignores RunningCostOffset. For example,
    ''' RunningCharge 500 and RunningCost 320 give 180.
    ''' </summary>
    Public ReadOnly Property RunningTotal() As Decimal
      Get
        Return RunningCharge - RunningCost
      End Get
    End Property

    Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)
    Public ReadOnly Property Order() As Integer
      Get
        Return GetProperty(_OrderProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
    Public ReadOnly Property AuditNo() As String
      Get
        Return GetProperty(_AuditNoProperty)
      End Get
    End Property

    Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
    Public ReadOnly Property SourceId() As Integer
      Get
        Return GetProperty(_SourceIdProperty)
      End Get
    End Property

    Protected Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
    Public ReadOnly Property ParentSourceId() As Integer
      Get
        Return GetProperty(_ParentSourceIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of CoreEnum.TransactionType?) = RegisterProperty(Of CoreEnum.TransactionType?)(Function(c) c.ParentSourceTransactionTypeId)
    Public ReadOnly Property ParentSourceTransactionTypeId() As CoreEnum.TransactionType?
      Get
        Return GetProperty(_ParentSourceTransactionTypeIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _DisplayLineBoldedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DisplayLineBolded)
    ''' <summary>
    ''' Computed from TransactionTypeId rather than read from the registered property, so rows
    ''' without a transaction type display bolded.
    ''' </summary>
    Public ReadOnly Property DisplayLineBolded() As Boolean
      Get
        Return Not TransactionTypeId.HasValue
      End Get
    End Property

#Region " IEnquiryDetail "

    ''' <summary>
    ''' Rows here have no line number, so the enquiry interface always gets 0.
    ''' </summary>
    Private ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
      Get
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' Points navigation at the parent source's transaction type, not the row's own. When
    ''' TransactionTypeId is Nothing, the lifted comparison yields Nothing, the If treats it as
    ''' false, and the result is Nothing. A type value of 0 or above returns
    ''' ParentSourceTransactionTypeId.
    ''' </summary>
    Private ReadOnly Property TransactionType1() As CoreEnum.TransactionType? Implements IEnquiryDetail.TransactionType
      Get
        If TransactionTypeId > -1 Then
          Return ParentSourceTransactionTypeId
        Else
          Return Nothing
        End If
      End Get
    End Property

    ''' <summary>
    ''' A type value of -1 gives 0. A Nothing type makes the lifted "= -1" test Nothing, which the
    ''' If treats as false, so ParentSourceId is returned in that case as well as for any other
    ''' value.
    ''' </summary>
    Private ReadOnly Property TransactionId() As Integer Implements IEnquiryDetail.TransactionId
      Get
        If TransactionTypeId = -1 Then
          Return 0
        Else
          Return ParentSourceId
        End If
      End Get
    End Property

    ''' <summary>
    ''' This and the following IEnquiryDetail members return fixed empty values (Nothing, 0,
    ''' ObjectType.None), except AuditNo1, which forwards AuditNo.
    ''' </summary>
    Private ReadOnly Property AlternateTransactionType() As CoreEnum.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ObjectType() As CoreEnum.ObjectType Implements IEnquiryDetail.ObjectType
      Get
        Return CoreEnum.ObjectType.None
      End Get
    End Property

    Private ReadOnly Property AuditNo1() As String Implements IEnquiryDetail.AuditNo
      Get
        Return AuditNo
      End Get
    End Property

    Private ReadOnly Property SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
      Get
        Return 0
      End Get
    End Property

#End Region

#End Region

#Region " Methods "

    ''' <summary>
    ''' Protected so construction goes through GetObject and the data portal's child fetch.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' FetchChild forwards the reader and the three running totals to Child_Fetch with the same
    ''' argument order. The reader must already be positioned on the row to load.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal RunningCharge As Decimal, ByVal RunningCost As Decimal, ByVal RunningCostOffset As Decimal) As TransactionLineInfo
      Return DataPortal.FetchChild(Of TransactionLineInfo)(dr, RunningCharge, RunningCost, RunningCostOffset)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningCharge As Decimal, ByVal RunningCost As Decimal, ByVal RunningCostOffset As Decimal)
      Fetch(edr, RunningCharge, RunningCost, RunningCostOffset)
    End Sub

    ''' <summary>
    ''' Copies the current reader row into the properties. The running totals come from the
    ''' arguments, not from columns, so whoever iterates the rows is responsible for accumulating
    ''' them.
    ''' </summary>
    Private Sub Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningCharge As Decimal, ByVal RunningCost As Decimal, ByVal RunningCostOffset As Decimal)
      With edr
        LoadProperty(_IdProperty, .GetInteger("TransactionId"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        ' The "Reference" column feeds TransactionNumber, while Reference itself is filled from
        ' "ExternalReference" further down.
        LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
        LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))
        ' Leaves TransactionTypeId as Nothing for a DBNull column. The amount branch below depends
        ' on this.
        If Not .IsDBNull("TransactionTypeId") Then
          LoadProperty(_TransactionTypeIdProperty, .GetNullableEnum(Of CoreEnum.TransactionType)("TransactionTypeId"))
        End If
        LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))

        ' The empty Then branch skips the amount columns for rows without a type, leaving Cost,
        ' Charge and CostOffset at their default of 0.
        If TransactionTypeId Is Nothing Then
        Else
          LoadProperty(_CostProperty, .GetDecimal("Cost"))
          LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
          LoadProperty(_CostOffsetProperty, .GetDecimal("CostOffset"))
        End If
        ' Running values are stored for every row, typed or not, so untyped rows still show the
        ' totals passed in.
        LoadProperty(_RunningCostProperty, RunningCost)
        LoadProperty(_RunningChargeProperty, RunningCharge)
        LoadProperty(_RunningCostOffsetProperty, RunningCostOffset)
        LoadProperty(_OrderProperty, .GetInteger("OrderId"))
        LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
        LoadProperty(_ParentSourceIdProperty, .GetInteger("ParentSourceId"))
        ' Read through GetNullableEnum directly, without the IsDBNull check used for
        ' TransactionTypeId.
        LoadProperty(_ParentSourceTransactionTypeIdProperty, .GetNullableEnum(Of CoreEnum.TransactionType)("ParentSourceTransactionTypeId"))
      End With
    End Sub

#End Region


  End Class

End Namespace
