' Provides read-only details about each stock location for one structured product, along with a
' list that holds one entry per location. The list's Child_Fetch resolves the unit-of-measure
' factor once and queries every location left-joined to that product's location row. It passes
' each reader row, with the factor and the diminishing-stock flag, through GetObject and the CSLA
' data portal into the item's Child_Fetch. Sales and purchase order quantities are not stored; a
' fresh SQL query runs on every read of those properties, and only when DiminishingStock is true.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core


Namespace Inventory

  ''' <summary>
  ''' One location's trading flags, lead time and order quantities for a single structured product,
  ''' filled from a joined location row or created empty.
  ''' </summary>
  <Serializable()> _
Public NotInheritable Class StructuredProductLocationDetailInfo
  Inherits CalvefenReadOnlyBase(Of StructuredProductLocationDetailInfo)

#Region " Properties "

  ''' <summary>
  ''' Holds the location's id, loaded from the LocationId column, not an id of the product or of the
  ''' link row.
  ''' </summary>
  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
      Get
        Return GetProperty(_IdProperty)
    End Get
  End Property

  Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
  Public ReadOnly Property Code() As String
    Get
      Return GetProperty(_CodeProperty)
    End Get
  End Property

  Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
  Public ReadOnly Property Description() As String
    Get
      Return GetProperty(_DescriptionProperty)
    End Get
  End Property

  Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
  Public ReadOnly Property IsActive() As Boolean
    Get
      Return GetProperty(_IsActiveProperty)
    End Get
  End Property

  <Obsolete("Use AllowSales property")>
  Public ReadOnly Property CanSell() As Boolean
    Get
      ' True only when sales are allowed and the location is active; AllowSales on its own ignores
      ' IsActive, so callers moving to it must check IsActive themselves.
      Return AllowSales AndAlso IsActive
    End Get
  End Property

  <Obsolete("Use AllowPurchases property")>
  Public ReadOnly Property CanBuy() As Boolean
    Get
      Return AllowPurchases AndAlso IsActive
    End Get
  End Property

  <Obsolete("Use AllowJobs, AllowService or AllowInventory instead")>
  Public ReadOnly Property CanStock() As Boolean
    Get
      ' True when any one of the job, service or inventory flags is set and the location is
      ' active.
      Return (AllowJobs OrElse AllowService OrElse AllowInventory) AndAlso IsActive
    End Get
  End Property

  Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
  Public ReadOnly Property AllowSales() As Boolean
    Get
      Return GetProperty(_AllowSalesProperty)
    End Get
  End Property

  Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
  Public ReadOnly Property AllowPurchases() As Boolean
    Get
      Return GetProperty(_AllowPurchasesProperty)
    End Get
  End Property

  Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
  Public ReadOnly Property AllowJobs() As Boolean
    Get
      Return GetProperty(_AllowJobsProperty)
    End Get
  End Property

  Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
  Public ReadOnly Property AllowService() As Boolean
    Get
      Return GetProperty(_AllowServiceProperty)
    End Get
  End Property

  Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)
  Public ReadOnly Property AllowInventory() As Boolean
    Get
      Return GetProperty(_AllowInventoryProperty)
    End Get
  End Property

  Private Shared ReadOnly _DiminishingStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DiminishingStock)
  Public ReadOnly Property DiminishingStock() As Boolean
    Get
      Return GetProperty(_DiminishingStockProperty)
    End Get
  End Property

  ''' <summary>
  ''' Private because it only feeds the order-quantity queries below; it comes from the joined
  ''' product-location row.
  ''' </summary>
  Private Shared ReadOnly _StructuredProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StructuredProductId)
  Private ReadOnly Property StructuredProductId As Integer
    Get
      Return GetProperty(_StructuredProductIdProperty)
    End Get
  End Property

  ''' <summary>
  ''' Filled from the DaysToDeliver column.
  ''' </summary>
  Private Shared ReadOnly _LeadTime As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LeadTime)
  Public ReadOnly Property LeadTime As Decimal
    Get
      Return GetProperty(_LeadTime)
    End Get
  End Property

  Private Shared ReadOnly _AlternatePurchaseLocationIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.AlternatePurchaseLocationId)
  Public ReadOnly Property AlternatePurchaseLocationId() As Int32
    Get
      Return GetProperty(_AlternatePurchaseLocationIdProperty)
    End Get
  End Property

  ''' <summary>
  ''' Divisor that converts base-unit order totals into the caller's chosen unit; it is supplied by
  ''' the list, not read from the row. A zero factor makes the order-quantity getters throw
  ''' DivideByZeroException when DiminishingStock is true.
  ''' </summary>
  Private Shared ReadOnly _UnitOfMeasureFactorProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitOfMeasureFactor)
  Private ReadOnly Property UnitOfMeasureFactor As Decimal
    Get
      Return GetProperty(_UnitOfMeasureFactorProperty)
    End Get
  End Property

  Private Shared ReadOnly _LastPurchaseCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastPurchaseCost)
  Public ReadOnly Property LastPurchaseCost As Decimal
    Get
      Return GetProperty(_LastPurchaseCostProperty)
    End Get
  End Property

  ''' <summary>
  ''' Always zero here; on-hand stock is not calculated for this type.
  ''' </summary>
  Public ReadOnly Property Quantity As Decimal
    Get
      Return 0D
    End Get
  End Property

  Public ReadOnly Property QuantityAllocatedOnSalesOrder As Decimal
    Get
      Return 0D
    End Get
  End Property

  Public ReadOnly Property QuantityOnSalesOrder As Decimal
    Get
      ' Queries base units for this location and divides them by the factor, rounded to four
      ' places. For example, 25 base units with factor 3 gives 8.3333. When DiminishingStock is
      ' false it returns zero without querying.
      Return If(DiminishingStock, decimal.Round(GetStockOnSalesOrder(StructuredProductId) / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero), 0D)
    End Get
  End Property

  Public ReadOnly Property QuantityOnPurchaseOrder As Decimal
    Get
      ' Same calculation as QuantityOnSalesOrder, but over purchase order lines.
      Return If(DiminishingStock, decimal.Round(GetStockOnPurchaseOrder(StructuredProductId) / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero), 0D)
    End Get
  End Property

  Public ReadOnly Property FreeStock As Decimal
    Get
      Return 0D
    End Get
  End Property

  Public ReadOnly Property NetStock As Decimal
    Get
      Return 0D
    End Get
  End Property

  ''' <summary>
  ''' Uses this object's location Id, so the total covers only the location this entry represents.
  ''' </summary>
  Friend Function GetStockOnSalesOrder(StructuredProductId As Integer) As Decimal
    Return GetStockOnSalesOrder(StructuredProductId, Id)
  End Function

  Friend Shared Function GetStockOnSalesOrder(StructuredProductId As Integer, LocationId As Integer) As Decimal
    ' Sums (ordered − delivered + returned) × line factor in base units over lines of posted sales
    ' orders (IsPosted = 1) for the product and location. For example, ordered 10, delivered 4,
    ' returned 1 and factor 6 gives 42. String.Format inserts only fixed table and column names;
    ' the ids go in as parameters. NOLOCK reads without shared locks, so the sum can include
    ' uncommitted rows.
    Dim SQLCmd = String.Format("SELECT SUM(({0}-{1}+{2}) * {3}) AS Quantity 
			                                           FROM {4} SOL WITH (NOLOCK) 
			                                           INNER JOIN {5} SO ON SO.{6} = SOL.{7} AND SO.{8} = 1
			                                           WHERE SOL.{9} = @StructuredProductId AND SOL.{10} = @LocationId",
                               "QuantityOrdered", "QuantityDelivered", "QuantityReturned", "UnitOfMeasureFactor", "[dr].[SalesOrderLine]", "[dr].[SalesOrder]", "SalesOrderId", "SalesOrderId", "IsPosted", "StructuredProductId", "LocationId")

    Dim Params = New Dictionary(Of String, Object)
    Params.Add("@StructuredProductId", StructuredProductId)
    Params.Add("@LocationId", LocationId)

    Return ScalarCommand.Execute(Of Decimal)(SQLCmd, Params)
  End Function

  ''' <summary>
  ''' Uses this object's location Id, in the same way as the sales-order overload.
  ''' </summary>
  Friend Function GetStockOnPurchaseOrder(StructuredProductId As Integer) As Decimal
    Return GetStockOnPurchaseOrder(StructuredProductId, Id)
  End Function

  Friend Shared Function GetStockOnPurchaseOrder(StructuredProductId As Integer, LocationId As Integer) As Decimal
    ' Same formula and parameters as the sales-order query, applied to lines of posted purchase
    ' orders in the cr schema.
    Dim SQLCmd = String.Format("SELECT SUM(({0}-{1}+{2}) * {3}) AS Quantity 
			                                           FROM {4} POL WITH (NOLOCK) 
			                                           INNER JOIN {5} PO ON PO.{6} = POL.{7} AND PO.{8} = 1
			                                           WHERE POL.{9} = @StructuredProductId AND POL.{10} = @LocationId",
                               "QuantityOrdered", "QuantityDelivered", "QuantityReturned", "UnitOfMeasureFactor", "[cr].[PurchaseOrderLine]", "[cr].[PurchaseOrder]", "PurchaseOrderId", "PurchaseOrderId", "IsPosted", "StructuredProductId", "LocationId")

    Dim Params = New Dictionary(Of String, Object)
    Params.Add("@StructuredProductId", StructuredProductId)
    Params.Add("@LocationId", LocationId)

    Return ScalarCommand.Execute(Of Decimal)(SQLCmd, Params)
  End Function

#End Region

#Region " Creation "

  ''' <summary>
  ''' Private, so instances come only from the data portal through GetObject or
  ''' GetElsewhereLocation.
  ''' </summary>
  Private Sub New()

  End Sub

  ''' <summary>
  ''' The reader must already be positioned on a row; the flag and factor are passed through to
  ''' Child_Fetch unchanged.
  ''' </summary>
  Friend Shared Function GetObject(dr As ExtendedSafeDataReader, diminishingStock As Boolean, unitOfMeasureFactor As Decimal) As StructuredProductLocationDetailInfo
    Return Csla.DataPortal.FetchChild(Of StructuredProductLocationDetailInfo)(dr, diminishingStock, unitOfMeasureFactor)
  End Function

  ''' <summary>
  ''' Builds an entry through Child_Create without reading the database, so every property keeps its
  ''' default. Id is zero and DiminishingStock is false, so the order quantities return zero without
  ''' querying.
  ''' </summary>
  Public Shared Function GetElsewhereLocation() As StructuredProductLocationDetailInfo
    Return Csla.DataPortal.CreateChild(Of StructuredProductLocationDetailInfo)()
  End Function

  Private Sub Child_Create()
  End Sub

  ''' <summary>
  ''' Copies one joined row into the properties. DiminishingStock and UnitOfMeasureFactor come from
  ''' the caller, so every entry in a list shares them.
  ''' </summary>
  Private Sub Child_Fetch(edr As ExtendedSafeDataReader, diminishingStock As Boolean, unitOfMeasureFactor As Decimal)
    With edr
      LoadProperty(_IdProperty, .GetInteger("LocationId"))
      LoadProperty(_StructuredProductIdProperty, .GetInteger("StructuredProductId"))
      LoadProperty(_CodeProperty, .GetString("Code"))
      LoadProperty(_DescriptionProperty, .GetString("Description"))
      LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
      LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
      LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
      LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
      LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
      LoadProperty(_AllowInventoryProperty, .GetBoolean("AllowInventory"))
      LoadProperty(_LeadTime, .GetDecimal("DaysToDeliver"))
      LoadProperty(_DiminishingStockProperty, diminishingStock)
      LoadProperty(_UnitOfMeasureFactorProperty, unitOfMeasureFactor)
      LoadProperty(_AlternatePurchaseLocationIdProperty, .GetInteger("AlternatePurchaseLocationId"))
      LoadProperty(_LastPurchaseCostProperty, .GetDecimal("LastPurchaseCost"))
    End With

  End Sub

#End Region

 End Class

  ''' <summary>
  ''' Read-only list holding one StructuredProductLocationDetailInfo per location row returned for a
  ''' product.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class StructuredProductLocationDetailInfoList
  Inherits CalvefenReadOnlyListBase(Of StructuredProductLocationDetailInfoList, StructuredProductLocationDetailInfo)

#Region " Creation "

  ''' <summary>
  ''' Creates a new <see cref="StructuredProductLocationDetailInfoList"/> object.
  ''' </summary>
  Public Sub New()

  End Sub

  ''' <summary>
  ''' The unit-of-measure id chooses the factor that every entry uses to convert order totals.
  ''' </summary>
  Friend Shared Function GetList(StructuredProductId As Integer, UnitOfMeasureId As Integer, DiminishingStock As Boolean) As StructuredProductLocationDetailInfoList
    Return Csla.DataPortal.FetchChild(Of StructuredProductLocationDetailInfoList)(StructuredProductId, UnitOfMeasureId, DiminishingStock)
  End Function

  Private Sub Child_Fetch(StructuredProductId As Integer, UnitOfMeasureId As Integer, DiminishingStock As Boolean)
    ' The list is unlocked so Add works, and change events are muted while it fills; both settings
    ' are restored at the end of the method.
    Me.IsReadOnly = False
    Me.RaiseListChangedEvents = False

    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

      ' The factor is looked up once for the whole list through the product's unit-of-measure
      ' collection, before the location query runs.
      Dim UnitOfMeasureFactor = StructuredProductDetailInfo.GetObject(StructuredProductId).StructuredProductUnitOfMeasures.GetUnitOfMeasureFactor(UnitOfMeasureId)

      Using cmd = ctx.Connection.CreateCommand

        cmd.CommandType = CommandType.Text
        ' The LEFT OUTER JOIN keeps every location even when it has no row for this product. The
        ' product filter sits in the ON clause, because putting it in WHERE would drop unmatched
        ' locations. Rows come back in location id order.
        cmd.CommandText = String.Format("SELECT * 
                                FROM {0} L
                                LEFT OUTER JOIN {1} PL 
                                  ON L.{2} = PL.{3} 
                                 AND PL.{4} = @StructuredProductId 
                               ORDER BY L.{5}", "[ic].[Location]", "[ic].[StructuredProductLocation]", "LocationId", "LocationId", "StructuredProductId", "LocationId")
        cmd.Parameters.AddWithValue("@StructuredProductId", StructuredProductId)

        Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
          ' Each row adds one entry, so the list holds as many entries as the query returned rows.
          While dr.Read
            Me.Add(StructuredProductLocationDetailInfo.GetObject(dr, DiminishingStock, UnitOfMeasureFactor))
          End While
        End Using

      End Using

    End Using

    ' The list is locked again and notifications come back on once filling is complete.
    Me.IsReadOnly = True
    Me.RaiseListChangedEvents = True
  End Sub

#End Region

End Class

End Namespace
