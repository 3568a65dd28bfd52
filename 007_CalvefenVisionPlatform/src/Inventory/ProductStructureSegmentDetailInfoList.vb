' Read-only list of segment detail views for one product structure, loaded as a child object
' through GetList. Child_Fetch queries the segment table for that product structure and turns each
' row into an item through ProductStructureSegmentDetailInfo.GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
<Serializable()>
Public NotInheritable Class ProductStructureSegmentDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of ProductStructureSegmentDetailInfoList, ProductStructureSegmentDetailInfo)

#Region "Factory Methods"

    Friend Shared Function GetList(ByVal ProductStructureId As Integer) As ProductStructureSegmentDetailInfoList
        Return DataPortal.FetchChild(Of ProductStructureSegmentDetailInfoList)(ProductStructureId)
    End Function

#End Region

#Region "Data Access"

    Private Sub Child_Fetch(ByVal ProductStructureId As Integer)

        ' The list has to be unlocked to accept Add, and change notifications are paused while
        ' rows load; both are restored after the reader is done.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' Only fixed table and column names are formatted into the SQL, and the id
                    ' travels as a parameter. Rows come back in ascending SortOrder, so list
                    ' position follows segment order.
                    .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductStructureId ORDER BY {2} ASC",
                                                 "[ic].[ProductStructureSegment]",
                                                 "ProductStructureId",
                                                 "SortOrder")
                    .Parameters.AddWithValue("@ProductStructureId", ProductStructureId)

                    Using dr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                        While dr.Read
                            ' Each GetObject call consumes the row just read.
                            Me.Add(ProductStructureSegmentDetailInfo.GetObject(dr))
                        End While
                    End Using
                End With
            End Using
        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
