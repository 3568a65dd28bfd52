' Generates the SQL used to import job rows. GetScripts turns each savable preview row into one
' self-contained transaction: it inserts new jobs through a stored procedure, and it updates
' existing jobs between reconciliation-log validate and merge calls followed by a change-log call.
' It then appends a single cache refresh. DoCheckRulesWithLocking re-runs the update rules over
' the savable preview rows. Both methods call UIUpdateMethod once per row visited when it is set,
' so a caller can report progress.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports System.Attribute
Imports System.ComponentModel.DataAnnotations
Imports System.Text

Namespace Import
    <Serializable>
    Public Class JobImportBase
        Inherits CalvefenImportBase(Of JobImportList, JobImport)

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Job"
            End Get
        End Property

        Public Overrides Function GetScripts() As List(Of String)

            Dim Scripts As New List(Of String)
            ' Formats to EXEC [admin].[changeLogMassUpdate] jc,Job,@Id,@Id,U, passing the batch's
            ' @Id as both arguments.
            Dim UpdateChangeLogTemplate = String.Format("EXEC {0} {1},{2},{3},{4},{5}", "[admin].[changeLogMassUpdate]",
                                                                                    "jc",
                                                                                    "Job",
                                                                                    "@Id",
                                                                                    "@Id",
                                                                                    "U")
            ' |COLUMNS| survives String.Format because it has no braces, and it is replaced for
            ' each row; @Id receives the new job's key through OUTPUT.
            Dim InsertTemplate = String.Format("EXEC {0} @JobId = @Id OUTPUT, |COLUMNS| ", "[jc].[importJob]")
            ' @Id is literal text rather than a format slot, so the call reads the @Id variable
            ' declared in each row's batch.
            Dim validateTemplate = "EXEC {0} '{1}', '{2}', '{3}', @Id"
            Dim validateScript = String.Format(validateTemplate, "[core].[validateReconciliationLog]", "Vision453609U", "[jc].[Job]", "JobId")

            Dim mergeTemplate = "EXEC {0} '{1}', '{2}', '{3}', @Id"
            Dim mergeScript = String.Format(mergeTemplate, "[core].[mergeReconciliationLog]", "Vision453609U", "[jc].[Job]", "JobId")

            Dim UpdateCache As String = String.Format("EXEC {0} 'Job'", "[core].[updateCache]")

            For Each item In _previewData
                If item.IsSavable Then


                    ' Each script declares its own @Id, so it has to run as one batch on its own;
                    ' the statements for a row sit inside one transaction.
                    Dim script As New StringBuilder()
                    script.AppendLine("BEGIN")
                    script.AppendLine("BEGIN TRAN")
                    script.AppendLine("DECLARE @Id AS INTEGER")
                    If item.IsNew Then
                        Dim itemScript As String
                        itemScript = InsertTemplate.Replace("|COLUMNS|", BuildInsertString(Mappings, item, "@CreatedBy", "@ApplicationKey"))
                        script.AppendLine(itemScript)

                        script.AppendLine(BuildExtendedPropertyUpdate(Mappings, item))

                    Else

                        ' Existing rows take @Id from the stored job id, so Id 42 gives select @Id
                        ' = 42, and the validate, update, merge and change-log calls all target
                        ' that job.
                        script.AppendLine(String.Format("select @Id = {0}", item.Id))

                        ' Runs in this order: validate, then the update and extended properties,
                        ' then the merge, then the change log.
                        script.AppendLine(validateScript)

                        script.AppendLine(BuildUpdateString(Mappings.SelectedMappings, item, "[jc].[Job]", "JobId", "@Id", "LastModifiedBy", "LastModifiedOn"))

                        script.AppendLine(BuildExtendedPropertyUpdate(Mappings, item))

                        script.AppendLine(mergeScript)

                        script.AppendLine(UpdateChangeLogTemplate)

                    End If
                    script.AppendLine("COMMIT TRAN")
                    script.AppendLine("END")
                    Scripts.Add(script.ToString)

                End If
                ' Called for every preview row, savable or not, so progress counts all rows.
                If Not UIUpdateMethod Is Nothing Then
                    UIUpdateMethod.Invoke()
                End If
            Next
            ' Added once after all row scripts, so the cache refresh is the last script even when
            ' no row is savable.
            Scripts.Add(UpdateCache)
            Return Scripts

        End Function

        Public Overrides Sub DoCheckRulesWithLocking()

            Dim localData As JobImportList = GetPreviewData()

            ' ToList fixes the set of savable rows before any rule runs, so rules that change
            ' IsSavable do not change which rows are visited. Every row, new or existing, is
            ' checked under OnUpdate.
            For Each row As JobImport In (From obj In localData Where obj.IsSavable).ToList
                If Not UIUpdateMethod Is Nothing Then
                    UIUpdateMethod.Invoke()
                End If
                row.CheckRules(Validation.ValidationRuleState.OnUpdate)
            Next
        End Sub


    End Class

End Namespace
