' Lists the places where a product is used as a read-only child list, one item per row of a stored
' procedure. GetList sends the product id through the data portal to Child_Fetch, which opens the
' list, adds each row's item and locks it again.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class ComponentWhereUsedInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of ComponentWhereUsedInfoList, ComponentWhereUsedInfo)

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Shared Methods "

        Friend Shared Function GetList(ByVal productId As Integer) As ComponentWhereUsedInfoList
            Return DataPortal.FetchChild(Of ComponentWhereUsedInfoList)(productId)
        End Function

#End Region

#Region " Child Data Access "

        Private Overloads Sub Child_Fetch(ByVal productId As Integer)
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cnn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cnn.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[ic].[getAssemblyWhereUsedList]"
                        .Parameters.AddWithValue("@ProductId", productId)
                        ' Rows are added in the procedure's order; no rows leave the list empty.
                        ' The Using blocks dispose the reader, the command and the connection
                        ' manager.
                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                            While (edr.Read())
                                Me.Add(ComponentWhereUsedInfo.GetObject(edr))
                            End While
                        End Using
                    End With
                End Using
            End Using
            ' Locking is restored only after the reader has closed, so callers receive the list
            ' complete and read-only.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
