Namespace Reporting

    ''' <summary>
    ''' Marks a report parameter property whose value takes part when two parameter sets are
    ''' compared.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
    Public Class PropertyComparerAttribute
        Inherits Attribute

    End Class

End Namespace
