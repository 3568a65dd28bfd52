' Holds the supplier rows that belong to one product and works as a CSLA child collection of that
' product. A new product gets an empty list, while a saved one loads its rows by product id, and
' each row becomes a ProductSupplier child. On save, the parent product is turned into its integer
' Id, which is passed on to the base update.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory

    <Serializable()> _
    Public Class ProductSupplierList
        Inherits CalvefenBusinessListBase(Of ProductSupplierList, ProductSupplier)

#Region "Business Methods"

        ''' <summary>
        ''' Is Nothing when the list has no parent or the parent is not a Product.
        ''' </summary>
        Friend ReadOnly Property RootParent As Product
            Get
                Return TryCast(Me.Parent, Product)
            End Get
        End Property

#End Region

#Region "Factory Methods"

        Protected Overrides Function AddNewCore() As Object
            Dim item = DataPortal.CreateChild(Of ProductSupplier)()
            Me.Add(item)
            ' Runs the new item's rules at once, so any broken rules show before the user edits
            ' it.
            item.CheckRules()
            Return item
        End Function

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' An id below 1, such as 0 for an unsaved product, gives an empty new list instead of a
        ''' database query.
        ''' </summary>
        Friend Shared Function GetList(parentId As Integer) As ProductSupplierList
            If parentId < 1 Then
                Return DataPortal.CreateChild(Of ProductSupplierList)()
            Else
                Return DataPortal.FetchChild(Of ProductSupplierList)(parentId)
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
                    ' Only the value is parameterised; the table and column names are fixed
                    ' constants formatted into the text.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId", "[ic].[ProductSupplier]", "ProductId")
                    cmd.Parameters.AddWithValue("@ProductId", ParentId)
                    Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ProductSupplier.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
            ' Expects the owning Product as the first argument and passes only its Id on; any
            ' other first argument makes DirectCast throw.
            MyBase.Child_Update(DirectCast(parameters(0), Product).Id)
        End Sub

#End Region

    End Class

End Namespace
