' Names a view whose ten columns each stand for one fixed asset default setting. The Defaults
' table, by contrast, holds settings as OptionKey and OptionValue pairs.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class VIEWS
            Public Class DEFAULTS_EXPANDED
                Public Const VIEW_NAME As String = "[fa].[DefaultsExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' Settings come in level and force pairs for project and analysis code, once
                    ''' plainly and again with a Journal prefix.
                    ''' </summary>
                    Public Const PROJECT_LEVEL As String = "ProjectLevel"
                    Public Const FORCE_PROJECT As String = "ForceProject"
                    Public Const ANALYSIS_CODE_LEVEL As String = "AnalysisCodeLevel"
                    Public Const FORCE_ANALYSIS_CODE As String = "ForceAnalysisCode"
                    Public Const JOURNAL_PROJECT_LEVEL As String = "JournalProjectLevel"
                    Public Const FORCE_JOURNAL_PROJECT As String = "ForceJournalProject"
                    Public Const JOURNAL_ANALYSIS_CODE_LEVEL As String = "JournalAnalysisCodeLevel"
                    Public Const FORCE_JOURNAL_ANALYSIS_CODE As String = "ForceJournalAnalysisCode"
                    ''' <summary>
                    ''' ShowAutoPostingScreen and RetrieveDate are single columns with no force
                    ''' partner.
                    ''' </summary>
                    Public Const SHOW_AUTO_POSTING_SCREEN As String = "ShowAutoPostingScreen"
                    Public Const RETRIEVE_DATE As String = "RetrieveDate"
                End Class
            End Class
        End Class
    End Class
End Namespace
