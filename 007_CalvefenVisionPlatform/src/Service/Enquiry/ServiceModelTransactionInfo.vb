' Reads a service model's transaction history for a date range and exposes it as a read-only list
' of lines with running totals. GetList passes the model id and dates to the list's
' DataPortal_Fetch, which runs the stored procedure and walks the rows in the order they are
' returned. It adds each row's charge, cost and cost offset to running sums, then hands the row
' and the current sums to ServiceModelTransactionLineInfo.GetObject. That child fetch copies the
' row's columns into the line. Rows with no TransactionTypeId are balance rows: they keep zero own
' amounts, display bolded and, through IEnquiryDetail, link to no transaction type.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry

  ''' <summary>
  ''' One row of the history, either a movement or a balance row, holding its own amounts plus
  ''' running sums that the parent list computes before the line is built.
  ''' </summary>
  <Serializable>
  Public NotInheritable Class ServiceModelTransactionLineInfo
    Inherits CalvefenReadOnlyBase(Of ServiceModelTransactionLineInfo)
    Implements IEnquiryDetail

#Region " BO Properties "

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    ''' <summary>
    ''' Filled from the reader's "Reference" column, while Reference below is filled from
    ''' "ExternalReference".
    ''' </summary>
    Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
    Public ReadOnly Property TransactionNumber As String
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
    End Property

    Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property

    Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property

    Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
    Public ReadOnly Property TransactionType As String
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Stays Nothing when the column is DBNull; that null marks a balance row and decides whether
    ''' the own amounts are loaded, the bold flag and the IEnquiryDetail links.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of TransactionType?) = RegisterProperty(Of TransactionType?)(Function(c) c.TransactionTypeId)
    Public ReadOnly Property TransactionTypeId As TransactionType?
      Get
        Return GetProperty(_TransactionTypeIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Own amount of this row, loaded only for movement rows; on balance rows it stays at 0 even
    ''' when the reader's column has a value.
    ''' </summary>
    Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
    Public ReadOnly Property Charge As Decimal
      Get
        Return GetProperty(_ChargeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Sum of Charge over every non-closing-balance row up to and including this one, in reader
    ''' order, supplied by the list rather than read from the row.
    ''' </summary>
    Private Shared ReadOnly _RunningChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCharge)
    Public ReadOnly Property RunningCharge As Decimal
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
    Public ReadOnly Property RunningCost As Decimal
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
    Public ReadOnly Property RunningCostOffset As Decimal
      Get
        Return GetProperty(_RunningCostOffsetProperty)
      End Get
    End Property

    ''' <summary>
    ''' Worked example: RunningCharge 120 and RunningCost 45 give 75; RunningCostOffset plays no
    ''' part in this figure.
    ''' </summary>
    Public ReadOnly Property RunningTotal As Decimal
      Get
        Return RunningCharge - RunningCost
      End Get
    End Property

    Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)
    Public ReadOnly Property Order As Integer
      Get
        Return GetProperty(_OrderProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
    Public ReadOnly Property AuditNo As String
      Get
        Return GetProperty(_AuditNoProperty)
      End Get
    End Property

    Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
    Public ReadOnly Property SourceId As Integer
      Get
        Return GetProperty(_SourceIdProperty)
      End Get
    End Property

    Protected Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
    Public ReadOnly Property ParentSourceId As Integer
      Get
        Return GetProperty(_ParentSourceIdProperty)
      End Get
    End Property

    Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of TransactionType?) = RegisterProperty(Of TransactionType?)(Function(c) c.ParentSourceTransactionTypeId)
    Public ReadOnly Property ParentSourceTransactionTypeId As TransactionType?
      Get
        Return GetProperty(_ParentSourceTransactionTypeIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' The getter ignores this registered property and derives the value from TransactionTypeId, so
    ''' it is True exactly when the row is a balance row.
    ''' </summary>
    Private Shared ReadOnly _DisplayLineBoldedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DisplayLineBolded)
    Public ReadOnly Property DisplayLineBolded As Boolean
      Get
        Return Not (TransactionTypeId.HasValue)
      End Get
    End Property
#End Region

#Region " IEnquiryDetail "

    ''' <summary>
    ''' Drill-through details for an enquiry screen; lines report no line number, alternate link,
    ''' object or source order, only the parent source and the audit number.
    ''' </summary>
    ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
      Get
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' Compares a nullable enum, so a balance row's Nothing makes the condition Nothing, which If
    ''' treats as False and returns Nothing; movement rows with a value above -1 link to the parent
    ''' source's transaction type.
    ''' </summary>
    ReadOnly Property IEnquiryDetail_TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
      Get
        Return If(TransactionTypeId > -1, ParentSourceTransactionTypeId, Nothing)
      End Get
    End Property

    ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
      Get
        ' GetValueOrDefault turns a balance row's Nothing into 0, not -1, so balance rows still
        ' return ParentSourceId; only a type value of -1 gives 0.
        Return If(TransactionTypeId.GetValueOrDefault = -1, 0, ParentSourceId)
      End Get
    End Property

    ReadOnly Property IEnquiryDetail_AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
      Get
        Return Nothing
      End Get
    End Property

    ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
      Get
        Return 0
      End Get
    End Property

    ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
      Get
        Return 0
      End Get
    End Property

    ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
      Get
        Return ObjectType.None
      End Get
    End Property
    ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
      Get
        Return AuditNo
      End Get
    End Property
    ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
      Get
        Return 0
      End Get
    End Property

    ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
      Get
        Return 0
      End Get
    End Property

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Protected so lines are created only through GetObject and the child data portal.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' The running sums must already include this row's amounts; the list computes them before
    ''' calling so each line shows the totals as of itself.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader,
                                     RunningCharge As Decimal,
                                     RunningCost As Decimal,
                                     RunningCostOffset As Decimal) _
                                     As ServiceModelTransactionLineInfo

      Return DataPortal.FetchChild(Of ServiceModelTransactionLineInfo)(edr, RunningCharge, RunningCost, RunningCostOffset)
    End Function

    ''' <summary>
    ''' Child data portal entry point reached from FetchChild; it only forwards to Fetch.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader,
                            RunningCharge As Decimal,
                            RunningCost As Decimal,
                            RunningCostOffset As Decimal)

      Fetch(edr, RunningCharge, RunningCost, RunningCostOffset)
    End Sub

    Private Sub Fetch(edr As ExtendedSafeDataReader,
                      RunningCharge As Decimal,
                      RunningCost As Decimal,
                      RunningCostOffset As Decimal)

      LoadProperty(_IdProperty, edr.GetInteger("TransactionId"))

      LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
      LoadProperty(_TransactionNumberProperty, edr.GetString("Reference"))
      LoadProperty(_TransactionTypeProperty, edr.GetString("TransactionType"))


      ' Skipping the load on DBNull leaves the property at Nothing, which is what marks the row as
      ' a balance row for every later check.
      If Not edr.IsDBNull("TransactionTypeId") Then
        LoadProperty(_TransactionTypeIdProperty, edr.GetNullableEnum(Of TransactionType)("TransactionTypeId"))
      End If

      LoadProperty(_ReferenceProperty, edr.GetString("ExternalReference"))
      LoadProperty(_DescriptionProperty, edr.GetString("Description"))
      LoadProperty(_SourceIdProperty, edr.GetInteger("SourceId"))

      'Only assume cost and charge data when we are dealing with a movement(not a balance row)
      If TransactionTypeId.HasValue Then
        ' Read only when TransactionTypeId has a value, so a balance row's Cost, Charge and
        ' CostOffset stay 0 even though the list already added its columns to the running sums.
        LoadProperty(_CostProperty, edr.GetDecimal("Cost"))
        LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
        LoadProperty(_CostOffsetProperty, edr.GetDecimal("CostOffset"))
      End If

      ' The running values come from the caller and are stored as given, never recomputed from the
      ' row.
      LoadProperty(_RunningCostProperty, RunningCost)
      LoadProperty(_RunningChargeProperty, RunningCharge)
      LoadProperty(_RunningCostOffsetProperty, RunningCostOffset)

      LoadProperty(_OrderProperty, edr.GetInteger("OrderId"))
      LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
      LoadProperty(_ParentSourceIdProperty, edr.GetInteger("ParentSourceId"))
      ' Read with the nullable reader, so a DBNull parent type becomes Nothing and the
      ' IEnquiryDetail TransactionType link is then empty.
      LoadProperty(_ParentSourceTransactionTypeIdProperty, edr.GetNullableEnum(Of TransactionType)("ParentSourceTransactionTypeId"))


    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Read-only collection of history lines that also computes the running totals while it loads.
  ''' </summary>
  <Serializable>
  Public NotInheritable Class ServiceModelTransactionLineInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceModelTransactionLineInfoList, ServiceModelTransactionLineInfo)

#Region "Factory Methods"

    Private Sub New()

    End Sub

    Friend Shared Function GetList(ServiceItemId As Integer,
                                   StartDate As Date,
                                   EndDate As Date) As ServiceModelTransactionLineInfoList

      Return DataPortal.Fetch(Of ServiceModelTransactionLineInfoList)(New ServiceModelCriteria(ServiceItemId, StartDate, EndDate))

    End Function

    Private Sub DataPortal_Fetch(criteria As ServiceModelCriteria)
      ' The list is opened for Add and list-changed events are muted so that adding each row
      ' raises no notification; both are restored once the reader is done.
      IsReadOnly = False
      RaiseListChangedEvents = False
      Using Connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command As SqlClient.SqlCommand = DirectCast(Connection.Connection.CreateCommand, SqlClient.SqlCommand)
          command.CommandType = CommandType.StoredProcedure
          command.CommandText = "[sv].[getModelTransactionHistory]"
          command.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)
          command.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          command.Parameters.AddWithValue("@EndDate", criteria.EndDate)
          ' Sums start at zero for each fetch, so running totals cover only rows returned for this
          ' date range.
          Dim RunningCharge As Decimal = 0
          Dim RunningCost As Decimal = 0
          Dim RunningCostOffset As Decimal = 0

          Using edr As New ExtendedSafeDataReader(command.ExecuteReader)
            While (edr.Read())
              ' Only a row whose trimmed TransactionType equals "Closing Balance" exactly is left
              ' out of the sums; any other balance row, or a movement, adds its Charge, Cost and
              ' CostOffset. Example: a balance row with Charge 100, a movement with Charge 20,
              ' then a closing balance give running charges 100, 120, 120.
              If (edr.GetString("TransactionType").Trim <> "Closing Balance") Then
                RunningCharge += edr.GetDecimal("Charge")
                RunningCost += edr.GetDecimal("Cost")
                RunningCostOffset += edr.GetDecimal("CostOffset")
              End If
              ' The sums are updated before the line is built, so each line's running values
              ' include its own row.
              Add(ServiceModelTransactionLineInfo.GetObject(edr, RunningCharge, RunningCost, RunningCostOffset))
            End While
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

#Region " Criteria "
    ''' <summary>
    ''' Carries the model id and date range through the data portal to DataPortal_Fetch; values are
    ''' fixed in the constructor and exposed read-only.
    ''' </summary>
    <Serializable()>
    Private Class ServiceModelCriteria
      Inherits CriteriaBase

      Private _ServiceModelId As Integer
      Public ReadOnly Property ServiceModelId() As Integer
        Get
          Return _ServiceModelId
        End Get
      End Property

      Private _StartDate As Date
      Public ReadOnly Property StartDate() As Date
        Get
          Return _StartDate
        End Get
      End Property


      Private _EndDate As Date
      Public ReadOnly Property EndDate() As Date
        Get
          Return _EndDate
        End Get
      End Property

      Public Sub New(serviceModelId As Integer, startDate As Date, endDate As Date)
        Me._StartDate = startDate
        Me._EndDate = endDate
        Me._ServiceModelId = serviceModelId
      End Sub

    End Class
#End Region

  End Class

End Namespace
