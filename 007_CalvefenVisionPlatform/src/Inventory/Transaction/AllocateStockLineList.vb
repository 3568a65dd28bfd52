' Loads the stock allocation lines that match a date range, customer, product and unallocated
' filter from a stored procedure, and keeps two per-list lookups keyed by "ProductId:LocationId".
' One lookup holds running allocation totals added to through UpdateAllocationVariance. The other
' caches stock on hand, read lazily from the product detail cache. Child_Fetch or ResetStockOnHand
' must create the stock-on-hand lookup before GetStockOnHand is called. RevalidateOrders re-runs
' allocation validation on the other lines for the same product and location that still have
' broken rules.
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.Transaction
    <Serializable()> _
    Public NotInheritable Class AllocateStockLineList
        Inherits Calvefen.Vision.Platform.Core.CalvefenBusinessListBase(Of AllocateStockLineList, AllocateStockLine)
        ' Holdes the current allocation variance between StockOnHand and StockAllocated
        Private _stockOnHandTotals As Dictionary(Of String, Decimal)
        ''' <summary>
        ''' Created with the list and only ever added to here, so totals keep accumulating for the
        ''' life of the list.
        ''' </summary>
        Private _allocationTotals As Dictionary(Of String, Decimal) = New Dictionary(Of String, Decimal)

        ''' <summary>
        ''' Adds Value to the running total for the pair, creating the entry on first use; calls
        ''' with (5, 2, 10) then (5, 2, -3) leave key "5:2" at 7.
        ''' </summary>
        Friend Sub UpdateAllocationVariance(ProductId As Integer, LocationId As Integer, Value As Decimal)
            If _allocationTotals.ContainsKey(String.Format("{0}:{1}", ProductId, LocationId)) Then
                ' Adjust Value
                _allocationTotals(String.Format("{0}:{1}", ProductId, LocationId)) += Value
            Else
                ' Add it
                _allocationTotals.Add(String.Format("{0}:{1}", ProductId, LocationId), Value)
            End If
        End Sub

        ''' <summary>
        ''' Returns 0 for a product and location pair that has never been updated.
        ''' </summary>
        Friend Function GetAllocationVariance(ProductId As Integer, LocationId As Integer) As Decimal
            If _allocationTotals.ContainsKey(String.Format("{0}:{1}", ProductId, LocationId)) Then
                Return _allocationTotals.Item(String.Format("{0}:{1}", ProductId, LocationId))
            Else
                ' Default to 0
                Return 0
            End If
        End Function

        ''' <summary>
        ''' On the first request for a pair, reads the product from the detail cache and stores its
        ''' stock on hand for the location. Later calls return that stored figure until the lookup
        ''' is reset, so stock changes made meanwhile are not seen.
        ''' </summary>
        Friend Function GetStockOnHand(ProductId As Integer, LocationId As Integer) As Decimal
            Dim key As String = String.Format("{0}:{1}", ProductId, LocationId)
            If Not _stockOnHandTotals.ContainsKey(key) Then
                Dim product = Core.DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(ProductId)
                _stockOnHandTotals.Add(key, product.GetStockOnHand(LocationId))
            End If
            Return _stockOnHandTotals.Item(key)
        End Function

        ''' <summary>
        ''' Drops every cached stock-on-hand figure so the next GetStockOnHand reloads from the
        ''' product cache.
        ''' </summary>
        Friend Sub ResetStockOnHand()
            _stockOnHandTotals = New Dictionary(Of String, Decimal)
        End Sub

        ''' <summary>
        ''' Re-entry guard for RevalidateOrders: while the loop below runs, any nested call returns
        ''' at once.
        ''' </summary>
        Private _ValidatingOrders As Boolean
        ''' <summary>
        ''' Skips the line whose Id equals id and any line without broken rules. The matches are
        ''' copied to a list before RevalidateAllocate is called on each.
        ''' </summary>
        Public Sub RevalidateOrders(ProductId As Integer, LocationId As Integer, id As Integer)
            ' Ensure we only iterate through this once...
            If _ValidatingOrders Then Return
            _ValidatingOrders = True
            ' Revalidate each order containing this product and location
            ' This will ensure all quantity fields are up-to-date
            ' so the user can validate each order quickly.
            Me.Where(Function(o) o.Id <> id AndAlso o.ProductId = ProductId _
                        AndAlso o.LocationId = LocationId _
                        AndAlso o.BrokenRulesCollection.Count > 0) _
                .ToList.ForEach(Sub(o)
                                    o.RevalidateAllocate()
                                End Sub)
            _ValidatingOrders = False
        End Sub

#Region " Constructors "
        ''' <summary>
        ''' Carries the filters into Child_Fetch; ProductId and CustomerId are strings that are sent
        ''' as table parameters, not as scalar values.
        ''' </summary>
        <Serializable()> _
        Private Class AllocateStockTransactionViewCriteria
            Inherits CriteriaBase

            Private _StartDate As Date
            Private _EndDate As Date
            Private _CustomerId As String
            Private _ProductId As String
            Private _ShowUnAllocated As Boolean

            Public ReadOnly Property StartDate() As Date
                Get
                    Return _StartDate
                End Get
            End Property

            Public ReadOnly Property EndDate() As Date
                Get
                    Return _EndDate
                End Get
            End Property

            Public ReadOnly Property CustomerId() As String
                Get
                    Return _CustomerId
                End Get
            End Property

            Public ReadOnly Property ProductId() As String
                Get
                    Return _ProductId
                End Get
            End Property

            Public ReadOnly Property ShowUnAllocated() As Boolean
                Get
                    Return _ShowUnAllocated
                End Get
            End Property

            Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal customerId As String, ByVal productId As String, ByVal showUnAllocated As Boolean)
                _StartDate = startDate
                _EndDate = endDate
                _CustomerId = customerId
                _ProductId = productId
                _ShowUnAllocated = showUnAllocated
            End Sub
        End Class

        ''' <summary>
        ''' Private so that instances are only created through GetList.
        ''' </summary>
        Private Sub New()
            ' require use of new method
        End Sub

        ''' <summary>
        ''' Fetches as a child object: DataPortal.FetchChild builds the list and calls Child_Fetch
        ''' with the criteria.
        ''' </summary>
        Friend Shared Function GetList(ByVal StartDate As Date, ByVal EndDate As Date, ByVal CustomerId As String _
                                      , ByVal ProductIds As String, ByVal ShowUnAllocated As Boolean) As AllocateStockLineList

            Return DataPortal.FetchChild(Of AllocateStockLineList)(New AllocateStockTransactionViewCriteria(StartDate, EndDate, CustomerId, ProductIds, ShowUnAllocated))
        End Function

        ''' <summary>
        ''' Suspends list-changed events while rows are added and turns them back on at the end. It
        ''' also clears the stock-on-hand cache so figures from an earlier load are not reused.
        ''' </summary>
        Private Sub Child_Fetch(criteria As AllocateStockTransactionViewCriteria)

            Me.RaiseListChangedEvents = False

            ' Reset Our cache of Stock on Hand
            _stockOnHandTotals = New Dictionary(Of String, Decimal)

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getAllocateStockLines]"

                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    cmd.Parameters.AddTableParameter("@ProductId", criteria.ProductId)
                    cmd.Parameters.AddTableParameter("@CustomerId", criteria.CustomerId)
                    cmd.Parameters.AddWithValue("@ShowUnAllocated", criteria.ShowUnAllocated)

                    Using edr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' Each result row becomes one AllocateStockLine, added in the order
                            ' the procedure returns them.
                            Me.Add(AllocateStockLine.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
