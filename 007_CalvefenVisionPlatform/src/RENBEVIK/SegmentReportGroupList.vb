Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace RENBEVIK
''' <summary>
''' Segments shown for report grouping. Rows can be edited but never added or removed through this
''' list.
''' </summary>
<Serializable()> _
Public NotInheritable Class SegmentReportGroupList
    Inherits CalvefenBusinessListBase(Of SegmentReportGroupList, SegmentReportGroup)

    Protected Overrides Sub RemoveItem(ByVal index As Integer)

        ' By throwing an exception, we are preventing
        ' removal of child objects directly from the collection.
        ' This means that children can only be deleted
        ' through a call to the self-deletion methods of 
        ' of a child object.
        Throw New InvalidOperationException("Cannot delete records")

    End Sub

#Region " Factory Methods "

    Private Sub New()
        ' Require use of factory methods
    End Sub

    Friend Shared Function GetList(edr As ExtendedSafeDataReader) As SegmentReportGroupList
        Return DataPortal.FetchChild(Of SegmentReportGroupList)(edr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        ' Adds one child per row, in reader order, until the reader is exhausted. An empty reader
        ' gives an empty list.
        While edr.Read
            Me.Add(SegmentReportGroup.GetObject(edr))
        End While

    End Sub

#End Region

End Class

End Namespace
