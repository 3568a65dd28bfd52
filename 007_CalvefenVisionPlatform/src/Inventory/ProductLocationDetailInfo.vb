' Holds one product's details at one stock location as a read-only CSLA child object: codes, bin,
' usage flags, lead time, cost and stock quantities. Child_Fetch fills it from the current row of
' a data reader, and Child_Create builds a placeholder "Elsewhere" location whose stock does not
' diminish. Quantity getters divide the stored figures by UnitOfMeasureFactor and return zero when
' DiminishingStock is False. Manufacturable quantity is queried on first read and then cached.
' Shared helpers run parameterized queries against balance views for any product and location, and
' the instance overloads pass this object's Id as the location.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Inventory
''' <summary>
''' Product and Location Quantity Information
''' </summary>
<Serializable()>
Public NotInheritable Class ProductLocationDetailInfo
    Inherits CalvefenReadOnlyBase(Of ProductLocationDetailInfo)

    ''' <summary>
    ''' Id is the location id: Child_Fetch loads it from the LocationId column, and the instance
    ''' stock helpers pass it as the location argument.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Gets the unique id for the object.
    ''' </summary>
    ''' <value>The id value.</value>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Child_Create sets this to "0" for the Elsewhere placeholder.
    ''' </summary>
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

    Private Shared ReadOnly _BinNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BinNo)
    Public ReadOnly Property BinNo() As String
        Get
            Return GetProperty(_BinNoProperty)
        End Get
    End Property

    ''' <summary>
    ''' IsActive is combined with the Allow flags by the obsolete CanSell, CanBuy and CanStock
    ''' properties.
    ''' </summary>
    Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
    Public ReadOnly Property IsActive() As Boolean
        Get
            Return GetProperty(_IsActiveProperty)
        End Get
    End Property

    ''' <summary>
    ''' True only when sales are allowed and the location is active. For example, AllowSales True
    ''' with IsActive False gives False, whereas AllowSales alone would give True.
    ''' </summary>
    <Obsolete("Use AllowSales property", False)>
    Public ReadOnly Property CanSell As Boolean
        Get
            Return AllowSales AndAlso IsActive
        End Get
    End Property

    <Obsolete("Use AllowPurchases property", False)>
    Public ReadOnly Property CanBuy As Boolean
        Get
            Return AllowPurchases AndAlso IsActive
        End Get
    End Property

    ''' <summary>
    ''' True when any one of jobs, service or inventory is allowed and the location is active. For
    ''' example, AllowJobs False, AllowService True and IsActive True gives True.
    ''' </summary>
    <Obsolete("Use AllowJobs, AllowService or AllowInventory instead", False)>
    Public ReadOnly Property CanStock As Boolean
        Get
            Return (AllowJobs OrElse AllowService OrElse AllowInventory) AndAlso IsActive
        End Get
    End Property

    ''' <summary>
    ''' Child_Fetch stores the product-level and location-level sales flags ANDed together. The
    ''' other Allow properties below are built the same way.
    ''' </summary>
    Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
    Public ReadOnly Property AllowSales As Boolean
        Get
            Return GetProperty(_AllowSalesProperty)
        End Get
    End Property

    Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
    Public ReadOnly Property AllowPurchases As Boolean
        Get
            Return GetProperty(_AllowPurchasesProperty)
        End Get
    End Property

    Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
    Public ReadOnly Property AllowJobs As Boolean
        Get
            Return GetProperty(_AllowJobsProperty)
        End Get
    End Property

    Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
    Public ReadOnly Property AllowService As Boolean
        Get
            Return GetProperty(_AllowServiceProperty)
        End Get
    End Property

    Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)
    Public ReadOnly Property AllowInventory As Boolean
        Get
            Return GetProperty(_AllowInventoryProperty)
        End Get
    End Property

    ''' <summary>
    ''' Every quantity getter checks this flag first. When it is False they return 0 whatever
    ''' quantities were loaded, and so do FreeStock and NetStock.
    ''' </summary>
    Private Shared ReadOnly _DiminishingStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DiminishingStock)
    Public ReadOnly Property DiminishingStock As Boolean
        Get
            Return GetProperty(_DiminishingStockProperty)
        End Get
    End Property

    ''' <summary>
    ''' ProductId is private and is read only by QuantityManufacturable, which uses it to query the
    ''' manufacturable quantity on demand.
    ''' </summary>
    Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
    Private ReadOnly Property ProductId As Integer
        Get
            Return GetProperty(_ProductIdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Child_Fetch loads this from the DaysToDeliver column.
    ''' </summary>
    Private Shared ReadOnly _LeadTime As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LeadTime)
    Public ReadOnly Property LeadTime As Decimal
        Get
            Return GetProperty(_LeadTime)
        End Get
    End Property

    Private Shared ReadOnly _AlternatePurchaseLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AlternatePurchaseLocationId)
    Public ReadOnly Property AlternatePurchaseLocationId As Integer
        Get
            Return GetProperty(_AlternatePurchaseLocationIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _LastPurchaseCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastPurchaseCost)
    Public ReadOnly Property LastPurchaseCost As Decimal
        Get
            Return GetProperty(_LastPurchaseCostProperty)
        End Get
    End Property

    ''' <summary>
    ''' This is the divisor for every quantity getter, so changing it through the Friend setter
    ''' changes all reported quantities at once. When DiminishingStock is True, a zero factor makes
    ''' those getters throw DivideByZeroException.
    ''' </summary>
    Private Shared ReadOnly _UnitOfMeasureFactorProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitOfMeasureFactor)
    Friend Property UnitOfMeasureFactor As Decimal
        Get
            Return GetProperty(_UnitOfMeasureFactorProperty)
        End Get
        Set(ByVal value As Decimal)
            LoadProperty(_UnitOfMeasureFactorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Divides the stored on-hand figure by the factor and rounds to four places, with midpoints
    ''' rounded away from zero. Example: stored 10 with factor 3 gives 3.3333; stored 0.00005 with
    ''' factor 1 gives 0.0001.
    ''' </summary>
    Private Shared _QuantityOnHandProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOnHand)
    Public ReadOnly Property QuantityOnHand() As Decimal
        Get
            If DiminishingStock Then
                Return Decimal.Round(GetProperty(_QuantityOnHandProperty) / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the QuantityAllocated column. It is converted and rounded the same way as
    ''' QuantityOnHand.
    ''' </summary>
    Private Shared _QuantityAllocatedOnSalesOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityAllocatedOnSalesOrder)
    Public ReadOnly Property QuantityAllocatedOnSalesOrder As Decimal
        Get
            If DiminishingStock Then
                Return Decimal.Round(GetProperty(_QuantityAllocatedOnSalesOrderProperty) / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the CustomerBackOrder column. It is converted and rounded the same way as
    ''' QuantityOnHand.
    ''' </summary>
    Private Shared _QuantityOnSalesOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOnSalesOrder)
    Public ReadOnly Property QuantityOnSalesOrder() As Decimal
        Get
            If DiminishingStock Then
                Return Decimal.Round(GetProperty(_QuantityOnSalesOrderProperty) / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the SupplierBackOrder column. It is converted and rounded the same way as
    ''' QuantityOnHand.
    ''' </summary>
    Private Shared _QuantityOnPurchaseOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOnPurchaseOrder)
    Public ReadOnly Property QuantityOnPurchaseOrder() As Decimal
        Get
            If DiminishingStock Then
                Return Decimal.Round(GetProperty(_QuantityOnPurchaseOrderProperty) / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The backing value is nullable because it serves as a cache. Child_Fetch never loads it, so
    ''' it is empty until the first read.
    ''' </summary>
    Private Shared _QuantityManufacturableProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityManufacturable)
    Public ReadOnly Property QuantityManufacturable As Decimal
        Get
            If DiminishingStock Then
                ' On the first read with diminishing stock, GetStockManufacturable queries the
                ' database using ProductId and this location's Id. Once stored, the value is
                ' present, so later reads skip the query.
                If Not ReadProperty(_QuantityManufacturableProperty).HasValue Then
                    ' Stores the Decimal result into the nullable field through the untyped
                    ' IPropertyInfo overload of LoadProperty.
                    LoadProperty(CType(_QuantityManufacturableProperty, Csla.Core.IPropertyInfo), CObj(GetStockManufacturable(ProductId)))
                End If
                ' Uses Floor instead of rounding, so only whole units count. Example: stored 10
                ' with factor 3 gives 3, and stored 7 with factor 0.5 gives 14.
                Return Decimal.Floor(GetProperty(_QuantityManufacturableProperty).Value / UnitOfMeasureFactor)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both operands are already converted and rounded. Example: on hand 3.3333 minus allocated
    ''' 1.6667 gives 1.6666. Only the allocated part of sales orders is subtracted here.
    ''' </summary>
    Public ReadOnly Property QuantityAvailable As Decimal
        Get
            If DiminishingStock Then
                Return Decimal.Round(QuantityOnHand - QuantityAllocatedOnSalesOrder, 4, MidpointRounding.AwayFromZero)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Subtracts the whole sales-order quantity, not just the allocated part, so FreeStock can be
    ''' lower than QuantityAvailable. Example: on hand 5 with 2 on sales order gives 3.
    ''' </summary>
    Public ReadOnly Property FreeStock As Decimal
        Get
            Return QuantityOnHand - QuantityOnSalesOrder
        End Get
    End Property

    ''' <summary>
    ''' Adds incoming purchase-order stock and subtracts sales-order demand. Example: on hand 5,
    ''' purchase order 4 and sales order 2 give 7.
    ''' </summary>
    Public ReadOnly Property NetStock As Decimal
        Get
            Return QuantityOnHand + QuantityOnPurchaseOrder - QuantityOnSalesOrder
        End Get
    End Property

#Region " Procedures "
    ''' <summary>
    ''' Get stock quantity on hand
    ''' </summary>
    ''' <param name="ProductId">Id of product to get stock</param>
    ''' <returns>quantity onhand</returns>
    Friend Function GetStockOnHand(ByVal ProductId As Integer) As Decimal
        ' Uses this object's Id as the location. The result is the raw stored quantity and is not
        ' divided by UnitOfMeasureFactor.
        Return GetStockOnHand(ProductId, Me.Id)
    End Function

    ''' <summary>
    ''' Get stock quantity on hand
    ''' </summary>
    ''' <param name="ProductId">Id of product to get stock</param>
    ''' <param name="LocationId">Id of location to get stock</param>
    ''' <returns>quantity onhand</returns>
    Friend Shared Function GetStockOnHand(ByVal ProductId As Integer, ByVal LocationId As Integer) As Decimal
        ' The column and table names are fixed literals formatted into the text, and the ids are
        ' passed as parameters. NOLOCK reads without taking shared locks, so the result can
        ' include uncommitted changes.
        Dim sql As String = String.Format("SELECT {0} FROM {1} WITH (NOLOCK) WHERE {2} = @ProductId AND {3} = @LocationId", _
                                          "Quantity", "[ic].[ProductBalance]", "ProductId", "LocationId")
        Dim parameters As New Dictionary(Of String, Object) From {{"@ProductId", ProductId}, {"@LocationId", LocationId}}
        Return ScalarCommand.Execute(Of Decimal)(sql, parameters)
    End Function

    ''' <summary>
    ''' Get stock quantity allocated
    ''' </summary>
    ''' <param name="ProductId">Id of product to get stock</param>
    ''' <returns>quantity allocated</returns>
    Friend Function GetStockAllocated(ByVal ProductId As Integer) As Decimal
        Return GetStockAllocated(ProductId, Me.Id)
    End Function

    ''' <summary>
    ''' Get stock quantity allocated
    ''' </summary>
    ''' <param name="ProductId">Id of product to get stock</param>
    ''' <param name="LocationId">Id of location to get stock</param>
    ''' <returns>quantity allocated</returns>
    Friend Shared Function GetStockAllocated(ByVal ProductId As Integer, ByVal LocationId As Integer) As Decimal
        ' Follows the same pattern as GetStockOnHand but reads the ProductBalanceExpanded view.
        ' The vbCrLf and spaces only lay out the SQL text.
        Dim sql As String = String.Format("SELECT {0} FROM {1} WITH (NOLOCK) " & vbCrLf & "                                                 WHERE {2} = @ProductId AND {3} = @LocationId", _
                                          "QuantityAllocated", "[ic].[ProductBalanceExpanded]", "ProductId", "LocationId")
        Dim parameters As New Dictionary(Of String, Object) From {{"@ProductId", ProductId}, {"@LocationId", LocationId}}
        Return ScalarCommand.Execute(Of Decimal)(sql, parameters)
    End Function

    ''' <summary>
    ''' Get stock quantity on sales or customer order
    ''' </summary>
    ''' <param name="ProductId">Id of product to get stock</param>
    ''' <returns>quantity expected from sales or customer order</returns>
    Friend Function GetStockOnSalesOrder(ByVal ProductId As Integer) As Decimal
        Return GetStockOnSalesOrder(ProductId, Me.Id)
    End Function

    ''' <summary>
    ''' Get stock quantity on sales or customer order
    ''' </summary>
    ''' <param name="ProductId">Id of product to get stock</param>
    ''' <param name="LocationId">Id of location to get stock</param>
    ''' <returns>quantity expected from sales or customer order</returns>
    Friend Shared Function GetStockOnSalesOrder(ByVal ProductId As Integer, ByVal LocationId As Integer) As Decimal
        ' Reads the same CustomerBackOrder column that Child_Fetch loads into
        ' QuantityOnSalesOrder.
        Dim sql As String = String.Format("SELECT {0} FROM {1} WITH (NOLOCK) " & vbCrLf & "                                                 WHERE {2} = @ProductId AND {3} = @LocationId", _
                                          "CustomerBackOrder", "[ic].[ProductBalanceExpanded]", "ProductId", "LocationId")
        Dim parameters As New Dictionary(Of String, Object) From {{"@ProductId", ProductId}, {"@LocationId", LocationId}}
        Return ScalarCommand.Execute(Of Decimal)(sql, parameters)
    End Function

    ''' <summary>
    ''' Get stock quantity on purchase order
    ''' </summary>
    ''' <param name="ProductId">Id of product to get stock</param>
    ''' <returns>quantity expected from purchase order</returns>
    Friend Function GetStockOnPurchaseOrder(ByVal ProductId As Integer) As Decimal
        Return GetStockOnPurchaseOrder(ProductId, Me.Id)
    End Function

    ''' <summary>
    ''' Get stock quantity on purchase order
    ''' </summary>
    ''' <param name="ProductId">Id of product to get stock</param>
    ''' <param name="LocationId">Id of location to get stock</param>
    ''' <returns>quantity expected from purchase order</returns>
    Friend Shared Function GetStockOnPurchaseOrder(ByVal ProductId As Integer, ByVal LocationId As Integer) As Decimal
        ' Reads the same SupplierBackOrder column that Child_Fetch loads into
        ' QuantityOnPurchaseOrder.
        Dim sql As String = String.Format("SELECT {0} FROM {1} WITH (NOLOCK) " & vbCrLf & "                                                 WHERE {2} = @ProductId AND {3} = @LocationId", _
                                          "SupplierBackOrder", "[ic].[ProductBalanceExpanded]", "ProductId", "LocationId")
        Dim parameters As New Dictionary(Of String, Object) From {{"@ProductId", ProductId}, {"@LocationId", LocationId}}
        Return ScalarCommand.Execute(Of Decimal)(sql, parameters)
    End Function

    ''' <summary>
    ''' Gets the quantity of assemblies that can be assembled
    ''' </summary>
    ''' <param name="ProductId">Id of assembly product to get stock</param>
    ''' <returns>quantity that can be assembled</returns>
    Friend Function GetStockManufacturable(ByVal ProductId As Integer) As Decimal
        Return GetStockManufacturable(ProductId, Me.Id)
    End Function

    ''' <summary>
    ''' Gets the quantity of assemblies that can be assembled
    ''' </summary>
    ''' <param name="ProductId">Id of assembly product to get stock</param>
    ''' <param name="LocationId">Id of location to get stock</param>
    ''' <returns>quantity that can be assembled</returns>
    Friend Shared Function GetStockManufacturable(ByVal ProductId As Integer, ByVal LocationId As Integer) As Decimal
        ' Reads a separate view that exposes QuantityManufacturable. QuantityManufacturable calls
        ' this lazily through the instance overload.
        Dim sql As String = String.Format("SELECT {0} FROM {1} WITH (NOLOCK) " & vbCrLf & "                                                 WHERE {2} = @ProductId AND {3} = @LocationId", _
                                          "QuantityManufacturable", "[ic].[ProductBalanceExpandedWithManufacturable]", "ProductId", "LocationId")
        Dim parameters As New Dictionary(Of String, Object) From {{"@ProductId", ProductId}, {"@LocationId", LocationId}}
        Return ScalarCommand.Execute(Of Decimal)(sql, parameters)
    End Function

    ''' <summary>
    ''' Gets the quantity of assemblies that can be assembled
    ''' </summary>
    ''' <param name="AssemblyId">Id of assembled product</param>
    ''' <param name="LocationId">Location to manufacture</param>
    ''' <param name="quantityVariance">Dictionary of balance adjustments by product Id</param>
    ''' <returns>quantity available</returns>
    Friend Shared Function GetStockManufacturableWithVariance(ByVal AssemblyId As Integer, ByVal LocationId? As Integer, _
                                                              ByVal quantityVariance As Dictionary(Of Integer, Decimal)) As Decimal
        ' Builds the table-valued parameter from the dictionary, one row per product id with its
        ' adjustment in the column named Price. Rows of a structured parameter are matched to the
        ' table type by column position, so the order of the Add calls matters. An empty
        ' dictionary sends an empty table.
        Dim tblVarianceParam = New DataTable()
        tblVarianceParam.Columns.Add("ProductId", GetType(Integer))
        tblVarianceParam.Columns.Add("Price", GetType(Decimal))
        For Each kvp In quantityVariance
            tblVarianceParam.Rows.Add(kvp.Key, kvp.Value)
        Next

        ' Using blocks dispose of the command and the connection manager on every exit path,
        ' including the early Return inside the reader block.
        Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmdLocationProductPrices = manager.Connection.CreateCommand()
                cmdLocationProductPrices.CommandType = CommandType.Text
                cmdLocationProductPrices.CommandText =
                    "SELECT QuantityCanMake FROM [ic].[GetAssemblyManufacturableQuantityWithAdjustment](@AssemblyId, @LocationId, @IncludeBuiltSubComponents, @ProductBalanceAdjustments)"
                With cmdLocationProductPrices.Parameters
                    .AddWithValue("@AssemblyId", AssemblyId)
                    ' IIf evaluates both branches and returns Object. A location with no value is
                    ' therefore sent as DBNull, and the database function receives NULL for the
                    ' location.
                    .AddWithValue("@LocationId", IIf(LocationId.HasValue, LocationId.GetValueOrDefault(), DBNull.Value))
                    ' Built sub-components are always included in the calculation for this call.
                    .AddWithValue("@IncludeBuiltSubComponents", True)
                    Dim parProductGroupPrices = .AddWithValue("@ProductBalanceAdjustments", tblVarianceParam)
                    ' Setting Structured and the table type name makes the DataTable go to the
                    ' server as a table-valued parameter.
                    parProductGroupPrices.SqlDbType = SqlDbType.Structured
                    parProductGroupPrices.TypeName = "[ic].[ProductPriceUpdateParam]"
                End With
                Using edr As New ExtendedSafeDataReader(cmdLocationProductPrices.ExecuteReader())
                    ' Only the first row is read, and no row yields 0. The result is not divided
                    ' by any unit-of-measure factor.
                    If edr.Read() Then
                        Return edr.GetDecimal("QuantityCanMake")
                    Else
                        Return 0
                    End If
                End Using
            End Using
        End Using
    End Function

#End Region

#Region " DataPortal "

    ''' <summary>
    ''' The private constructor means instances come only from the DataPortal factory methods below.
    ''' </summary>
    Private Sub New()

    End Sub
    ''' <summary>
    ''' The caller must have the reader positioned on a row. FetchChild constructs the object and
    ''' passes the reader to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ProductLocationDetailInfo
        Return DataPortal.FetchChild(Of ProductLocationDetailInfo)(edr)
    End Function

    ''' <summary>
    ''' Gets elsewhere location
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetElsewhereLocation() As ProductLocationDetailInfo
        ' Returns the placeholder built by Child_Create rather than a row from the database.
        Return DataPortal.CreateChild(Of ProductLocationDetailInfo)()
    End Function

    ''' <summary>
    ''' The placeholder has Id 0, every Allow flag True and a factor of 1. With DiminishingStock
    ''' False, all of its quantity properties return 0 and no manufacturable query is ever run.
    ''' </summary>
    Private Sub Child_Create()
        LoadProperty(_IdProperty, 0)
        LoadProperty(_ProductIdProperty, 0)
        LoadProperty(_CodeProperty, "0")
        LoadProperty(_DescriptionProperty, "Elsewhere")
        LoadProperty(_BinNoProperty, "")
        LoadProperty(_IsActiveProperty, True)
        LoadProperty(_UnitOfMeasureFactorProperty, 1D)
        LoadProperty(_DiminishingStockProperty, False)
        LoadProperty(_LastPurchaseCostProperty, 0D)
        LoadProperty(_AllowInventoryProperty, True)
        LoadProperty(_AllowSalesProperty, True)
        LoadProperty(_AllowPurchasesProperty, True)
        LoadProperty(_AllowServiceProperty, True)
        LoadProperty(_AllowJobsProperty, True)
    End Sub

    ''' <summary>
    ''' Reads the current reader row. Each named column must be present in the result set.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        LoadProperty(_IdProperty, edr.GetInteger("LocationId"))
        LoadProperty(_ProductIdProperty, edr.GetInteger("ProductId"))
        LoadProperty(_CodeProperty, edr.GetString("Code"))
        LoadProperty(_DescriptionProperty, edr.GetString("Description"))
        LoadProperty(_BinNoProperty, edr.GetString("BinNo"))
        LoadProperty(_IsActiveProperty, edr.GetBoolean("IsActive"))
        ' Boolean And evaluates both reads. The flag is True only when both the product-level and
        ' location-level columns are True.
        LoadProperty(_AllowSalesProperty, edr.GetBoolean("ProductAllowSales") And edr.GetBoolean("AllowSales"))
        LoadProperty(_AllowPurchasesProperty, edr.GetBoolean("ProductAllowPurchases") And edr.GetBoolean("AllowPurchases"))
        LoadProperty(_AllowJobsProperty, edr.GetBoolean("ProductAllowJobs") And edr.GetBoolean("AllowJobs"))
        LoadProperty(_AllowServiceProperty, edr.GetBoolean("ProductAllowService") And edr.GetBoolean("AllowService"))
        LoadProperty(_AllowInventoryProperty, edr.GetBoolean("ProductAllowInventory") And edr.GetBoolean("AllowInventory"))
        LoadProperty(_LeadTime, edr.GetDecimal("DaysToDeliver"))
        ' The factor is loaded before the quantities, but the quantities themselves are stored as
        ' read. Division by the factor happens only in the getters.
        LoadProperty(_UnitOfMeasureFactorProperty, edr.GetDecimal("UnitOfMeasureFactor"))
        LoadProperty(_DiminishingStockProperty, edr.GetBoolean("IsDiminishingStock"))
        LoadProperty(_AlternatePurchaseLocationIdProperty, edr.GetInteger("AlternatePurchaseLocationId"))
        LoadProperty(_LastPurchaseCostProperty, edr.GetDecimal("LastPurchaseCost"))
        ' Loaded from the Quantity column, the same column GetStockOnHand reads from
        ' ProductBalance.
        LoadProperty(_QuantityOnHandProperty, edr.GetDecimal("Quantity"))
        LoadProperty(_QuantityOnSalesOrderProperty, edr.GetDecimal("CustomerBackOrder"))
        LoadProperty(_QuantityOnPurchaseOrderProperty, edr.GetDecimal("SupplierBackOrder"))
        LoadProperty(_QuantityAllocatedOnSalesOrderProperty, edr.GetDecimal("QuantityAllocated"))
    End Sub
#End Region

End Class
End Namespace
