' Produces the SQL that saves imported projects. Each savable ProjectImport in the preview data
' becomes one batch, run in its own transaction, that declares @Id from the row's Id. New rows go
' through the import procedure. Existing rows update the project table and extended properties,
' with reconciliation log calls around the update and a change log entry at the end. A final
' script refreshes the project cache, and DoCheckRulesWithLocking reruns the savable rows' rules
' in the OnUpdate state.
Imports Calvefen.Vision.Platform.Validation
Imports System.Text
Imports Csla

Namespace Import

    <Serializable()>
    Public Class ProjectImportBase
        Inherits CalvefenImportBase(Of ProjectImportList, ProjectImport)

#Region "Fields"

        Private Shared Property SegmentMask As String

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Project"
            End Get
        End Property

#End Region

#Region "Base Commands Overrides"

        Public Overrides Function GetScripts() As List(Of String)

            Dim scripts As New List(Of String)
            ' |COLUMNS| is replaced per row with the mapped values. @Id is passed as OUTPUT so the
            ' procedure can set it.
            Dim importSproc = String.Format("EXEC {0} @ProjectId = @Id OUTPUT, |COLUMNS| ", "[gl].[ImportProject]")
            ' The validate and merge reconciliation log calls take the same three arguments and
            ' surround the update statements.
            Dim validateReconLogCMD = String.Format("EXEC {0} '{1}', '{2}', '{3}', @Id", "[core].[validateReconciliationLog]", "Vision453609U", "[gl].[Project]", "ProjectId")
            Dim changeLogCMD = String.Format("EXEC {0} {1},{2},{3},{4},{5}", "[admin].[changeLogMassUpdate]", "gl", "Project", "@Id", "@Id", "U")
            Dim mergeReconLogCMD = String.Format("EXEC {0} '{1}', '{2}', '{3}', @Id", "[core].[mergeReconciliationLog]", "Vision453609U", "[gl].[Project]", "ProjectId")
            Dim updateCMD = String.Format("UPDATE {0} SET |COLUMNS| WHERE {1} = ", "[gl].[Project]", "ProjectId")
            Dim updateCacheSproc = String.Format("EXEC {0} 'Project'", "[core].[updateCache]")

            For Each projItem As ProjectImport In _previewData
                ' A row that is not savable produces no script but still triggers the UI callback
                ' below.
                If projItem.IsSavable Then
                    Dim sql As New StringBuilder
                    sql.AppendLine("BEGIN")
                    sql.AppendLine("BEGIN TRAN")
                    ' For new rows this is the id from GetNextId, which the insert procedure
                    ' receives as its OUTPUT parameter.
                    sql.AppendLine(String.Format("DECLARE @Id AS INTEGER = {0}", projItem.Id))
                    If projItem.IsNew Then
                        Dim insertCMD As String = importSproc.Replace("|COLUMNS|", BuildInsertString(Mappings, projItem, "@CreatedBy", "@ApplicationKey"))
                        sql.AppendLine(insertCMD)
                    Else
                        ' An existing row runs, in order: log validation, an update of the
                        ' selected mapped columns, extended property changes, the log merge, and
                        ' the change log entry, all in one transaction.
                        sql.AppendLine(validateReconLogCMD)
                        sql.AppendLine(BuildUpdateString(Mappings.SelectedMappings, projItem, "[gl].[Project]", "ProjectId", "@Id", "LastModifiedBy", "LastModifiedOn"))
                        sql.AppendLine(BuildExtendedPropertyUpdate(Mappings, projItem))
                        sql.AppendLine(mergeReconLogCMD)
                        sql.AppendLine(changeLogCMD)
                    End If
                    sql.AppendLine("COMMIT TRAN")
                    sql.AppendLine("END")

                    scripts.Add(sql.ToString())
                End If
                ' The callback runs once per preview row, whether or not that row is saved.
                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If
            Next

            'save cache entries
            scripts.Add(updateCacheSproc)

            Return scripts

        End Function

        Public Overrides Sub DoCheckRulesWithLocking()
            ' Savable rows are collected into a list first and then checked in the OnUpdate state.
            ' That state is required by the ProjectImport rules that write into the list's project
            ' tree.
            Dim projects As List(Of ProjectImport) = Me.GetPreviewData.Where(Function(obj) obj.IsSavable).ToList
            For Each obj As ProjectImport In projects
                obj.CheckRules(ValidationRuleState.OnUpdate)
            Next
        End Sub

#End Region


    End Class

End Namespace
