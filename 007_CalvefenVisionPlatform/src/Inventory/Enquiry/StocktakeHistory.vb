' Provides a stocktake history enquiry. StocktakeHistory holds an Id, a date window and a
' structured-product flag, and lazily loads a StocktakeLineInfoList of the stocktake lines in that
' window. The window is chosen through DateRange, whose rule fills StartDate and EndDate from the
' system date; the dates can be written directly only when DateRange is Custom. The list comes
' from one stored procedure call, and each row becomes a read-only StocktakeLineInfo that also
' serves the transaction line viewer and enquiry detail interfaces. A loaded list is kept until
' InvalidateData clears it, so changed dates take effect only on the next read after that.
Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.Enquiry

  ''' <summary>
  ''' Root object holding the enquiry's filter values; its LineList is the result set built from
  ''' them.
  ''' </summary>
  <Serializable()> _
  Public Class StocktakeHistory
    Inherits CalvefenBusinessBase(Of StocktakeHistory)
    Implements IInvalidateViewData

#Region " Business Methods "

#Region " Private Fields "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    ''' <summary>
    ''' DateRange drives both dates: its rule fills them, and CanWriteProperty locks them unless it
    ''' is Custom.
    ''' </summary>
    Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Enumerations.DateChoice) = RegisterProperty(Of Enumerations.DateChoice)(Function(c) c.DateRange)
    ''' <summary>
    ''' LineList has no setter; the getter fills it on demand and InvalidateData resets it.
    ''' </summary>
    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of StocktakeLineInfoList) = RegisterProperty(Of StocktakeLineInfoList)(Function(c) c.LineList)
    Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)

#End Region

#End Region

#Region " Properties and Methods "

#Region " Properties "

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(Of Integer)(_IdProperty)
      End Get
    End Property

    Public Property StartDate() As DateTime
      Get
        Return GetProperty(Of DateTime)(_StartDateProperty)
      End Get
      Set(value As DateTime)
        SetProperty(Of DateTime)(_StartDateProperty, value)
      End Set
    End Property

    Public Property EndDate() As DateTime
      Get
        Return GetProperty(Of DateTime)(_EndDateProperty)
      End Get
      Set(value As DateTime)
        SetProperty(Of DateTime)(_EndDateProperty, value)
      End Set
    End Property

    Public Property DateRange() As Enumerations.DateChoice
      Get
        Return GetProperty(Of Enumerations.DateChoice)(_DateRangeProperty)
      End Get
      Set(value As Enumerations.DateChoice)
        SetProperty(Of Enumerations.DateChoice)(_DateRangeProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Loaded on first read using the Id, dates and flag current at that moment. ReadProperty is
    ''' used for the null check, so the check does not go through read authorisation. Later changes
    ''' to the dates do not refresh the list until InvalidateData sets it back to Nothing.
    ''' </summary>
    Public ReadOnly Property LineList() As StocktakeLineInfoList
      Get
        If ReadProperty(Of StocktakeLineInfoList)(_LineListProperty) Is Nothing Then
          LoadProperty(Of StocktakeLineInfoList)(_LineListProperty, StocktakeLineInfoList.GetList(Id, StartDate, EndDate, StructuredProduct))
        End If
        Return GetProperty(Of StocktakeLineInfoList)(_LineListProperty)
      End Get
    End Property

    Public Property StructuredProduct As Boolean
      Get
        Return GetProperty(Of Boolean)(_StructuredProductProperty)
      End Get
      Set(value As Boolean)
        SetProperty(Of Boolean)(_StructuredProductProperty, value)
      End Set
    End Property

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' The base rules are added first, then the date check on StartDate and the DateRange rule that
    ''' fills both dates.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Add an object specific rule.
      ValidationRules.AddRule(Of StocktakeHistory)(AddressOf ValidateStartEnd, _StartDateProperty)

      ' Add dependant properties for rules.
      ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

      ' Add a business rule
      ValidationRules.AddRule(Of StocktakeHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

    End Sub

    ''' <summary>
    ''' Fails only when StartDate is strictly later than EndDate, so equal dates (a one-day window)
    ''' are valid. EndDate is registered as a dependent, so editing EndDate reruns this check, and
    ''' any broken rule is reported against StartDate.
    ''' </summary>
    Private Shared Function ValidateStartEnd(target As StocktakeHistory, e As Csla.Validation.RuleArgs) As Boolean

      If target.StartDate > target.EndDate Then
        e.Description = "Start date cannot be greater than the end date"
        Return False
      End If

      Return True

    End Function

    ''' <summary>
    ''' Rule on DateRange that sets both dates from the system date. With a system date of 15 March,
    ''' LastMonth gives 15 February to 15 March and LastQuarter gives 15 December to 15 March.
    ''' AddMonths clamps to the month end, so 31 March with LastMonth starts on 28 or 29 February.
    ''' Any other choice, including Custom, leaves the dates unchanged.
    ''' </summary>
    Private Shared Function SetStartEndDate(target As StocktakeHistory, e As Csla.Validation.RuleArgs) As Boolean

      Select Case target.DateRange

        Case Enumerations.DateChoice.LastMonth
          ' LoadProperty is used instead of the setters because CanWriteProperty refuses writes to
          ' the dates unless DateRange is Custom. LoadProperty also does not trigger rules from
          ' inside this rule.
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        Case Enumerations.DateChoice.LastQuarter
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        Case Enumerations.DateChoice.LastYear
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        Case Enumerations.DateChoice.LastThreeYears
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
      End Select

      ' The dates were loaded without running rules, so the start/end check is run here by hand to
      ' refresh its broken state.
      target.ValidationRules.CheckRules(_StartDateProperty.Name)

      ' Always reports success; this rule exists for its effect on the dates, not to reject a
      ' DateRange value.
      Return True

    End Function

#End Region

#Region " Other Overrides "

    ''' <summary>
    ''' StartDate and EndDate are writable only when DateRange is Custom. With LastYear, for
    ''' example, setting StartDate through its property is refused. For every other property, or
    ''' under Custom, the base class decides.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

      If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
        If DateRange <> Enumerations.DateChoice.Custom Then
          Return False
        End If
      End If

      Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#Region " Factory Methods "

    Public Shared Function GetObject(ByVal id As Integer, StructuredProduct As Boolean) As StocktakeHistory

      ' An id of zero or below creates a new object through the data portal and needs Add
      ' permission. A positive id fetches with ProductCriteria and is refused only when the user
      ' can neither edit nor access the type; StructuredProduct is used only on this fetch path.
      If id <= 0 Then
        If Not CanAdd() Then
          Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(StocktakeHistory).Name))
        End If
        Return DataPortal.Create(Of StocktakeHistory)()
      Else
        If Not CanEdit() AndAlso Not CanAccess() Then
          Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(StocktakeHistory).Name))
        End If
        Return DataPortal.Fetch(Of StocktakeHistory)(New ProductCriteria(id, StructuredProduct))
      End If

    End Function

#End Region

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Drops the cached line list, so the next LineList read refetches with the current Id, dates
    ''' and flag.
    ''' </summary>
    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
      LoadProperty(_LineListProperty, Nothing)
    End Sub

    ''' <summary>
    ''' Fetch by a single integer key; it matches the ProductCriteria overload except that
    ''' StructuredProduct is always False.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StocktakeHistory, Integer))

      LoadProperty(_IdProperty, criteria.Value)
      ' The default range is loaded first and its rule is then run, which fills StartDate and
      ' EndDate. Clearing the list after that means the first LineList read uses these dates.
      LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)
      LoadProperty(_StructuredProductProperty, False)
      ValidationRules.CheckRules(_DateRangeProperty.Name)
      InvalidateData()

    End Sub

    ''' <summary>
    ''' Reached from GetObject for positive ids: stores AccountId as Id, applies the LastMonth
    ''' default and keeps the requested flag.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductCriteria)

      LoadProperty(_IdProperty, criteria.AccountId)
      LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)
      ' Kept so that the later list load passes the caller's flag on to the procedure.
      LoadProperty(_StructuredProductProperty, criteria.StructuredProduct)
      ValidationRules.CheckRules(_DateRangeProperty.Name)
      InvalidateData()

    End Sub

    ''' <summary>
    ''' Fetch criteria, serializable so it can pass through the data portal; StructuredProduct
    ''' defaults to False when omitted.
    ''' </summary>
    <Serializable()> _
    Private Class ProductCriteria
      Inherits CriteriaBase

      Private _accountId As Integer
      Private _StructuredProduct As Boolean

      Public ReadOnly Property AccountId() As Integer
        Get
          Return _accountId
        End Get
      End Property

      Public ReadOnly Property StructuredProduct As Boolean
        Get
          Return _StructuredProduct
        End Get
      End Property

      Public Sub New(accountId As Integer, Optional StructuredProduct As Boolean = False)
        _accountId = accountId
        _StructuredProduct = StructuredProduct
      End Sub

    End Class

#End Region

#Region " Framework - Nothing To See Here "

    ''' <summary>
    ''' Private, so instances come only from the factory and the data portal.
    ''' </summary>
    Private Sub New()
      StructuredProduct = False
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Read-only view of one stocktake line row, filled from a data reader by the list's fetch. It
  ''' exposes the same values through ITransactionLineViewerInfo and IEnquiryDetail, with fixed
  ''' values where a stocktake has no equivalent.
  ''' </summary>
  <Serializable()> _
  Public Class StocktakeLineInfo
    Inherits CalvefenReadOnlyBase(Of StocktakeLineInfo)
    Implements ITransactionLineViewerInfo, IEnquiryDetail


#Region " Business Methods "

#Region " Private Fields "

    Private _Id As Integer
    Private _TransactionId As Integer
    Private _TransactionNumber As String
    Private _TransactionDate As Date
    Private _CountedOn As DateTime
    Private _BatchNo As Integer?
    Private _Description As String
    Private _SequenceNo As Integer?
    Private _AuditNo As String
    Private _CreatedBy As String
    Private _CreatedOn As DateTime
    Private _HasDocument As Boolean
    Private _LineNo As Integer
    Private _ProductCode As String
    Private _ProductDescription As String
    Private _LocationCode As String
    Private _LocationDescription As String
    Private _Quantity As Decimal
    Private _UnitCost As Decimal
    Private _OriginalUnitCost As Decimal
    Private _IsCounted As Boolean
    Private _LastModifiedBy As String
    Private _LastModifiedOn As DateTime
    Private _QuantityOnHand As Decimal
    Private _QuantityMoved As Decimal
    Private _Notes As String
    Protected Shared ReadOnly _ObjectTypeProperty As Enumerations.ObjectType


#End Region

#End Region

#Region " Properties and Methods "

#Region " Properties "

    ''' <summary>
    ''' The stocktake line key, which also serves as the viewer's TransactionLineId; TransactionId
    ''' is the parent key read from the StocktakeId column.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
      Get
        Return _TransactionId
      End Get
    End Property

    ''' <summary>
    ''' Fixed to Stocktake for every line, since every row comes from the stocktake history
    ''' procedure.
    ''' </summary>
    Public ReadOnly Property TransactionType() As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
      Get
        Return Enumerations.TransactionType.Stocktake
      End Get
    End Property

    ''' <summary>
    ''' Derived from the enum member name through the ToFriendlyName extension rather than stored.
    ''' </summary>
    Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
      Get
        Return Me.TransactionType.ToString.ToFriendlyName
      End Get
    End Property

    Public ReadOnly Property TransactionNumber() As String
      Get
        Return _TransactionNumber
      End Get
    End Property

    Public ReadOnly Property TransactionDate() As Date
      Get
        Return _TransactionDate
      End Get
    End Property

    Public ReadOnly Property CountedOn() As DateTime
      Get
        Return _CountedOn
      End Get
    End Property

    Public ReadOnly Property BatchNo() As Integer?
      Get
        Return _BatchNo
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return _Description
      End Get
    End Property

    Public ReadOnly Property SequenceNo() As Integer?
      Get
        Return _SequenceNo
      End Get
    End Property

    Public ReadOnly Property AuditNo() As String
      Get
        Return _AuditNo
      End Get
    End Property

    Public ReadOnly Property CreatedBy() As String
      Get
        Return _CreatedBy
      End Get
    End Property

    Public ReadOnly Property CreatedOn() As DateTime
      Get
        Return _CreatedOn
      End Get
    End Property

    Public ReadOnly Property HasDocument() As Boolean
      Get
        Return _HasDocument
      End Get
    End Property

    Public ReadOnly Property LineNo() As Integer
      Get
        Return _LineNo
      End Get
    End Property

    Public ReadOnly Property ProductCode() As String
      Get
        Return _ProductCode
      End Get
    End Property

    Public ReadOnly Property ProductDescription() As String
      Get
        Return _ProductDescription
      End Get
    End Property

    Public ReadOnly Property LocationCode() As String
      Get
        Return _LocationCode
      End Get
    End Property

    Public ReadOnly Property LocationDescription() As String
      Get
        Return _LocationDescription
      End Get
    End Property

    Public ReadOnly Property Quantity() As Decimal
      Get
        Return _Quantity
      End Get
    End Property

    Public ReadOnly Property UnitCost() As Decimal
      Get
        Return _UnitCost
      End Get
    End Property

    Public ReadOnly Property OriginalUnitCost() As Decimal
      Get
        Return _OriginalUnitCost
      End Get
    End Property

    Public ReadOnly Property IsCounted() As Boolean
      Get
        Return _IsCounted
      End Get
    End Property

    Public ReadOnly Property LastModifiedBy() As String
      Get
        Return _LastModifiedBy
      End Get
    End Property

    Public ReadOnly Property LastModifiedOn() As DateTime
      Get
        Return _LastModifiedOn
      End Get
    End Property

    Public ReadOnly Property QuantityOnHand() As Decimal
      Get
        Return _QuantityOnHand
      End Get
    End Property

    Public ReadOnly Property QuantityMoved() As Decimal
      Get
        Return _QuantityMoved
      End Get
    End Property

    Public ReadOnly Property Notes() As String
      Get
        Return _Notes
      End Get
    End Property

#End Region

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Private explicit implementations of IEnquiryDetail. They are reachable only through the
    ''' interface and map to the public properties above where one exists.
    ''' </summary>
    Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
      Get
        Return LineNo
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
      Get
        Return Enumerations.TransactionType.Stocktake
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
      Get
        Return TransactionId
      End Get
    End Property

    ''' <summary>
    ''' A stocktake line has no alternate transaction, so this nullable type is returned with no
    ''' value.
    ''' </summary>
    Private ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Nothing converts to 0 for an Integer, so the alternate id, object id and both source order
    ''' ids all read as 0.
    ''' </summary>
    Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' No object type is attached to the line, consistent with the zero ObjectId.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_ObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
      Get
        Return Enumerations.ObjectType.None
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
      Get
        Return AuditNo
      End Get
    End Property

    Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
      Get
        Return Nothing
      End Get
    End Property

#End Region

#Region " Framework "

    ''' <summary>
    ''' Protected, so instances are created through GetObject and the data portal.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Builds one line from the reader's current row; the caller must already have advanced the
    ''' reader with Read, and FetchChild hands the reader to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As StocktakeLineInfo

      Return DataPortal.FetchChild(Of StocktakeLineInfo)(edr)

    End Function

    ''' <summary>
    ''' Reads each column by name, so every name here must exist in the stored procedure's result
    ''' set.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

      With edr

        _Id = .GetInteger("StocktakeLineId")
        _TransactionId = .GetInteger("StocktakeId")
        _TransactionNumber = .GetString("StocktakeNumber")
        _Description = .GetString("Description")
        _BatchNo = .GetInteger("BatchNo")
        _TransactionDate = .GetDateTime("TransactionDate")
        _CountedOn = .GetDateTime("CountedOn")
        _SequenceNo = .GetInteger("SequenceNo")
        _AuditNo = .GetString("AuditNo")
        _CreatedBy = .GetString("CreatedBy")
        _CreatedOn = .GetDateTime("CreatedOn")
        _HasDocument = .GetBoolean("HasDocument")
        _LineNo = .GetInteger("LineNo")
        _ProductCode = .GetString("ProductCode")
        _ProductDescription = .GetString("ProductDescription")
        _LocationCode = .GetString("LocationCode")
        _LocationDescription = .GetString("LocationDescription")
        _Quantity = .GetDecimal("Quantity")
        _UnitCost = .GetDecimal("UnitCost")
        _OriginalUnitCost = .GetDecimal("OriginalUnitCost")
        _Notes = .GetString("Notes")
        _IsCounted = .GetBoolean("IsCounted")
        _QuantityOnHand = .GetDecimal("QuantityOnHand")
        _QuantityMoved = .GetDecimal("QuantityMoved")
        _LastModifiedBy = .GetString("LastModifiedBy")
        _LastModifiedOn = .GetDateTime("LastModifiedOn")

      End With

    End Sub

#End Region


  End Class

  ''' <summary>
  ''' Read-only list of stocktake lines for one Id and date window, filled by a single stored
  ''' procedure call.
  ''' </summary>
  <Serializable()> _
  Public Class StocktakeLineInfoList
    Inherits CalvefenReadOnlyListBase(Of StocktakeLineInfoList, StocktakeLineInfo)

#Region " Business Methods "

#Region " Factory Methods "

    ''' <summary>
    ''' The argument order differs from the criteria constructor, which takes the two dates first
    ''' and the id third.
    ''' </summary>
    Friend Shared Function GetList(accountId As Integer, startDate As DateTime, endDate As DateTime, Optional StructuredProduct As Boolean = False) As StocktakeLineInfoList
      Return DataPortal.Fetch(Of StocktakeLineInfoList)(New ProductTransactionViewCriteria(startDate, endDate, accountId, StructuredProduct))
    End Function

#End Region

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)

      ' Unlocks the list and suppresses ListChanged while rows are added, then relocks it and
      ' re-enables events. Bound views therefore see one finished list rather than one event per
      ' row; an empty result leaves an empty list.
      IsReadOnly = False
      RaiseListChangedEvents = False

      ' The platform connection is disposed together with the command and the reader when the
      ' Using blocks end.
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[getStocktakeHistoryLines]"
          ' Parameter names must match the procedure's; the dates are sent exactly as held in the
          ' criteria, with no rounding.
          cmd.Parameters.AddWithValue("@Id", criteria.AccountId)
          cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
          cmd.Parameters.AddWithValue("@StructuredProduct", criteria.StructuredProduct)

          Using edr As New Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

            While edr.Read

              ' Adds one StocktakeLineInfo per row, in the order the procedure returns them.
              Add(StocktakeLineInfo.GetObject(edr))

            End While

          End Using

        End Using

      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

#Region " Framework - Nothing To See Here "

    ''' <summary>
    ''' Private, so lists come only from GetList.
    ''' </summary>
    Private Sub New()

    End Sub

#Region " Criteria "

    ''' <summary>
    ''' Carries the id, date window and flag to DataPortal_Fetch; serializable so it can cross the
    ''' data portal.
    ''' </summary>
    <Serializable()> _
    Private Class ProductTransactionViewCriteria
      Inherits CriteriaBase

      Private _startDate As DateTime
      Private _endDate As DateTime
      Private _accountId As Integer
      Private _StructuredProduct As Boolean

      Public ReadOnly Property StartDate() As DateTime
        Get
          Return _startDate
        End Get
      End Property

      Public ReadOnly Property EndDate() As DateTime
        Get
          Return _endDate
        End Get
      End Property

      Public ReadOnly Property AccountId() As Integer
        Get
          Return _accountId
        End Get
      End Property

      Public ReadOnly Property StructuredProduct As Boolean
        Get
          Return _StructuredProduct
        End Get
      End Property

      Public Sub New(startDate As DateTime, endDate As DateTime, accountId As Integer, Optional StructuredProduct As Boolean = False)
        _startDate = startDate
        _endDate = endDate
        _accountId = accountId
        _StructuredProduct = StructuredProduct
      End Sub

    End Class

#End Region

#End Region

  End Class

End Namespace
