' Export file formats; values start at 1, so the default 0 names none.
Namespace Export

    Public Enum ExportType
        CommaSeparatedValue = 1
        MicrosoftExcel2003 = 2
        MicrosoftExcel2007 = 3
    End Enum

End Namespace
