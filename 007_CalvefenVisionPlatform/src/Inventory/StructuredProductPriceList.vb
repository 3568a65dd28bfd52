' Holds the price rows of one structured product as a child collection, which is created or
' fetched only through the data portal. A new list gets one price per active price scale, in
' description order. A fetched list gets one price per row of a stored procedure keyed by product
' id. The owner can then ask every price to refresh or to check its minimum markup, and items
' reach the owning product through RootParent.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
<Serializable()> _
Public NotInheritable Class StructuredProductPriceList
    Inherits CalvefenBusinessListBase(Of StructuredProductPriceList, StructuredProductPrice)

#Region "Business Properties"
#End Region

#Region "Factory Methods"

    Private Sub New()

    End Sub

    Friend Shared Function GetList(ByVal structureProductId As Integer) As StructuredProductPriceList

        Return DataPortal.FetchChild(Of StructuredProductPriceList)(structureProductId)

    End Function

    Friend Shared Function NewList() As StructuredProductPriceList

        Return DataPortal.CreateChild(Of StructuredProductPriceList)()

    End Function

    Private Sub Child_Create()
        ' Inactive scales are skipped, so an empty or fully inactive scale list gives an empty
        ' price list.
        For Each scale In (From obj In PriceScaleInfoList.GetList() Where obj.IsActive Order By obj.Description).ToList
            Dim NewPrice As StructuredProductPrice = StructuredProductPrice.NewObject
            NewPrice.PriceScaleId = scale.Id
            Add(NewPrice)
        Next

        MyBase.Child_Create()

    End Sub

    Private Sub Child_Fetch(structureProductId As Integer)

        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cn.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[getStructuredProductPrices]"
                cmd.Parameters.AddWithValue("@StructuredProductId", structureProductId)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        ' Each reader row becomes one child price, so no rows leaves the list
                        ' empty.
                        Add(StructuredProductPrice.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

    End Sub


#End Region

#Region "Extensions"
    Friend Sub UpdatePrices()
        ToList.ForEach(Sub(obj) obj.RefreshPrice)
    End Sub
    Friend Sub CheckMinimumAllowableMarkup()
        ToList.ForEach(Sub(obj) obj.CheckMinimumAllowableMarkup)
    End Sub
#End Region

#Region "Context Properties"
    Friend ReadOnly Property RootParent As StructuredProduct
        Get
            ' Returns Nothing when the parent is not a StructuredProduct.
            Return TryCast(Parent, StructuredProduct)
        End Get
    End Property
#End Region


    Protected Overrides Function AddNewCore() As Object
        ' Unlike the prices added in Child_Create, an item added here gets no PriceScaleId.
        Dim newItem As StructuredProductPrice = StructuredProductPrice.NewObject
        Add(newItem)
        Return newItem
    End Function

End Class
End Namespace
