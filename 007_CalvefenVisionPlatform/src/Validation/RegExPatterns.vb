' Pattern choices for validating text; None is first, so it is the default 0.
Namespace Validation
    Public Enum RegExPatterns

        None
        Email
        URL
        AccountNumber

    End Enum
End Namespace
