' Editable list base whose clone-as-new step empties the list, including items already marked
' deleted, whenever the child type does not itself implement ICloneAsNew.
Namespace Core
<Serializable()>
Public Class CalvefenBusinessListBase(Of T As CalvefenBusinessListBase(Of T, C), C As Csla.Core.IEditableBusinessObject)
    Inherits Csla.BusinessListBase(Of T, C)
    Implements ICloneAsNew

    Public Sub New()
        MyBase.New()

    End Sub

    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        If Not GetType(ICloneAsNew).IsAssignableFrom(GetType(C)) Then
            Me.Clear()
            Me.DeletedList.Clear()
        End If
    End Sub

    Friend Sub AddAsync(Item As C)
        ' Locks on the list itself, so concurrent callers add one item at a time.
        SyncLock Me
            Me.Add(Item)
        End SyncLock
    End Sub
End Class
End Namespace
