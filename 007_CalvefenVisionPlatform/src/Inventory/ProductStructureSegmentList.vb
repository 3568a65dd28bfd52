' Editable child list of ProductStructureSegment items owned by a ProductStructure. GetList either
' creates an empty list or fetches the stored segments for the parent id. AddNewCore lets data
' binding append new segments.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
<Serializable()>
Public NotInheritable Class ProductStructureSegmentList
    Inherits CalvefenBusinessListBase(Of ProductStructureSegmentList, ProductStructureSegment)

    Friend ReadOnly Property RootParent() As ProductStructure
        Get
            ' Returns Nothing when the parent is not a ProductStructure.
            Return TryCast(Parent, ProductStructure)
        End Get
    End Property

    ''' <summary>
    ''' Binding calls this to add a row; the new segment is added to the list and returned so the
    ''' caller can edit it.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim Segment As ProductStructureSegment = ProductStructureSegment.NewObject()
        Me.Add(Segment)
        Return Segment
    End Function


#Region "Factory Methods"

    Private Sub New()
    End Sub

    Friend Shared Function GetList(ByVal parentId As Integer) As ProductStructureSegmentList
        Dim result As ProductStructureSegmentList

        ' A parent id below 1, such as 0, cannot match stored rows, so an empty child list is
        ' created instead of running a query.
        If (parentId < 1) Then
            result = DataPortal.CreateChild(Of ProductStructureSegmentList)()
        Else
            result = DataPortal.FetchChild(Of ProductStructureSegmentList)(parentId)
        End If

        Return result
    End Function

#End Region
#Region "Data Access"

    Private Sub Child_Fetch(ByVal ParentId As Integer)


        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' No ORDER BY here, so items keep whatever order the database returns.
                    .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductStructureId",
                                                 "[ic].[ProductStructureSegment]",
                                                 "ProductStructureId")

                    .Parameters.AddWithValue("@ProductStructureId", ParentId)
                    Using dr As New ExtendedSafeDataReader(.ExecuteReader)
                        While dr.Read
                            Me.Add(ProductStructureSegment.GetObject(dr))
                        End While
                    End Using

                End With

            End Using

        End Using

    End Sub

#End Region

End Class
End Namespace
