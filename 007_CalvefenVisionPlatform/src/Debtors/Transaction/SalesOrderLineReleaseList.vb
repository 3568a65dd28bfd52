Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

    ''' <summary>
    ''' Outstanding order lines offered for release to picking. It keeps, by product and location,
    ''' the base quantity its lines are taking into picks, so that each line's availability counts
    ''' what the other lines take.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SalesOrderLineReleaseList
        Inherits CalvefenBusinessListBase(Of SalesOrderLineReleaseList, SalesOrderLineRelease)

        Private ReadOnly _pickingTotals As New Dictionary(Of Tuple(Of Integer, Integer), Decimal)

        Public ReadOnly Property RootParent As SalesOrderRelease
            Get
                Return TryCast(Me.Parent, SalesOrderRelease)
            End Get
        End Property

#Region " Picking Totals "

        Friend Function GetPickingTotal(productId As Integer, locationId As Integer) As Decimal
            Dim total As Decimal
            _pickingTotals.TryGetValue(Tuple.Create(productId, locationId), total)
            Return total
        End Function

        Friend Sub UpdatePickingTotal(productId As Integer, locationId As Integer, quantity As Decimal)
            Dim key = Tuple.Create(productId, locationId)
            _pickingTotals(key) = GetPickingTotal(productId, locationId) + quantity
        End Sub

        ''' <summary>
        ''' The stock balance adjustments, by product, that the picks being released make at a
        ''' location: each product's picking total taken off.
        ''' </summary>
        Friend Function GetProductQuantityVariance(locationId As Integer) As Dictionary(Of Integer, Decimal)
            Return _pickingTotals.Where(Function(kvp) kvp.Key.Item2 = locationId AndAlso kvp.Value <> 0D).
                ToDictionary(Function(kvp) kvp.Key.Item1, Function(kvp) -kvp.Value)
        End Function

        ''' <summary>
        ''' Rebuilds the picking totals from the quantities to pick the lines hold.
        ''' </summary>
        Public Sub UpdateStockAvailability()
            _pickingTotals.Clear()
            For Each line In Me
                line.UpdatePickingTotals(line.QuantityToPick)
            Next
        End Sub

#End Region

        Friend Sub CheckRules()
            ToList.ForEach(Sub(obj) obj.CheckRules())
        End Sub

        ''' <summary>
        ''' The selected lines, one group for each pick to generate.
        ''' </summary>
        Public Function SelectedLinesGroupedBy(groupBy As SalesOrderRelease.GeneratePicksByType) As IEnumerable(Of IGrouping(Of String, SalesOrderLineRelease))
            Return Me.Where(Function(obj) obj.Selected).GroupBy(Function(obj) GroupKey(obj, groupBy))
        End Function

        Private Shared Function GroupKey(line As SalesOrderLineRelease, groupBy As SalesOrderRelease.GeneratePicksByType) As String
            Select Case groupBy
                Case SalesOrderRelease.GeneratePicksByType.Order : Return line.SalesOrderId.ToString
                Case SalesOrderRelease.GeneratePicksByType.Customer : Return line.DeliveryCustomerId.ToString
                Case SalesOrderRelease.GeneratePicksByType.CustomerGroup : Return line.DeliveryCustomerGroupCode
                Case SalesOrderRelease.GeneratePicksByType.CustomerSortCode : Return line.DeliveryCustomerSortCodeCode
                Case SalesOrderRelease.GeneratePicksByType.Location : Return line.LocationId.ToString
                Case SalesOrderRelease.GeneratePicksByType.ProductGroup : Return line.ProductGroupCode
                Case SalesOrderRelease.GeneratePicksByType.ProductSortCode : Return line.ProductSortCodeCode
                Case SalesOrderRelease.GeneratePicksByType.AnalysisCode : Return line.AnalysisCodeCode
                Case SalesOrderRelease.GeneratePicksByType.SalesRepresentative : Return line.SalesRepresentativeCode
                Case SalesOrderRelease.GeneratePicksByType.Project : Return line.ProjectCode
                Case Else : Return String.Empty
            End Select
        End Function

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function GetList(locations As String) As SalesOrderLineReleaseList
            Return DataPortal.FetchChild(Of SalesOrderLineReleaseList)(locations)
        End Function

        Private Sub Child_Fetch(locations As String)
            RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getSalesOrderLinesForOrderRelease]"
                    cmd.Parameters.AddTableParameter("@LocationId", locations)
                    cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal().UserId)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Add(SalesOrderLineRelease.GetObject(edr, Count))
                        End While
                    End Using
                End Using
            End Using
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
