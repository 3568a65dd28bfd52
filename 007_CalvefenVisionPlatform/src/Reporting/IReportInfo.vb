Option Strict On
Option Explicit On


Namespace Reporting

    ''' <summary>
    ''' Read-only description of one report for listing and launching it; nothing here runs the
    ''' report.
    ''' </summary>
    Public Interface IReportInfo

        ReadOnly Property ReportName() As String

        ''' <summary>
        ''' Gets a unique key that can be used for dictionary and array indexes. this is generally the report name without spaces.
        ''' </summary>
        ReadOnly Property Key As String

        ''' <summary>
        ''' Get the string name for the report group. If the custom group is not defined then this should return the string value of GroupEnum.
        ''' </summary>
        ReadOnly Property GroupName As String

        ''' <summary>
        ''' The report group enumeration if available. This should be a default Report Group enumerated value. If this is not available it should be set to nothing.
        ''' </summary>
        ReadOnly Property GroupEnum As Core.Enumerations.ReportGroup?

        ''' <summary>
        ''' Based on the current user type whether the report can be viewed. 
        ''' </summary>
        ReadOnly Property CanView() As Boolean

        ReadOnly Property ToolTipText() As String

        ''' <summary>
        ''' Returns a Type, not an instance, so the dialogue can be created later, for example
        ''' through reflection.
        ''' </summary>
        ReadOnly Property ReportDialogueType() As Type

        ''' <summary>
        ''' Typed as the ReportIcon enumeration rather than a plain integer index.
        ''' </summary>
        ReadOnly Property ImageIndex() As Core.Enumerations.ReportIcon

        ''' <summary>
        ''' The type of platform report class. Some reports will use reporting classes without a reporting dialogue.
        ''' </summary>
        ReadOnly Property ReportPlatformType() As Type

        ''' <summary>
        ''' The optional type for the object that defines the parameters for the report. 
        ''' </summary>
        ReadOnly Property ReportObjectType() As Type

    End Interface

End Namespace
