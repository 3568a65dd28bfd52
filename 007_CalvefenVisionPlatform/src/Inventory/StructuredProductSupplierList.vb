' Holds the StructuredProductSupplier children of a StructuredProduct as a CSLA child list.
' GetList runs Child_Fetch, which selects every supplier row for a product id and builds one item
' per row through StructuredProductSupplier.GetObject. NewList creates an empty list, and
' AddNewCore adds blank items. Items reach their siblings and the owning product through this
' list's Parent and RootParent.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

#Region " Business Object "

    <Serializable()> _
    Public NotInheritable Class StructuredProductSupplierList
        Inherits Core.CalvefenBusinessListBase(Of StructuredProductSupplierList, StructuredProductSupplier)

#Region " Business Methods "

        ''' <summary>
        ''' This returns Nothing when the list's parent is not a StructuredProduct. Items use it in
        ''' CanWriteProperty to take write permission from the product.
        ''' </summary>
        Friend ReadOnly Property RootParent As StructuredProduct
            Get
                Return TryCast(Parent, StructuredProduct)
            End Get
        End Property

        ''' <summary>
        ''' The item is added before CheckRules because its rules find their siblings through
        ''' Parent. Checking before Add would skip the uniqueness tests and leave the priority at 0.
        ''' After Add, a list with priorities 1 and 2 gives the new item 3.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object

            Dim newSupplier = StructuredProductSupplier.NewObject
            Add(newSupplier)
            newSupplier.CheckRules()

            Return newSupplier

        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetList(structureProductId As Integer) As StructuredProductSupplierList
            Return DataPortal.FetchChild(Of StructuredProductSupplierList)(structureProductId)
        End Function

        Friend Shared Function NewList() As StructuredProductSupplierList
            Return DataPortal.CreateChild(Of StructuredProductSupplierList)()
        End Function

#End Region

#Region " Data Access Portal "

#Region " Constants "

        Protected Const _DB_NAME As String = "[ic].[StructuredProductSupplier]"
        Protected Const _COLUMN_NAME As String = "StructuredProductId"

#End Region

#Region " Data Access Calls "

        Private Sub Child_Create()

            MyBase.Child_Create()

        End Sub

        Private Sub Child_Fetch(ByVal structureProductId As Integer)

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Table and column names come from the constants, while the product id goes in
                    ' as a SQL parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructuredProductId", _DB_NAME, _COLUMN_NAME)
                    cmd.Parameters.AddWithValue("@StructuredProductId", structureProductId)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While edr.Read

                            ' Each row becomes one child item, added in the order the query
                            ' returns the rows.
                            Add(StructuredProductSupplier.GetObject(edr))

                        Loop

                    End Using

                End Using

            End Using

        End Sub

#End Region

#End Region

    End Class

#End Region

End Namespace
