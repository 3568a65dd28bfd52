Namespace Core
''' <summary>
''' Read-only base class. Every derived type must expose an integer Id through IHasId.
''' </summary>
<Serializable()>
Public MustInherit Class CalvefenReadOnlyBase(Of T As CalvefenReadOnlyBase(Of T))
    Inherits Csla.ReadOnlyBase(Of T)
    Implements IHasId

    Public MustOverride ReadOnly Property Id As Integer Implements IHasId.Id

    Protected Sub New()
        MyBase.New()

    End Sub

End Class
End Namespace
