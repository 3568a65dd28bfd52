' Holds the price entries for one product as a list under a Product parent, along with that
' product's average, last, minimum and maximum purchase costs for use in markup pricing. Loading
' fetches those cost figures and then reads one price per row from a stored procedure. Saving
' records which kinds of marked-up prices were edited, saves the items through the base class,
' asks the database to recompute markup prices, and then reloads the cost figures.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory

    <Serializable()>
    Public Class ProductPriceList
        Inherits CalvefenBusinessListBase(Of ProductPriceList, ProductPrice)

#Region " Business Properties "

        Friend ReadOnly Property RootParent As Product
            Get
                Return TryCast(Me.Parent, Product)
            End Get
        End Property

        ''' <summary>
        ''' Cost figures are set only through their backing fields, either when the list is loaded
        ''' or in ResetListProperties, and they stay Nothing while the owning product is new.
        ''' </summary>
        Friend ReadOnly Property AverageUnitCost As Decimal?
        Friend ReadOnly Property LastPurchaseUnitCost As Decimal?
        Friend ReadOnly Property MinimumPurchaseUnitCost As Decimal?
        Friend ReadOnly Property MaximumPurchaseUnitCost As Decimal?

#End Region

#Region " Methods "

        ''' <summary>
        ''' Creates the new price as a child through the data portal and adds it to the list, so an
        ''' added row is already in the list when the caller receives it.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim NewItem As ProductPrice = DataPortal.CreateChild(Of ProductPrice)()
            Me.Add(NewItem)
            Return NewItem
        End Function

        Friend Sub UpdatePrices()
            ' Iterates over a copy of the items rather than over the list itself.
            Me.ToList.ForEach(Sub(obj)
                                  obj.RefreshPrice()
                              End Sub)
        End Sub
        Friend Sub CheckMinimumAllowableMarkup()
            Me.ToList.ForEach(Sub(obj)
                                  obj.CheckMinimumAllowableMarkup()
                              End Sub)
        End Sub

        Friend Sub ResetListProperties()
            ' If there is no Product parent, RootParent?.IsNew evaluates to Nothing, and Not
            ' Nothing is also Nothing, so the Else branch runs and clears the figures.
            If Not RootParent?.IsNew Then
                _AverageUnitCost = ProductDetailInfo.GetAverageCost(RootParent.Id)
                _MaximumPurchaseUnitCost = ProductDetailInfo.GetMaximumPurchaseCost(RootParent.Id)
                _MinimumPurchaseUnitCost = ProductDetailInfo.GetMinimumPurchaseCost(RootParent.Id)
                _LastPurchaseUnitCost = ProductDetailInfo.GetLastPurchaseCost(RootParent.Id)
            Else
                _AverageUnitCost = Nothing
                _LastPurchaseUnitCost = Nothing
                _MinimumPurchaseUnitCost = Nothing
                _MaximumPurchaseUnitCost = Nothing
            End If
        End Sub

#End Region

#Region " Constructors "

        Private Sub New()

        End Sub
        Friend Shared Function GetList(ByVal parentId As Integer) As ProductPriceList
            ' An id below 1, such as 0 for a product that has not been saved, gives an empty new
            ' list instead of a database fetch.
            If parentId < 1 Then
                Return DataPortal.CreateChild(Of ProductPriceList)()
            Else
                Return DataPortal.FetchChild(Of ProductPriceList)(parentId)
            End If
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal ParentId As Integer)
            ' The cost lookups and the price reader share this connection scope.
            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                _AverageUnitCost = ProductDetailInfo.GetAverageCost(ParentId)
                _MaximumPurchaseUnitCost = ProductDetailInfo.GetMaximumPurchaseCost(ParentId)
                _MinimumPurchaseUnitCost = ProductDetailInfo.GetMinimumPurchaseCost(ParentId)
                _LastPurchaseUnitCost = ProductDetailInfo.GetLastPurchaseCost(ParentId)


                Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[getProductPrices]"
                    command.Parameters.AddWithValue("@ProductId", ParentId)

                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader)
                        While reader.Read
                            ' Each row becomes one price, and rows are added in the order the
                            ' procedure returns them.
                            Me.Add(ProductPrice.GetObject(reader))
                        End While
                    End Using
                End Using


            End Using
        End Sub

        Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
            ' A price counts only if it is dirty, uses a markup percentage and has Average as its
            ' costing method; the HasValue test excludes prices with no method set.
            Dim hasAverage As Boolean = Me.Any(Function(obj) obj.IsDirty AndAlso obj.UseMarkupPercentage AndAlso obj.MarkupCostingMethod.HasValue AndAlso obj.MarkupCostingMethod = MarkupCostingMethod.Average)
            ' Only Standard-costed markups count here, so purchase-costed prices (last, minimum,
            ' maximum) never trigger a refresh.
            Dim hasStandard As Boolean = Me.Any(Function(obj) obj.IsDirty AndAlso obj.UseMarkupPercentage AndAlso obj.MarkupCostingMethod.HasValue AndAlso obj.MarkupCostingMethod = MarkupCostingMethod.Standard)
            ' Both flags are read before this call, because saving marks the items as no longer
            ' dirty, and the call requires the parent to be a Product.
            MyBase.Child_Update(RootParent.Id)
            RefreshMarkupPrices(RootParent.Id, hasAverage, hasStandard)
            ResetListProperties()
        End Sub

        Private Sub RefreshMarkupPrices(ByVal ProductId As Integer, ByVal DoAverage As Boolean,
                                        ByVal DoPurchase As Boolean)
            ' Each flag triggers its own call to the procedure. If both are true, the procedure
            ' runs twice: first with @Average True and @Standard False, then with both set to
            ' False.
            If DoAverage = True Then
                Dim args As New Dictionary(Of String, Object)
                args.Add("@ProductId", ProductId)
                args.Add("@Average", DoAverage)
                args.Add("@Standard", False)

                ScalarCommand.ExecuteNonQuery("[ic].[updateProductMarkupPrices]", args, False)
            End If

            If DoPurchase = True Then
                Dim args As New Dictionary(Of String, Object)
                args.Add("@ProductId", ProductId)
                args.Add("@Average", False)
                args.Add("@Standard", False)

                ScalarCommand.ExecuteNonQuery("[ic].[updateProductMarkupPrices]", args, False)
            End If
        End Sub

#End Region

    End Class

End Namespace
