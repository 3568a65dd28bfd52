Namespace Debtors.Transaction

    ''' <summary>
    ''' Marks a line property whose changes do not count as an edit of the document.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class AlwaysCleanAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' The position of a line property among the displayed columns.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class DisplayOrderAttribute
        Inherits Attribute

        Public ReadOnly Property Order As Integer

        Public Sub New(order As Integer)
            Me.Order = order
        End Sub

    End Class

    ''' <summary>
    ''' Marks a line property that is edited through its own context action rather than in the grid.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class ContextMethodAttribute
        Inherits Attribute
    End Class

End Namespace
