Namespace JobCosting.Resources

    ''' <summary>
    ''' Display attributes for registered properties: the description (a resource key such as
    ''' "Rates-Fixed") and the position among the displayed fields.
    ''' </summary>
    Public NotInheritable Class Resource

        <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
        Public NotInheritable Class DescriptionAttribute
            Inherits System.ComponentModel.DescriptionAttribute

            Public Sub New(ByVal description As String)
                MyBase.New(description)
            End Sub

        End Class

        <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
        Public NotInheritable Class SortOrderAttribute
            Inherits Attribute

            Public ReadOnly Property Order As Integer

            Public Sub New(ByVal order As Integer)
                Me.Order = order
            End Sub

        End Class

    End Class

End Namespace
