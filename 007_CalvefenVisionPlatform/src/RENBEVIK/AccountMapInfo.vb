Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace RENBEVIK

  ''' <summary>
  ''' Read-only set of general ledger accounts for one store, one per fixed code. A property stays
  ''' Nothing when no mapping row carries its code.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class AccountMapInfo
    Inherits ReadOnlyBase(Of AccountMapInfo)

    ''' <summary>
    ''' All twenty-two fields start as Nothing on a new instance and are assigned only by their own
    ''' Case in Child_Fetch. No setter or other method writes them, so the account set does not
    ''' change after the fetch returns.
    ''' </summary>
    Private _InventoryFoodSuppliesAccount As GeneralLedger.AccountDetailInfo
    Private _InventoryPaperSuppliesAccount As GeneralLedger.AccountDetailInfo
    Private _InventoryHappyMealSuppliesAccount As GeneralLedger.AccountDetailInfo
    Private _InventoryOperatingSuppliesAccount As GeneralLedger.AccountDetailInfo
    Private _InventoryOfficeSuppliesAccount As GeneralLedger.AccountDetailInfo
    Private _InventoryPromotionalSuppliesAccount As GeneralLedger.AccountDetailInfo
    Private _InventoryNonProductSuppliesAccount As GeneralLedger.AccountDetailInfo
    Private _ProductSalesAccount As GeneralLedger.AccountDetailInfo
    Private _NonProductSalesAccount As GeneralLedger.AccountDetailInfo
    Private _FoodCostAccount As GeneralLedger.AccountDetailInfo
    Private _PaperCostAccount As GeneralLedger.AccountDetailInfo
    Private _WasteCostAccount As GeneralLedger.AccountDetailInfo
    Private _NonProductCostAccount As GeneralLedger.AccountDetailInfo
    Private _CrewLabourExpenseAccount As GeneralLedger.AccountDetailInfo
    Private _PromotionExpenseAccount As GeneralLedger.AccountDetailInfo
    Private _HappyMealPromotionExpenseAccount As GeneralLedger.AccountDetailInfo
    Private _OutsideServicesExpenseAccount As GeneralLedger.AccountDetailInfo
    Private _LinenExpenseAccount As GeneralLedger.AccountDetailInfo
    Private _OperatingSuppliesExpenseAccount As GeneralLedger.AccountDetailInfo
    Private _RepairsAndMaintenanceExpenseAccount As GeneralLedger.AccountDetailInfo
    Private _OfficeExpenseAccount As GeneralLedger.AccountDetailInfo
    Private _CashOverShortExpenseAccount As GeneralLedger.AccountDetailInfo

#Region " Public Properties "

    ''' <summary>
    ''' Filled from the row whose code is 14010.
    ''' </summary>
    Public ReadOnly Property InventoryFoodSuppliesAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _InventoryFoodSuppliesAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 14020.
    ''' </summary>
    Public ReadOnly Property InventoryPaperSuppliesAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _InventoryPaperSuppliesAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 14050.
    ''' </summary>
    Public ReadOnly Property InventoryHappyMealSuppliesAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _InventoryHappyMealSuppliesAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 14060.
    ''' </summary>
    Public ReadOnly Property InventoryOperatingSuppliesAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _InventoryOperatingSuppliesAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 14070.
    ''' </summary>
    Public ReadOnly Property InventoryOfficeSuppliesAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _InventoryOfficeSuppliesAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 14080.
    ''' </summary>
    Public ReadOnly Property InventoryPromotionalSuppliesAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _InventoryPromotionalSuppliesAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 14090.
    ''' </summary>
    Public ReadOnly Property InventoryNonProductSuppliesAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _InventoryNonProductSuppliesAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 40000.
    ''' </summary>
    Public ReadOnly Property ProductSalesAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _ProductSalesAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 41000.
    ''' </summary>
    Public ReadOnly Property NonProductSalesAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _NonProductSalesAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 50000.
    ''' </summary>
    Public ReadOnly Property FoodCostAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _FoodCostAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 51000.
    ''' </summary>
    Public ReadOnly Property PaperCostAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _PaperCostAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 52000.
    ''' </summary>
    Public ReadOnly Property WasteCostAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _WasteCostAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 53000.
    ''' </summary>
    Public ReadOnly Property NonProductCostAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _NonProductCostAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 60000.
    ''' </summary>
    Public ReadOnly Property CrewLabourExpenseAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _CrewLabourExpenseAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 63000.
    ''' </summary>
    Public ReadOnly Property PromotionExpenseAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _PromotionExpenseAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 63500.
    ''' </summary>
    Public ReadOnly Property HappyMealPromotionExpenseAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _HappyMealPromotionExpenseAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 64000.
    ''' </summary>
    Public ReadOnly Property OutsideServicesExpenseAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _OutsideServicesExpenseAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 64500.
    ''' </summary>
    Public ReadOnly Property LinenExpenseAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _LinenExpenseAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 65000.
    ''' </summary>
    Public ReadOnly Property OperatingSuppliesExpenseAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _OperatingSuppliesExpenseAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 65500.
    ''' </summary>
    Public ReadOnly Property RepairsAndMaintenanceExpenseAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _RepairsAndMaintenanceExpenseAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 66500.
    ''' </summary>
    Public ReadOnly Property OfficeExpenseAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _OfficeExpenseAccount
      End Get
    End Property

    ''' <summary>
    ''' Filled from code 67000.
    ''' </summary>
    Public ReadOnly Property CashOverShortExpenseAccount() As GeneralLedger.AccountDetailInfo
      Get
        Return _CashOverShortExpenseAccount
      End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' DataPortal.FetchChild creates the instance through this private constructor and then runs
    ''' Child_Fetch on it, so callers can get a populated object only through GetObject.
    ''' </summary>
    Private Sub New()
      'Require use of factory method
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Runs as a child fetch, so it loads in the caller's data portal context rather than through a
    ''' separate root call.
    ''' </summary>
    Friend Shared Function GetObject(ByVal StoreMap As StoreMapInfo) As AccountMapInfo
      ' FetchChild finds the Child_Fetch overload whose parameter matches the type of StoreMap and
      ' calls it. Renaming Child_Fetch or changing its parameter type breaks this lookup at run
      ' time, not at compile time.
      Return DataPortal.FetchChild(Of AccountMapInfo)(StoreMap)
    End Function

#End Region

    ''' <summary>
    ''' Runs one query for the store's segment values, then reads the rows once, turning each
    ''' recognised code into a full account detail through
    ''' GeneralLedger.AccountDetailInfo.GetObject. For example, rows with codes 14010, 40000 and
    ''' 99999 fill _InventoryFoodSuppliesAccount and _ProductSalesAccount, make two GetObject calls,
    ''' and leave the other twenty fields untouched.
    ''' </summary>
    Private Sub Child_Fetch(ByVal StoreMap As StoreMapInfo)

      ' Opens the platform connection here, so these reads are not tied to whatever connection the
      ' caller is using.
      Using ctx As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = _
        Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

        ' The command belongs to the platform connection opened above, and it is disposed before
        ' that connection when the Using blocks unwind.
        Using cmd As System.Data.SqlClient.SqlCommand = ctx.Connection.CreateCommand

          ' Text type sends the formatted string as it is. Table and column names come only from
          ' the literal arguments of the Format call, so renaming a column means editing those
          ' arguments and the matching GetString or GetInteger names below.
          cmd.CommandType = CommandType.Text
          ' Only fixed table and column names are formatted into the text. Store values go in as
          ' parameters. The join is A.Segment1 = AM.SegmentId1. Because it is a LEFT OUTER JOIN, a
          ' mapping row with no matching account still returns, with a null AccountId.
          cmd.CommandText = String.Format("SELECT A.{0}, AM.{1} " & vbCrLf & _
                                          "                              FROM {2} AM " & vbCrLf & _
                                          "                                LEFT OUTER JOIN {3} A ON A.{4} = AM.{5} " & vbCrLf & _
                                          "                              WHERE ({6} = @Segment2 OR @Segment2 <= 0) " & vbCrLf & _
                                          "                                AND ({7} = @Segment3 OR @Segment3 <= 0) " & vbCrLf & _
                                          "                                AND ({8} = @Segment4 OR @Segment4 <= 0) " & vbCrLf & _
                                          "                                AND ({9} = @Segment5 OR @Segment5 <= 0)", _
                                         "AccountId", _
                                         "Code", _
                                         "[renbevik].[AccountMap]", _
                                         "[gl].[Account]", _
                                         "Segment1", _
                                         "SegmentId1", _
                                         "Segment2", _
                                         "Segment3", _
                                         "Segment4", _
                                         "Segment5")

          ' A segment value of zero or less switches off that filter. For example, Segment2 = 0
          ' with Segment3 = 7 returns rows for any Segment2 whose Segment3 is 7. If every segment
          ' is zero or less, all mapping rows are returned.
          cmd.Parameters.AddWithValue("@Segment2", StoreMap.Segment2)
          ' Each segment is bound once but used twice in its WHERE term: once in the equality test
          ' and once in the "<= 0" switch. A single value therefore both filters the rows and
          ' decides whether the filter applies. AddWithValue takes the parameter type from the
          ' .NET type of the StoreMap property.
          cmd.Parameters.AddWithValue("@Segment3", StoreMap.Segment3)
          cmd.Parameters.AddWithValue("@Segment4", StoreMap.Segment4)
          cmd.Parameters.AddWithValue("@Segment5", StoreMap.Segment5)

          ' The reader is the innermost Using, so it closes before the command and the connection.
          ' All field assignments happen while it is open, inside the loop below.
          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' Inside this With block, .Read, .GetString and .GetInteger all act on edr.
            With edr
              ' There is no ORDER BY. When several rows share a code, the last one read wins, and
              ' which row that is cannot be predicted.
              While .Read
                ' Codes must match this text exactly. Rows with any other code are skipped and
                ' leave no trace.
                Select Case .GetString("Code")
                  ' Codes starting with 140 fill the inventory accounts.
                  Case "14010"
                    ' GetObject is called inside the read loop once for every matching row. Each
                    ' recognised code costs a separate account load, and a repeated code loads
                    ' again even though only the final assignment is kept.
                    _InventoryFoodSuppliesAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "14020"
                    _InventoryPaperSuppliesAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "14050"
                    _InventoryHappyMealSuppliesAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "14060"
                    _InventoryOperatingSuppliesAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "14070"
                    _InventoryOfficeSuppliesAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "14080"
                    _InventoryPromotionalSuppliesAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "14090"
                    _InventoryNonProductSuppliesAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))

                  ' 4xxxx codes fill the sales accounts.
                  Case "40000"
                    _ProductSalesAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "41000"
                    _NonProductSalesAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))

                  ' 5xxxx codes fill the cost accounts.
                  Case "50000"
                    _FoodCostAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "51000"
                    _PaperCostAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "52000"
                    _WasteCostAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "53000"
                    _NonProductCostAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))

                  ' 6xxxx codes fill the expense accounts. Each needs its own Case here and a
                  ' matching field and property to be exposed.
                  Case "60000"
                    _CrewLabourExpenseAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "63000"
                    _PromotionExpenseAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "63500"
                    _HappyMealPromotionExpenseAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "64000"
                    _OutsideServicesExpenseAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "64500"
                    _LinenExpenseAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "65000"
                    _OperatingSuppliesExpenseAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "65500"
                    _RepairsAndMaintenanceExpenseAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "66500"
                    _OfficeExpenseAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                  Case "67000"
                    _CashOverShortExpenseAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("AccountId"))
                End Select
              End While
            End With
          End Using
        End Using
      End Using
    End Sub

  End Class

End Namespace
