' Holds account mappings as a child list that is loaded from a data reader, and blocks removal of
' entries. GetList goes through the CSLA data portal's child fetch, which calls Child_Fetch to add
' one item per row.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace RENBEVIK

  <Serializable()> _
  Public NotInheritable Class AccountMapList
    Inherits CalvefenBusinessListBase(Of AccountMapList, AccountMap)

    Friend ReadOnly Property RootParent() As Defaults
      Get
        ' Gives Nothing when there is no parent or the parent is not a Defaults object.
        Return TryCast(Me.Parent, Defaults)
      End Get
    End Property

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
      Throw New InvalidOperationException("Cannot delete records")
    End Sub

    Private Sub New()
      'Requires use of factory methods
    End Sub

    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As AccountMapList
      Return DataPortal.FetchChild(Of AccountMapList)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      ' Reads every remaining row of the passed-in reader, so the caller finds it at its end
      ' afterward.
      While edr.Read
        Me.Add(AccountMap.GetObject(edr))
      End While

    End Sub


  End Class

End Namespace
