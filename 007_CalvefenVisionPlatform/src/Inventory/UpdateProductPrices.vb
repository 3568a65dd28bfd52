' Loads product price rows for bulk editing, lets a caller change markup percentages or prices
' across chosen rows, and saves every savable row in one stored procedure call. The root
' UpdateProductPrices is fetched by product ids, a structured product id, a purchase transaction
' or no criteria, and each route loads Lines through the matching UpdateProductPriceList.GetList
' and Child_Fetch. The bulk edit methods turn off list change events while they edit, then ask the
' root to raise one change for Lines. While events are off, the root's OnChildChanged drops the
' per-row notifications. Saving runs inside a transaction scope.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory
''' <summary>
''' Child list of UpdateProductPrice rows owned by UpdateProductPrices. It also keeps per-product
''' lookup caches that rows can share, so each product's details are fetched at most once per loaded
''' list.
''' </summary>
<Serializable()>
Public NotInheritable Class UpdateProductPriceList
    Inherits CalvefenBusinessListBase(Of UpdateProductPriceList, UpdateProductPrice)

    ''' <summary>
    ''' Cache of product details keyed by product id. Each Child_Fetch creates it, so ProductDetail
    ''' only works on a list that has been fetched.
    ''' </summary>
    Private _Products As SortedDictionary(Of Integer, ProductDetailInfo)
    ''' <summary>
    ''' Cache of product structure lists keyed by product id, created and filled on the same terms
    ''' as _Products.
    ''' </summary>
    Private _ProductStructureInfo As SortedDictionary(Of Integer, ReadOnlyCollection(Of StructureInfo))
    Private _ValidatingOrders As Boolean

    ''' <summary>
    ''' Fetches the detail through ProductDetailInfo.GetObject on the first request for an id and
    ''' returns the cached object afterwards. The ContainsKey check keeps Add from ever meeting a
    ''' duplicate key.
    ''' </summary>
    Public Function ProductDetail(Id As Integer) As ProductDetailInfo
        If Not _Products.ContainsKey(Id) Then
            _Products.Add(Id, ProductDetailInfo.GetObject(Id))
        End If
        Return _Products(Id)
    End Function

    ''' <summary>
    ''' Turns the fetched structure list into a read-only collection before caching it, so callers
    ''' cannot change the shared cached copy.
    ''' </summary>
    Public Function ProductStructureInfo(Id As Integer) As ReadOnlyCollection(Of StructureInfo)
        If Not _ProductStructureInfo.ContainsKey(Id) Then
            _ProductStructureInfo.Add(Id, StructureInfoList.GetProductStructureList(Id).ToList.AsReadOnly)
        End If
        Return _ProductStructureInfo(Id)
    End Function

    ''' <summary>
    ''' Parent is the owning UpdateProductPrices. The bulk edit methods use it to raise a single
    ''' Lines change once they finish.
    ''' </summary>
    Public ReadOnly Property RootParent As UpdateProductPrices
        Get
            Return Parent
        End Get
    End Property

    ''' <summary>
    ''' Sets the minimum markup percentage only on rows that are priced by markup percentage and
    ''' skips the others. Example: with three records, two of them using markup, and Percentage 10,
    ''' two rows get 10. The Finally turns events back on and raises the single Lines change even if
    ''' a setter throws.
    ''' </summary>
    Public Sub ChangeMinPercentage(records As List(Of UpdateProductPrice), Percentage As Decimal, Optional All As Boolean = False)
        RaiseListChangedEvents = False
        Try
            records.ForEach(Sub(obj)
                                If obj.UseMarkupPercentage Then
                                    obj.MinimumMarkupPercentage = Percentage
                                End If
                            End Sub)
        Finally
            RaiseListChangedEvents = True
            RootParent.RaiseListHasChanged()
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as ChangeMinPercentage, applied to the maximum markup percentage of rows that
    ''' use markup percentages.
    ''' </summary>
    Public Sub ChangeMaxPercentage(records As List(Of UpdateProductPrice), Percentage As Decimal, Optional All As Boolean = False)
        RaiseListChangedEvents = False
        Try
            records.ForEach(Sub(obj)
                                If obj.UseMarkupPercentage Then
                                    obj.MaximumMarkupPercentage = Percentage
                                End If
                            End Sub)
        Finally
            RaiseListChangedEvents = True
            RootParent.RaiseListHasChanged()
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, setting the markup percentage itself on rows that use markup percentages.
    ''' </summary>
    Public Sub ChangePercentage(records As List(Of UpdateProductPrice), Percentage As Decimal, Optional All As Boolean = False)
        RaiseListChangedEvents = False
        Try
            records.ForEach(Sub(obj)
                                If obj.UseMarkupPercentage Then
                                    obj.MarkupPercentage = Percentage
                                End If
                            End Sub)
        Finally
            RaiseListChangedEvents = True
            RootParent.RaiseListHasChanged()
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the markup setters, this touches only rows that do not use markup percentages and
    ''' hands each of them the percentage through PriceByMarkupPercentage.
    ''' </summary>
    Public Sub ChangeExclusivePriceByPercentage(records As List(Of UpdateProductPrice), MarkupPercentage As Decimal, Optional All As Boolean = False)
        RaiseListChangedEvents = False
        Try
            records.ForEach(Sub(obj)
                                If Not obj.UseMarkupPercentage Then
                                    obj.PriceByMarkupPercentage = MarkupPercentage
                                End If
                            End Sub)
        Finally
            RaiseListChangedEvents = True
            RootParent.RaiseListHasChanged()
        End Try
    End Sub

    ''' <summary>
    ''' Sets the exclusive price on rows not priced by markup. Unlike the other bulk methods, it
    ''' restores whatever event setting was in effect before the call instead of forcing events back
    ''' on.
    ''' </summary>
    Public Sub SetExclusivePrice(records As List(Of UpdateProductPrice), Price As Decimal, Optional All As Boolean = False)
        Dim RaiseEvents As Boolean = RaiseListChangedEvents
        RaiseListChangedEvents = False
        Try
            records.ForEach(Sub(obj)
                                If Not obj.UseMarkupPercentage Then
                                    obj.ExclusivePrice = Price
                                End If
                            End Sub)
            Threading.Thread.Sleep(1000)
        Finally
            RaiseListChangedEvents = RaiseEvents
            RootParent.RaiseListHasChanged()
        End Try
    End Sub

    ''' <summary>
    ''' Sets the inclusive price on rows not priced by markup, following the same event handling as
    ''' the other bulk methods.
    ''' </summary>
    Public Sub SetInclusivePrice(records As List(Of UpdateProductPrice), Price As Decimal, Optional All As Boolean = False)
        RaiseListChangedEvents = False
        Try
            records.ForEach(Sub(obj)
                                If Not obj.UseMarkupPercentage Then
                                    obj.InclusivePrice = Price
                                End If
                            End Sub)
        Finally
            RaiseListChangedEvents = True
            RootParent.RaiseListHasChanged()
        End Try
    End Sub


#Region " Factory Methods "

    ''' <summary>
    ''' The private constructor means instances come only from the data portal through the GetList
    ''' factories.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fetches as a child within the caller's data portal call. The Integer criteria selects the
    ''' structured product Child_Fetch.
    ''' </summary>
    Friend Shared Function GetList(StructuredProductId As Integer) As UpdateProductPriceList
        Return DataPortal.FetchChild(Of UpdateProductPriceList)(New SingleCriteria(Of UpdateProductPriceList, Integer)(StructuredProductId))
    End Function

    ''' <summary>
    ''' Joins the ids into one comma-separated string, for example {5, 12, 40} becomes "5,12,40".
    ''' The String criteria selects the second Child_Fetch.
    ''' </summary>
    Friend Shared Function GetList(ProductIds As List(Of Integer)) As UpdateProductPriceList
        Return DataPortal.FetchChild(Of UpdateProductPriceList)(New SingleCriteria(Of UpdateProductPriceList, String)(String.Join(",", ProductIds)))
    End Function

    ''' <summary>
    ''' Without criteria, the parameterless Child_Fetch runs the out-of-range procedure.
    ''' </summary>
    Friend Shared Function GetList() As UpdateProductPriceList
        Return DataPortal.FetchChild(Of UpdateProductPriceList)()
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Each Child_Fetch resets both caches, turns off list events while it adds one
    ''' UpdateProductPrice per reader row, and then turns them back on.
    ''' </summary>
    Private Sub Child_Fetch(criteria As SingleCriteria(Of UpdateProductPriceList, Integer))
        RaiseListChangedEvents = False
        ' Fresh caches here mean a list that is fetched again never reuses lookups from an earlier
        ' load.
        _Products = New SortedDictionary(Of Integer, ProductDetailInfo)
        _ProductStructureInfo = New SortedDictionary(Of Integer, ReadOnlyCollection(Of StructureInfo))
        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = Ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[getStructuredProductProductPrices]"
                cmd.Parameters.AddWithValue("@StructuredProductId", criteria.Value)
                Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While sdr.Read
                        Add(UpdateProductPrice.GetObject(sdr))
                    Loop
                End Using
            End Using
        End Using
        RaiseListChangedEvents = True
    End Sub


    Private Sub Child_Fetch(criteria As SingleCriteria(Of UpdateProductPriceList, String))
        RaiseListChangedEvents = False
        _Products = New SortedDictionary(Of Integer, ProductDetailInfo)
        _ProductStructureInfo = New SortedDictionary(Of Integer, ReadOnlyCollection(Of StructureInfo))
        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = Ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[getProductPricesForProducts]"
                cmd.Parameters.AddTableParameter("@Products", criteria.Value)
                Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While sdr.Read
                        Add(UpdateProductPrice.GetObject(sdr))
                    Loop
                End Using
            End Using
        End Using
        RaiseListChangedEvents = True
    End Sub


    ''' <summary>
    ''' Takes no parameters. The rows come only from the out-of-range procedure.
    ''' </summary>
    Private Sub Child_Fetch()
        RaiseListChangedEvents = False
        _Products = New SortedDictionary(Of Integer, ProductDetailInfo)
        _ProductStructureInfo = New SortedDictionary(Of Integer, ReadOnlyCollection(Of StructureInfo))
        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = Ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[getProductPricesOutOfRange]"
                Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While sdr.Read
                        Add(UpdateProductPrice.GetObject(sdr))
                    Loop
                End Using
            End Using
        End Using
        RaiseListChangedEvents = True
    End Sub
#End Region

End Class

''' <summary>
''' Editable root that owns Lines and handles saving. When loaded from a purchase transaction, it
''' also holds the highest unit cost seen for each product.
''' </summary>
<Serializable()>
Public NotInheritable Class UpdateProductPrices
    Inherits CalvefenBusinessBase(Of UpdateProductPrices)

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _LinesProperty As PropertyInfo(Of UpdateProductPriceList) = RegisterProperty(Of UpdateProductPriceList)(Function(c) c.Lines)
    ''' <summary>
    ''' Maps product id to unit cost. Only the purchase transaction fetch fills it.
    ''' </summary>
    Private _Products As Dictionary(Of Integer, Decimal)

    ''' <summary>
    ''' Products is created here, so the transaction fetch can add entries without a null check.
    ''' </summary>
    Public Sub New()
        Products = New Dictionary(Of Integer, Decimal)
    End Sub

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Public ReadOnly Property Lines As UpdateProductPriceList
        Get
            Return GetProperty(_LinesProperty)
        End Get
    End Property

    Public Property Products As Dictionary(Of Integer, Decimal)
        Get
            Return _Products
        End Get
        Set(value As Dictionary(Of Integer, Decimal))
            _Products = value
        End Set
    End Property

    ''' <summary>
    ''' Read from DetailInfoCache by Id, so it depends on Id holding a structured product id.
    ''' </summary>
    Private ReadOnly Property StructuredProductDetails As StructuredProductDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of StructuredProductDetailInfo)(Id)
        End Get
    End Property

    ''' <summary>
    ''' Looks up the structured product first, then uses its ProductStructureId to get the structure
    ''' detail from the same cache.
    ''' </summary>
    Public ReadOnly Property ProductStructureDetail As ProductStructureDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of ProductStructureDetailInfo)(StructuredProductDetails.ProductStructureId)
        End Get
    End Property

#Region " List Changed "

    ''' <summary>
    ''' Raising a property change for Lines gives listeners one refresh after a bulk edit, in place
    ''' of one per row.
    ''' </summary>
    Friend Sub RaiseListHasChanged()
        PropertyHasChanged(_LinesProperty.Name)
    End Sub

    ''' <summary>
    ''' Changes from UpdateProductPrice rows reach the base handler only while Lines has events
    ''' turned on, and changes from any other child always do. This is what silences rows during
    ''' bulk edits.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
        If Not TypeOf (e.ChildObject) Is UpdateProductPrice OrElse Lines.RaiseListChangedEvents Then
            MyBase.OnChildChanged(e)
        End If
    End Sub

#End Region

#End Region

#Region " Authorization "

    ''' <summary>
    ''' Access requires edit rights on the Product type's full name.
    ''' </summary>
    Public Shared Function CanAccess() As Boolean
        Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(Product).FullName)
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Wraps the single id in a list, so it takes the List(Of Integer) fetch and the comma-string
    ''' list load.
    ''' </summary>
    Public Shared Function GetObjectForProduct(ProductId As Integer) As UpdateProductPrices
        Return DataPortal.Fetch(Of UpdateProductPrices)(New SingleCriteria(Of UpdateProductPrices, List(Of Integer))(New List(Of Integer) From {ProductId}))
    End Function

    ''' <summary>
    ''' The transaction is passed as plain object criteria, and the data portal matches it to the
    ''' IPurchaseTransaction fetch.
    ''' </summary>
    Public Shared Function GetObject(trans As Creditors.Transaction.IPurchaseTransaction) As UpdateProductPrices
        Return DataPortal.Fetch(Of UpdateProductPrices)(CType(trans, Object))
    End Function


    Public Shared Function GetObject() As UpdateProductPrices
        Return DataPortal.Fetch(Of UpdateProductPrices)()
    End Function

#End Region


    ''' <summary>
    ''' Collects the distinct product ids of dirty rows into a one-column table for
    ''' lockProductProcessing. Example: dirty rows for products 7, 7 and 9 give table rows 7 and 9.
    ''' </summary>
    Protected Sub DoCheckRulesWithLocking()
        Dim ProductTable As New DataTable
        ProductTable.Columns.Add("ProductId", GetType(Integer))
        For Each ProductId In (From obj As UpdateProductPrice In Lines Where obj.IsDirty Select DirtyProductId = obj.ProductId).Distinct
            ProductTable.Rows.Add(ProductId)
        Next

        ScalarCommand.ExecuteNonQuery("[ic].[lockProductProcessing]",
            New Dictionary(Of String, Object) From {
                {"@Products", ProductTable}
            },
            False
        )
    End Sub

#Region " Data Access "

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of UpdateProductPrices, List(Of Integer)))
        LoadProperty(_LinesProperty, UpdateProductPriceList.GetList(criteria.Value))
    End Sub

    ''' <summary>
    ''' Id is loaded first because GetList reads it back through the Id property.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of UpdateProductPrices, Integer))
        LoadProperty(_IdProperty, criteria.Value)
        LoadProperty(_LinesProperty, UpdateProductPriceList.GetList(Id))
    End Sub

    ''' <summary>
    ''' Looks only at IC and SP lines. For each one it works out a unit cost as
    ''' BaseUnitCostExclusive divided by UnitOfMeasureFactor, rounded to 4 places away from zero,
    ''' and keeps the highest cost per product. Example: for product 12, base cost 25 with factor 6
    ''' gives 4.1667, then a line with 30 and factor 6 raises it to 5.0000, and a later line costing
    ''' 3.50 leaves it at 5.0000.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As IPurchaseTransaction)

        For Each Line As IPurchaseTransactionLine In criteria.Lines
            If Line.AccountType = PurchaseLineType.IC OrElse Line.AccountType = PurchaseLineType.SP Then
                Dim ProductId As Integer = TryCast(Line, Transaction.IProductDetail).ProductDetails.Id
                If Not Products.ContainsKey(ProductId) Then
                    Products.Add(ProductId, Decimal.Round(Line.BaseUnitCostExclusive / Line.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
                ElseIf (Products(ProductId) < Decimal.Round(Line.BaseUnitCostExclusive / Line.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)) Then
                    Products(ProductId) = Decimal.Round(Line.BaseUnitCostExclusive / Line.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
                End If
            End If
        Next

        ' Only the product ids go to the list load, and the costs stay in Products for callers.
        LoadProperty(_LinesProperty, UpdateProductPriceList.GetList(Products.Select(Function(kvp) kvp.Key).ToList))

    End Sub

    ''' <summary>
    ''' Sets Id to 0 explicitly, since this load is not tied to a structured product.
    ''' </summary>
    Private Sub DataPortal_Fetch()
        LoadProperty(_IdProperty, 0)
        LoadProperty(_LinesProperty, UpdateProductPriceList.GetList())
    End Sub


    ''' <summary>
    ''' Insert and update both run DoInsertUpdate inside a transaction scope with a 300 second
    ''' timeout.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope, 300)>
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub


    <Transactional(TransactionalTypes.TransactionScope, 300)>
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Builds one table row per savable line. Rows.Add fills columns by position, so the argument
    ''' order below must match the column order defined here. MarkupCostingMethod goes into the
    ''' MarkupCostingMethodId column.
    ''' </summary>
    Private Sub DoInsertUpdate()
        Dim ProductPriceTable As New DataTable
        ProductPriceTable.Columns.Add("ProductPriceId", GetType(Integer))
        ProductPriceTable.Columns.Add("Price", GetType(Decimal))
        ProductPriceTable.Columns.Add("UseMarkupPercentage", GetType(Boolean))
        ProductPriceTable.Columns.Add("UseMarkupRange", GetType(Boolean))
        ProductPriceTable.Columns.Add("MarkupCostingMethodId", GetType(Integer))
        ProductPriceTable.Columns.Add("MarkupPercentage", GetType(Decimal))
        ProductPriceTable.Columns.Add("MinimumMarkupPercentage", GetType(Decimal))
        ProductPriceTable.Columns.Add("MaximumMarkupPercentage", GetType(Decimal))
        ProductPriceTable.Columns.Add("TaxCodeId", GetType(Decimal))
        ' IsSavable limits the rows to dirty, valid lines, so rows that were not changed are not
        ' sent.
        For Each ProductPrice In (From obj In Lines Where obj.IsSavable)
            ProductPriceTable.Rows.Add(ProductPrice.Id,
                                   ProductPrice.ExclusivePrice,
                                   ProductPrice.UseMarkupPercentage,
                                   ProductPrice.UseMarkupRange,
                                   ProductPrice.MarkupCostingMethod,
                                   ProductPrice.MarkupPercentage,
                                   ProductPrice.MinimumMarkupPercentage,
                                   ProductPrice.MaximumMarkupPercentage,
                                   ProductPrice.TaxCodeId
                                   )
        Next

        ' The whole set goes to mergeProductPriceMass in one call, inside the transaction opened
        ' by the Transactional attribute.
        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = Ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[mergeProductPriceMass]"
                cmd.Parameters.AddWithValue("@ProductPrices", ProductPriceTable)
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

#End Region

End Class

End Namespace
