' Loads a read-only list of structure records from the platform database, either all of them or
' only those linked to one product. Both factory methods run a CSLA child fetch, which calls
' Child_Fetch with a product id. An id of 0 means no filter. The fetch unlocks the list, fills it
' row by row and locks it again.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Inventory
<Serializable()> _
Public NotInheritable Class StructureDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of StructureDetailInfoList, StructureDetailInfo)
#Region "Constructors"
    Public Sub New()
    End Sub

#End Region

#Region "Factory methods"
    Friend Shared Function GetList(ProductId As Integer) As StructureDetailInfoList
        Return DataPortal.FetchChild(Of StructureDetailInfoList)(ProductId)
    End Function


    Friend Shared Function GetList() As StructureDetailInfoList
        ' Passing 0 makes Child_Fetch skip the WHERE clause, so every structure row is returned.
        Return DataPortal.FetchChild(Of StructureDetailInfoList)(0)
    End Function

#End Region
#Region " Data Access "

    ''' <summary>
    ''' Loads a <see cref="StructureDetailInfoList" /> collection.
    ''' </summary>
    Private Shadows Sub Child_Fetch(ProductId As Integer)
        ' Add needs a writable list, and pausing change events stops one event per row; both are
        ' restored after loading.
        Me.IsReadOnly = False
        RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = ctx.Connection.CreateCommand()
                With command
                    .CommandType = System.Data.CommandType.Text
                    .CommandText = String.Format("SELECT * FROM {0}", "[ic].[Structure]")
                    If ProductId <> 0 Then
                        ' For ProductId 5, only structures that the link table pairs with product
                        ' 5 are returned.
                        .CommandText &= String.Format(" WHERE {0} IN (SELECT {0} FROM {1} WHERE {2} = @ProductId)", "StructureId", "[ic].[ProductStructuredStockStructure]", "ProductId")
                        .Parameters.AddWithValue("@ProductId", ProductId)
                    End If

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(.ExecuteReader)
                        While dr.Read
                            ' Each reader row becomes one child item, in query order.
                            Me.Add(Inventory.StructureDetailInfo.GetObject(dr))
                        End While
                    End Using
                End With
            End Using
        End Using
        Me.IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region
End Class
End Namespace
