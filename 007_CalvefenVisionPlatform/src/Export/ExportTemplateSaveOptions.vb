Namespace Export

    ''' <summary>
    ''' Numbered from 1, so an unassigned value of 0 matches none of the three choices and cannot be
    ''' mistaken for DoNotSave.
    ''' </summary>
    Public Enum ExportTemplateSaveOptions
        ''' <summary>
        ''' Do not save the current export and field information to a new template
        ''' </summary>
        ''' <remarks></remarks>
        DoNotSave = 1

        ''' <summary>
        ''' Save the current export and field information to the current template
        ''' </summary>
        ''' <remarks></remarks>
        Save = 2

        ''' <summary>
        ''' Save the current export and field information to a new template
        ''' </summary>
        ''' <remarks></remarks>
        SaveAsNewTemplate = 3
    End Enum

End Namespace
