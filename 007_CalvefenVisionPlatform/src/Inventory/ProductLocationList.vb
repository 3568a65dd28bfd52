' An editable child list of a product's locations, held under a Product parent. GetList returns a
' new empty list for ids below 1 and otherwise loads every ProductLocation row for that product
' id. Inserts and removals are guarded: both throw when the parent Product has a positive
' StructuredProductId, and a removal also throws when the item's CanRemove is False. New items
' start with the parent's last cost, and saving passes the parent's Id to the base update.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Reporting

Namespace Inventory

    <Serializable()> _
    Public Class ProductLocationList
        Inherits CalvefenBusinessListBase(Of ProductLocationList, ProductLocation)

#Region " Business Methods "

        Friend ReadOnly Property RootParent() As Product
            Get
                ' Returns Nothing when the list has no parent or the parent is not a Product.
                ' AddNewCore uses the result directly, so it needs a Product parent.
                Return TryCast(Parent, Product)
            End Get
        End Property

        ''' <summary>
        ''' The new location comes from the data portal and is given the parent product's LastCost
        ''' as its last purchase cost. It is then added through Add, so InsertItem's
        ''' structured-product guard still applies.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim item = DataPortal.CreateChild(Of ProductLocation)()
            item.UpdateLastPurchaseCost(RootParent.LastCost)
            Add(item)
            Return item
        End Function

        Protected Overrides Sub RemoveItem(ByVal index As Integer)

            If IsCreatedFromStructuredProduct() Then
                Throw New InvalidOperationException("This location cannot be removed as it is managed by a structured product")
            End If

            ' The Count test means an out-of-range index skips the CanRemove check here and goes
            ' straight to the base RemoveItem.
            If Count > index AndAlso Not Me(index).CanRemove Then
                Throw New InvalidOperationException("This location cannot be removed as it has been used for this product")
            End If
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ProductLocation)
            If IsCreatedFromStructuredProduct() Then
                Throw New InvalidOperationException("This location cannot be added as it is managed by a structured product")
            End If
            MyBase.InsertItem(index, item)
        End Sub

        ''' <summary>
        ''' Returns True only when the parent is a Product whose StructuredProductId is above zero:
        ''' 5 gives True, 0 gives False. With no Product parent, no Return runs, so the function
        ''' yields the Boolean default, False.
        ''' </summary>
        Friend Function IsCreatedFromStructuredProduct() As Boolean

            Dim parentProduct = TryCast(Me.Parent, Product)
            If parentProduct IsNot Nothing Then
                If parentProduct.StructuredProductId > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

#End Region

#Region " Factory Methods "
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Gets a list of ProductLocation.
        ''' </summary>
        ''' <returns>A ProductLocationList collection.</returns>
        Friend Shared Function GetList(ByVal parentId As Integer) As ProductLocationList
            ' Ids of 0 or below produce a new empty list without touching the database.
            If parentId < 1 Then
                Return DataPortal.CreateChild(Of ProductLocationList)()
            End If
            Return (DataPortal.FetchChild(Of ProductLocationList)(parentId))
        End Function

#End Region

#Region " Private Methods "

        Private Sub Child_Create()

            MyBase.Child_Create()
        End Sub

#End Region

#Region " Data Access "
        ''' <summary>
        ''' Loads a collection of ProductLocation objects.
        ''' </summary>
        Private Sub Child_Fetch(ByVal ParentId As Integer)

            Using mgr = ConnectionManager.GetCompanyManager(
                ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.Text
                        ' The table and column names are fixed literals, and only the product id
                        ' goes in as a parameter. There is no ORDER BY, so items arrive in
                        ' whatever order the database returns them.
                        .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductID",
                                                     "[ic].[ProductLocation]", "ProductId")

                        ' Parameters
                        .Parameters.AddWithValue("@ProductID", ParentId)

                        Using dr = New ExtendedSafeDataReader(.ExecuteReader)

                            While dr.Read
                                Add(ProductLocation.GetObject(dr))
                            End While
                        End Using
                    End With

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Expects the owning Product as the first argument and passes on its Id. A missing first
        ''' argument, or one that is not a Product, fails at the index or the cast.
        ''' </summary>
        Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)
            MyBase.Child_Update(CType(parameters(0), Product).Id)
        End Sub

#End Region

    End Class

End Namespace
