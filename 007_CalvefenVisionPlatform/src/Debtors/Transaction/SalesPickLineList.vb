Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction

  ''' <summary>
  ''' Pick lines of a SalesPick. Inserting or removing a line marks every line after it dirty,
  ''' because their positions have shifted.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class SalesPickLineList
    Inherits CalvefenBusinessListBase(Of SalesPickLineList, SalesPickLine)

    ''' <summary>
    ''' Provides access to the root SalesPick object
    ''' </summary>
    Public ReadOnly Property RootParent As SalesPick
      Get
        ' Nothing when the list has no parent or the parent is not a SalesPick.
        Return TryCast(Me.Parent, SalesPick)
      End Get
    End Property

    ''' <summary>
    ''' Processes additional logic when removing a SalesPickLine from the collection
    ''' </summary>
    Protected Overrides Sub RemoveItem(index As Integer)
      ' Remove our related material
      If RootParent IsNot Nothing Then RootParent.Materials.ClearMaterials(Items(index).Id)

      ' The item's materials are cleared first, because Items(index) no longer refers to it after
      ' removal.
      MyBase.RemoveItem(index)

      ' Mark the following lines as dirty
      For i As Integer = index To Count - 1
        ' After removal the lines from index on have moved up one place. They are marked dirty so
        ' they are saved again.
        If Not Me(i).IsDirty Then
          DirectCast(Me(i), ITransactionLine).MarkAsDirty()
        End If
      Next
    End Sub

    ''' <summary>
    ''' Occurs just before an item is inserted into the list
    ''' </summary>
    Protected Overrides Sub InsertItem(index As Integer, item As SalesPickLine)
      ' Call the base
      MyBase.InsertItem(index, item)

      ' Skipped while loading, because the create and fetch handlers turn change events off.
      ' Loaded lines therefore stay as fetched.
      If RaiseListChangedEvents Then
        ' Mark the following lines as dirty
        For i As Integer = index To Count - 1
          If Not Me(i).IsDirty Then
            DirectCast(Me(i), ITransactionLine).MarkAsDirty()
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Re-runs the rules of every line. ToList works on a snapshot of the list.
    ''' </summary>
    Friend Sub CheckRules()
      ToList.ForEach(Sub(obj)
                       obj.CheckRules()
                     End Sub)
    End Sub

#Region " Factory Methods "

    Private Sub New()
      ' Force use of Factory Methods
    End Sub

    ''' <summary>
    ''' Factory method. Creates a new <see cref="SalesPickLineList"/> collection.
    ''' </summary>
    ''' <returns>A reference to the created <see cref="SalesPickLineList"/> collection.</returns>
    Friend Shared Function NewList(ByVal edr As Core.Data.ExtendedSafeDataReader) As SalesPickLineList
      ' Each reader row becomes a new line through NewObject, unlike GetList, which fetches
      ' existing lines.
      Return DataPortal.CreateChild(Of SalesPickLineList)(edr)
    End Function

    ''' <summary>
    ''' Factory method. Retrieves an existing <see cref="SalesPickLineList"/> collection.
    ''' </summary>
    ''' <returns>A reference to the fetched <see cref="SalesPickLineList"/> collection.</returns>
    Friend Shared Function GetList(ByVal edr As Core.Data.ExtendedSafeDataReader) As SalesPickLineList
      Return DataPortal.FetchChild(Of SalesPickLineList)(edr)
    End Function

   Private Overloads Sub Child_Create(ByVal edr As Core.Data.ExtendedSafeDataReader)
      ' Events stay off during the bulk add. This also bypasses the dirty-marking in InsertItem.
      ' An empty reader leaves an empty list.
      RaiseListChangedEvents = False
      While edr.Read
        Add(SalesPickLine.NewObject(edr))
      End While
      RaiseListChangedEvents = True

      ' Ensure we can resolve
      MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Data Portal hook method used to fetch all child <see cref="SalesPickLine"/> objects
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
      RaiseListChangedEvents = False
      While edr.Read
        Add(SalesPickLine.GetObject(edr))
      End While
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class
End Namespace
