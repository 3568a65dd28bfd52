' Import file formats; values start at 1, so the default 0 names none.
Namespace Import

    Public Enum ImportType
        CommaSeparatedValue = 1
        MicrosoftExcel2003 = 2
        MicrosoftExcel2007 = 3
    End Enum

End Namespace
