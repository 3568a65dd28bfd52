Namespace Export

    ''' <summary>
    ''' Values start at 1, so the default 0 of an unset variable matches neither option.
    ''' </summary>
    Public Enum ExportFileSaveOptions
        ''' <summary>
        ''' Do not change the filename, files will be overwriten
        ''' </summary>
        ''' <remarks></remarks>
        OverwriteIfExists = 1

        ''' <summary>
        ''' Add a datetime to the end of the filename
        ''' </summary>
        ''' <remarks></remarks>
        AppendDateTimeStamp = 2
    End Enum

End Namespace
