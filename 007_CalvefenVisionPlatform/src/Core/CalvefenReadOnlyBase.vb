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

    ''' <summary>
    ''' Registers a property with the name of its database field and its display name. Where only
    ''' one name is given, it is also the display name.
    ''' </summary>
    Protected Shared Function RegisterCalvefenProperty(Of P)(propertyLambdaExpression As System.Linq.Expressions.Expression(Of Func(Of T, P)), Optional dbFieldName As String = Nothing, Optional friendlyName As String = Nothing) As Csla.PropertyInfo(Of P)
        Return RegisterProperty(Of P)(propertyLambdaExpression, If(friendlyName, dbFieldName))
    End Function

End Class
End Namespace
