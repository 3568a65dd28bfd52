' Holds a product's units of measure and works as a CSLA child collection whose parent is a
' Product. Once the parent product has a structured product id above zero, items can no longer be
' added or removed, and their units cannot be changed. A new product gets an empty list, while a
' saved one loads its rows by product id. On save, the product's Id is passed on so each child's
' insert, update and delete receives it.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory

    <Serializable()> _
    Public Class ProductUnitOfMeasureList
        Inherits CalvefenBusinessListBase(Of ProductUnitOfMeasureList, ProductUnitOfMeasure)

#Region "Business Methods"

        ''' <summary>
        ''' ProductUnitOfMeasure.CheckProductIsTracked reads this property to find the product's
        ''' serial-tracking flag.
        ''' </summary>
        Friend ReadOnly Property RootParent As Product
            Get
                Return TryCast(Me.Parent, Product)
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Unlike the supplier list, it does not run the new item's rules here. The item still
        ''' passes through the InsertItem guard by way of Add.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim item = DataPortal.CreateChild(Of ProductUnitOfMeasure)()
            Me.Add(item)
            Return item
        End Function

        ''' <summary>
        ''' Removing an item from a structured product's list raises an error instead of deleting
        ''' it.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            If Me.IsCreatedFromStructuredProduct() Then
                Throw New InvalidOperationException("This unit of measure cannot be removed as it is managed by a structured product")
            Else
                MyBase.RemoveItem(index)
            End If
        End Sub

        ''' <summary>
        ''' Add calls this method, so the guard covers every way of adding an item. It only blocks
        ''' once the list's parent is a structured Product.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As ProductUnitOfMeasure)
            If Me.IsCreatedFromStructuredProduct() Then
                Throw New InvalidOperationException("This unit of measure cannot be added as it is managed by a structured product")
            Else
                MyBase.InsertItem(index, item)
            End If
        End Sub

        ''' <summary>
        ''' Is True only when the parent is a Product whose StructuredProductId is above 0. No
        ''' parent, another parent type, or an id of 0 or less gives False.
        ''' </summary>
        Friend Function IsCreatedFromStructuredProduct() As Boolean

            Dim parentProduct = TryCast(Me.Parent, Product)
            If parentProduct IsNot Nothing AndAlso parentProduct.StructuredProductId > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Reruns each item's rules. The duplicate and serial-tracking rules depend on siblings and
        ''' on the parent product, which can change without the item itself being edited.
        ''' </summary>
        Public Sub ValidateList()
            For Each item As ProductUnitOfMeasure In Me
                item.CheckRules()
            Next
        End Sub

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' An id below 1 gives an empty new list instead of a query.
        ''' </summary>
        Friend Shared Function GetList(parentId As Integer) As ProductUnitOfMeasureList
            If parentId < 1 Then
                Return DataPortal.CreateChild(Of ProductUnitOfMeasureList)()
            Else
                Return DataPortal.FetchChild(Of ProductUnitOfMeasureList)(parentId)
            End If
        End Function

#End Region

#Region "Data Access"

        Private Shadows Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(ParentId As Integer)
            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' Each matching row becomes one child through ProductUnitOfMeasure.GetObject.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId", "[ic].[ProductUnitOfMeasure]", "ProductId")
                    cmd.Parameters.AddWithValue("@ProductId", ParentId)
                    Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ProductUnitOfMeasure.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
            ' DirectCast throws if the first argument is not the owning Product.
            MyBase.Child_Update(DirectCast(parameters(0), Product).Id)
        End Sub

#End Region

    End Class

End Namespace
