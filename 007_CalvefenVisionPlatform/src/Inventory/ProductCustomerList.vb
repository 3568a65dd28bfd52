' Holds the editable ProductCustomer children of one Product, loading them by product Id and
' saving them with that Id. RootParent gives the children's validation rules access to the owning
' product.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Validation

Namespace Inventory
''' <summary>
''' Represents a Products Customers information
''' </summary>
<Serializable()> _
Public Class ProductCustomerList
    Inherits CalvefenBusinessListBase(Of ProductCustomerList, ProductCustomer)

#Region "Business Methods"

    ''' <summary>
    ''' Returns Nothing when the list's parent is not a Product; child rules then skip their
    ''' product-based checks.
    ''' </summary>
    Friend ReadOnly Property RootParent() As Product
        Get
            Return TryCast(Me.Parent, Product)
        End Get

    End Property

    ''' <summary>
    ''' The new child is added before CheckRules, so its Parent is already set when rules such as
    ''' the duplicate check look up the list and the product.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim obj As ProductCustomer = Csla.DataPortal.CreateChild(Of ProductCustomer)()
        Me.Add(obj)
        obj.CheckRules()
        Return obj
    End Function

#End Region

#Region "Constructor"

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region "Data Provision"

    Friend Shared Function GetList(parentId As Integer) As ProductCustomerList
        ' An Id below 1 means the product has not been stored yet, so an empty new list is made
        ' instead of running a query.
        If parentId < 1 Then
            Return DataPortal.CreateChild(Of ProductCustomerList)()
        Else
            Return DataPortal.FetchChild(Of ProductCustomerList)(parentId)
        End If
    End Function

    Private Sub Child_Create()
        MyBase.Child_Create()

    End Sub

    Private Sub Child_Fetch(ParentId As Integer)

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            With cm.Connection.CreateCommand

                .CommandType = CommandType.Text
                .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductID", "[ic].[ProductCustomer]", "ProductId")
                .Parameters.AddWithValue("@ProductID", ParentId)
                Using dr As New ExtendedSafeDataReader(.ExecuteReader)
                    While dr.Read
                        Me.Add(ProductCustomer.GetObject(dr))
                    End While
                End Using

            End With
        End Using

    End Sub

    ''' <summary>
    ''' Expects the owning Product as the first argument and passes only its Id on to the base
    ''' update, matching the Integer parent Id that ProductCustomer's save methods take.
    ''' </summary>
    Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
        MyBase.Child_Update(CType(parameters(0), Product).Id)
    End Sub

#End Region

End Class
End Namespace
