Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace RENBEVIK
''' <summary>
''' Suppliers that can be picked for purchase transaction import. No rows can be removed through
''' this list.
''' </summary>
<Serializable()> _
Public NotInheritable Class SelectedSupplierList
    Inherits CalvefenBusinessListBase(Of SelectedSupplierList, SelectedSupplier)

    ''' <summary>
    '''     Method is overridded to preventing
    '''     removal of child objects directly from the collection.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)

        ' By throwing an exception, we are preventing
        ' removal of child objects directly from the collection.
        ' This means that children can only be deleted
        ' through a call to the self-deletion methods of 
        ' of a child object.
        Throw New InvalidOperationException("Cannot delete records")

    End Sub

    ''' <summary>
    ''' Returns Nothing unless a Defaults object owns this list directly. In that case every child's
    ''' Include becomes read-only.
    ''' </summary>
    Friend ReadOnly Property RootParent As Defaults
        Get
            Return TryCast(Parent, Defaults)
        End Get
    End Property

#Region " Factory Methods "

    Private Sub New()
        ' Require use of factory methods
    End Sub

    Friend Shared Function GetList(edr As ExtendedSafeDataReader) As SelectedSupplierList
        Return DataPortal.FetchChild(Of SelectedSupplierList)(edr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        ' Adds one child per reader row, in order. No rows gives an empty list.
        While edr.Read
            Me.Add(SelectedSupplier.GetObject(edr))
        End While

    End Sub

#End Region

End Class
End Namespace
