Namespace Core.Data.ValueObjects

    ''' <summary>
    ''' The attribute rules (Required, StringLength, PositiveRange) that a registered property carries.
    ''' </summary>
    Public Enum RuleFlags
        Required
        StringLength
        PositiveRange
    End Enum

End Namespace
