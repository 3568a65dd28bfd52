' Builds read-only enquiry lists for a job. DeliveryLineInfoList loads itself through the data
' portal: it runs four queries on one command and tags each row with the kind of transaction it
' came from. AgedBalanceInfoList and OutstandingOrderInfoList are child lists. They are filled
' from a reader that the caller has already opened, turning each remaining row into an
' AgedBalanceInfo or OutstandingOrderInfo. Every list unlocks itself and mutes change events while
' adding, then restores both. AgedBalanceInfo can also be built from fixed values, which gives the
' two summary lines that have no database row.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.JobCosting.Security
Imports Csla.Data
Imports System.ComponentModel
Namespace JobCosting.Enquiry

#Region " Job Transactions "
''' <summary>
''' List of posted delivery and return lines for a job within a date range
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class DeliveryLineInfoList
  Inherits CalvefenReadOnlyListBase(Of DeliveryLineInfoList, DeliveryLineInfo)

#Region " Business Methods "

#End Region

#Region " Shared Methods "

  Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As Date, ByVal endDate As Date) As DeliveryLineInfoList
    Return Csla.DataPortal.Fetch(Of DeliveryLineInfoList) _
                      (New JobTransactionViewCriteria(startDate, endDate, accountId))

  End Function
#End Region

#Region " Constructors "

  ''' <summary>
  ''' Stays private so that instances come only from GetList via the data portal, which creates the
  ''' object by reflection.
  ''' </summary>
  Private Sub New()

    ' require use of factory method

  End Sub

#End Region

#Region " Data Access "

  ''' <summary>
  '''  Used to pass the job and date range criteria for enquiry
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()> _
  Private Class JobTransactionViewCriteria
    Inherits Csla.CriteriaBase

    Public ReadOnly Property StartDate() As Date
      Get
        Return _startDate
      End Get
    End Property
    Private _startDate As Date


    Public ReadOnly Property EndDate() As Date
      Get
        Return _EndDate
      End Get
    End Property
    Private _EndDate As Date

    Public ReadOnly Property AccountId() As Integer
      Get
        Return _accountId
      End Get
    End Property
    Private _accountId As Integer

    ''' <summary>
    ''' Plain value holder; the three values are fixed at construction and read back by
    ''' DataPortal_Fetch.
    ''' </summary>
    Public Sub New(ByVal startDate As Date, endDate As Date, accountId As Integer)
      _startDate = startDate
      _EndDate = endDate
      _accountId = accountId
    End Sub

  End Class


  ''' <summary>
  ''' Appends rows in a fixed order: sales deliveries, sales returns, purchase deliveries, then
  ''' purchase returns. The list is therefore grouped by type, not sorted by date. Both date bounds
  ''' are inclusive, and only headers with IsPosted = 1 are included.
  ''' </summary>
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As JobTransactionViewCriteria)
    ' The base list is read-only outside fetches, so Add would be rejected unless it is unlocked
    ' first. Muting events avoids one ListChanged notification per added row.
    MyBase.IsReadOnly = False
    Me.RaiseListChangedEvents = False
    'Get Sales Order

    Using context = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
      Using cmd As SqlClient.SqlCommand = context.Connection.CreateCommand
        cmd.CommandType = CommandType.Text
        ' Uses the extended timeout because the same command runs four joined queries in a row.
        cmd.CommandTimeout() = Data.Database.DefaultExtendedCommandTimeOut
        ' String.Format only inserts fixed table and column names; user-supplied values go through
        ' parameters. Placeholders {2} and {3} are the line and header join keys, {4} is the job
        ' filter, and {5} to {7} are the header date and posted filters.
        cmd.CommandText = String.Format( _
                            "SELECT L.*, H.* " &
                          "FROM {0} L " &
                        "INNER JOIN {1} H " &
                          "ON L.{2} = H.{3} " &
                        "WHERE L.{4} = @JobId " &
                          "AND H.{5} >= @StartDate " &
                          "AND H.{6} <= @EndDate " &
                          "AND H.{7} = 1",
                         "[dr].[SalesDeliveryLineExpanded]",
                         "[dr].[SalesDeliveryExpanded]",
                         "SalesDeliveryId",
                         "SalesDeliveryId",
                         "JobId",
                         "TransactionDate",
                         "TransactionDate",
                         "IsPosted")

        ' Parameters are added once, and changing CommandText later does not clear them. All four
        ' queries therefore reuse @JobId, @StartDate and @EndDate without re-adding them.
        cmd.Parameters.AddWithValue("@JobId", criteria.AccountId)
        cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
        cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

        ' The reader is disposed before the next ExecuteReader. A SqlConnection without MARS
        ' allows only one open reader at a time, so nesting these blocks would fail.
        Using eSDR = New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
          While eSDR.Read()
            ' The TransactionType argument is the only thing that distinguishes a sales delivery
            ' row from the others, since every row passes through the same GetObject.
            Me.Add(DeliveryLineInfo.GetObject(eSDR, Enumerations.TransactionType.SalesDelivery))
          End While
        End Using

        ' Same shape as the delivery query, with the return tables and the SalesReturnId join key
        ' swapped in.
        cmd.CommandText = String.Format( _
                         "SELECT L.*, H.* " &
                           "FROM {0} L " &
                          "INNER JOIN {1} H " &
                             "ON L.{2} = H.{3} " &
                          "WHERE L.{4} = @JobId " &
                            "AND H.{5} >= @StartDate " &
                           "AND H.{6} <= @EndDate " &
                            "AND H.{7} = 1",
                         "[dr].[SalesReturnLineExpanded]",
                         "[dr].[SalesReturnExpanded]",
                         "SalesReturnId",
                         "SalesReturnId",
                         "JobId",
                         "TransactionDate",
                         "TransactionDate",
                         "IsPosted")

        Using eSDR = New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
          While eSDR.Read()
            Me.Add(DeliveryLineInfo.GetObject(eSDR, Enumerations.TransactionType.SalesReturn))
          End While
        End Using

        'Get Purchase Order

        cmd.CommandText = String.Format( _
                            "SELECT L.*, H.* " &
                           "FROM {0} L " &
                          "INNER JOIN {1} H " &
                             "ON L.{2} = H.{3} " &
                          "WHERE L.{4} = @JobId " &
                            "AND H.{5} >= @StartDate " &
                            "AND H.{6} <= @EndDate " &
                            "AND H.{7} = 1",
                         "[cr].[PurchaseDeliveryLineExpanded]",
                         "[cr].[PurchaseDeliveryExpanded]",
                         "PurchaseDeliveryId",
                         "PurchaseDeliveryId",
                         "JobId",
                         "TransactionDate",
                         "TransactionDate",
                         "IsPosted")


        Using eSDR = New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
          While eSDR.Read()
            Me.Add(DeliveryLineInfo.GetObject(eSDR, Enumerations.TransactionType.PurchaseDelivery))
          End While
        End Using

        ' The mixed-case "On" and "And" are harmless because SQL keywords are case-insensitive.
        cmd.CommandText = String.Format( _
                                     "SELECT L.*, H.* " &
                                     "FROM {0} L " &
                                   "INNER JOIN {1} H " &
                                       "On L.{2} = H.{3} " &
                                     "WHERE L.{4} = @JobId " &
                                      "And H.{5} >= @StartDate " &
                                      "And H.{6} <= @EndDate " &
                                     "AND H.{7} = 1",
                          "[cr].[PurchaseReturnLineExpanded]",
                          "[cr].[PurchaseReturnExpanded]",
                          "PurchaseReturnId",
                          "PurchaseReturnId",
                          "JobId",
                          "TransactionDate",
                          "TransactionDate",
                          "IsPosted")

        Using eSDR = New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
          While eSDR.Read()
            Me.Add(DeliveryLineInfo.GetObject(eSDR, Enumerations.TransactionType.PurchaseReturn))
          End While
        End Using

      End Using

    End Using


    ' Relocks the list and re-enables notifications so that bound consumers see the completed
    ' list.
    MyBase.IsReadOnly = True
    Me.RaiseListChangedEvents = True

  End Sub

#End Region

End Class
#End Region

#Region "Aged Balance Enquiry"
''' <summary>
''' Represent a Period Balance line used to age the total balance
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class AgedBalanceInfo
  Inherits CalvefenReadOnlyBase(Of AgedBalanceInfo)

#Region " Business Methods "

  ''' <summary>
  ''' Filled either from the Id column or from the fixed value passed by a factory method.
  ''' </summary>
  Public Overrides ReadOnly Property Id() As Integer
    Get
      Return GetProperty(_IdProperty)
    End Get
  End Property
  Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

  Public ReadOnly Property Description() As String
    Get
      Return GetProperty(_DescriptionProperty)
    End Get
  End Property
  Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

  ''' <summary>
  ''' Nullable because the database Total column may be null; lines built by the factory methods
  ''' always carry a value.
  ''' </summary>
  Public ReadOnly Property Amount() As Decimal?
    Get
      Return GetProperty(_AmountProperty)
    End Get
  End Property
  Shared ReadOnly _AmountProperty As Csla.PropertyInfo(Of Decimal?) = _
          RegisterProperty(Of Decimal?)(Function(c) c.Amount)
#End Region

#Region " Shared Methods "

  ''' <summary>
  ''' Reads only the reader's current row; the caller must already have advanced it with Read.
  ''' </summary>
  Friend Shared Function GetObject(ByVal dr As Data.ExtendedSafeDataReader) As AgedBalanceInfo
    Return Csla.DataPortal.FetchChild(Of AgedBalanceInfo)(dr)
  End Function

  ''' <summary>
  ''' The three-argument FetchChild call is routed to the matching three-parameter Child_Fetch,
  ''' giving a line with Id 5 that does not come from the database.
  ''' </summary>
  Friend Shared Function NewTotalBalanceLine(ByVal value As Decimal) As AgedBalanceInfo
    Return Csla.DataPortal.FetchChild(Of AgedBalanceInfo)(5, "Total Balance", value)
  End Function
  ''' <summary>
  ''' Same route as NewTotalBalanceLine, but with Id 7 and its own description.
  ''' </summary>
  Friend Shared Function NewRemainingCreditLine(ByVal value As Decimal) As AgedBalanceInfo
    Return Csla.DataPortal.FetchChild(Of AgedBalanceInfo)(7, "Remaining Credit", value)
  End Function
#End Region

#Region " Constructors "

  Private Sub New()

    ' require use of factory method

  End Sub

#End Region

#Region " Child Data Access "

  ''' <summary>
  ''' The Total column feeds Amount, and GetNullableDecimal keeps a database null as Nothing rather
  ''' than zero.
  ''' </summary>
  Private Sub Child_Fetch(dr As Data.ExtendedSafeDataReader)
    With dr
      LoadProperty(_IdProperty, .GetInteger("Id"))
      LoadProperty(_DescriptionProperty, .GetString("Description"))
      LoadProperty(_AmountProperty, .GetNullableDecimal("Total"))
    End With
  End Sub
  ''' <summary>
  ''' The Decimal value is widened to Decimal?, so Amount is never Nothing for these lines.
  ''' </summary>
  Private Sub Child_Fetch(ByVal Id As Integer, ByVal Description As String, ByVal value As Decimal)
    LoadProperty(_IdProperty, Id)
    LoadProperty(_DescriptionProperty, Description)
    LoadProperty(_AmountProperty, value)


  End Sub

#End Region

End Class

<Serializable()>
Public Class AgedBalanceInfoList
  Inherits CalvefenReadOnlyListBase(Of AgedBalanceInfoList, AgedBalanceInfo)

#Region " Business Methods "

#End Region

#Region " Shared Methods "


#End Region

#Region " Constructors "
  ''' <summary>
  ''' Private so that the list is created only through the data portal's child fetch.
  ''' </summary>
  Private Sub New()

  End Sub


#End Region

#Region " Child Data Access "
  ''' <summary>
  ''' Consumes every remaining row from the reader's current position and leaves the reader open,
  ''' since disposal belongs to the caller. An exhausted reader yields an empty list.
  ''' </summary>
  Private Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)
    MyBase.IsReadOnly = False
    Me.RaiseListChangedEvents = False

    While edr.Read()
      Me.Add(AgedBalanceInfo.GetObject(edr))
    End While

    MyBase.IsReadOnly = True
    Me.RaiseListChangedEvents = True
  End Sub
#End Region

End Class
#End Region

#Region "Outstanding Orders "


<Serializable()> _
Public Class OutstandingOrderInfo
  Inherits CalvefenReadOnlyBase(Of OutstandingOrderInfo)

#Region " Business Methods "

  Public Overrides ReadOnly Property Id() As Integer
    Get
      Return GetProperty(_IdProperty)
    End Get
  End Property
  Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

  Public ReadOnly Property TransactionDate() As Date
    Get
      Return GetProperty(_TransactionDateProperty)
    End Get
  End Property
  Private Shared ReadOnly _TransactionDateProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

  Public ReadOnly Property SupplierId() As Integer
    Get
      Return GetProperty(_SupplierIdProperty)
    End Get
  End Property
  Private Shared ReadOnly _SupplierIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierId)

  Public ReadOnly Property TransactionType() As Enumerations.TransactionType
    Get
      Return GetProperty(_TransactionTypeProperty)
    End Get
  End Property
  Private Shared ReadOnly _TransactionTypeProperty As Csla.PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)

  Public ReadOnly Property TransactionNumber() As String
    Get
      Return GetProperty(_TransactionNumberProperty)
    End Get
  End Property
  Private Shared ReadOnly _TransactionNumberProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

  Public ReadOnly Property Reference() As String
    Get
      Return GetProperty(_ReferenceProperty)
    End Get
  End Property
  Private Shared ReadOnly _ReferenceProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

  ''' <summary>
  ''' Copied unrounded from the row, unlike Outstanding, so the two may differ in precision.
  ''' </summary>
  Public ReadOnly Property Total() As Decimal
    Get
      Return GetProperty(_TotalProperty)
    End Get
  End Property
  Private Shared ReadOnly _TotalProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)

  Public ReadOnly Property Outstanding() As Decimal
    Get
      Return GetProperty(_OutstandingProperty)
    End Get
  End Property
  Private Shared ReadOnly _OutstandingProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Outstanding)

#End Region

#Region " Shared Methods "

  Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader) As OutstandingOrderInfo
    Return Csla.DataPortal.FetchChild(Of OutstandingOrderInfo)(edr)
  End Function
#End Region

#Region " Constructors "

  Private Sub New()

    ' require use of factory method

  End Sub

#End Region

#Region " Child Data Access "

  ''' <summary>
  ''' The Id comes from PurchaseOrderId, and the type is always set to PurchaseOrder whatever the
  ''' row holds. Callers should therefore supply only purchase order rows.
  ''' </summary>
  Private Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)
    With edr
      LoadProperty(_IdProperty, .GetInteger("PurchaseOrderId"))
      LoadProperty(_SupplierIdProperty, .GetInteger("SupplierId"))
      LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
      LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.PurchaseOrder)
      LoadProperty(_TransactionNumberProperty, .GetString("PurchaseOrderNumber"))
      LoadProperty(_ReferenceProperty, .GetString("Reference"))
      LoadProperty(_TotalProperty, .GetDecimal("Total"))
      ' JobOutstanding is rounded to the user's currency decimal places, with halves moving away
      ' from zero. With 2 decimals, 12.345 becomes 12.35 and -12.345 becomes -12.35. Banker's
      ' rounding would instead give 12.34 and -12.34.
      LoadProperty(_OutstandingProperty, System.Decimal.Round(.GetDecimal("JobOutstanding"), Common.UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
    End With
  End Sub

#End Region

End Class

<Serializable()> _
Public Class OutstandingOrderInfoList
  Inherits CalvefenReadOnlyListBase(Of OutstandingOrderInfoList, OutstandingOrderInfo)

#Region " Business Methods "

#End Region

#Region " Shared Methods "

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Private so that the list is created only through the data portal's child fetch.
  ''' </summary>
  Private Sub New()

    ' require use of factory method

  End Sub

#End Region

#Region " Child Data Access "


  ''' <summary>
  ''' Works like AgedBalanceInfoList: it reads every remaining row into an OutstandingOrderInfo
  ''' while unlocked and muted, and does not close the reader.
  ''' </summary>
  Private Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)
    MyBase.IsReadOnly = False
    Me.RaiseListChangedEvents = False

    While edr.Read()
      Me.Add(OutstandingOrderInfo.GetObject(edr))
    End While

    MyBase.IsReadOnly = True
    Me.RaiseListChangedEvents = True
  End Sub

#End Region

End Class
#End Region

End Namespace
