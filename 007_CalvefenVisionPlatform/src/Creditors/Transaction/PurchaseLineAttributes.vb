Namespace Creditors.Transaction

    ''' <summary>
    ''' Marks the line property whose value decides the line's state (which fields apply to it).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class StateFieldAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Names the lookup list that offers a line property's values.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class LookupListAttribute
        Inherits Attribute

        Public ReadOnly Property ListName As String

        Public Sub New(listName As String)
            Me.ListName = listName
        End Sub

    End Class

    ''' <summary>
    ''' Marks a line property whose entry is checked by the line's validation rules as it is made.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class ValidationMethodAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Marks a line property that is chosen from a tree; Level is the tree level it binds to.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class TreeBoundAttribute
        Inherits Attribute

        Public ReadOnly Property Level As Integer

        Public Sub New(Optional level As Integer = 0)
            Me.Level = level
        End Sub

    End Class

    ''' <summary>
    ''' Names the account field a line property is shown as.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class AccountAttribute
        Inherits Attribute

        Public ReadOnly Property FieldName As String

        Public Sub New(fieldName As String)
            Me.FieldName = fieldName
        End Sub

    End Class

End Namespace
