' Holds the editable store map rows under a Defaults parent. GetList hands an open reader to the
' data portal, whose Child_Fetch adds one StoreMap per remaining row. New items come from
' StoreMap.NewObject, and removal refuses the admin row.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace RENBEVIK

  <Serializable()> _
  Public NotInheritable Class StoreMapList
    Inherits Core.CalvefenBusinessListBase(Of StoreMapList, StoreMap)

#Region " Framework overrides "

    ''' <summary>
    ''' Returns a reference to the Defaults item.
    ''' </summary>
    Friend Shadows ReadOnly Property RootParent() As Defaults
      Get
        Return TryCast(Me.Parent, Defaults)
      End Get
    End Property

    Protected Overrides Function AddNewCore() As Object
      Dim Item As StoreMap = StoreMap.NewObject
      Me.Add(Item)
      Return Item
    End Function

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
      ' The count check lets an out-of-range index pass to the base call, which raises its own
      ' error; only an in-range admin row raises this InvalidOperationException.
      If Me.Count > index AndAlso Me.Item(index).IsAdmin Then
        Throw New InvalidOperationException("Cannot delete the admin record")
      End If
      MyBase.RemoveItem(index)
    End Sub

#End Region

#Region " Shared "

    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As StoreMapList
      Return DataPortal.FetchChild(Of StoreMapList)(edr)
    End Function

#End Region

#Region " Data Access "

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      ' Reads every remaining row of the reader, so it must not hold rows that belong to anything
      ' else.
      While edr.Read()
        Me.Add(StoreMap.GetObject(edr))
      End While

    End Sub


#End Region

#Region " Private Methods "

    Private Sub New()
      ' Require use of factory method.
    End Sub


#End Region


  End Class

End Namespace
