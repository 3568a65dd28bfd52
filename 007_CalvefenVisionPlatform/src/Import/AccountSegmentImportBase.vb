' Turns previewed account segment import rows into SQL batches and reruns their rules before
' saving. GetScripts writes one transaction batch per savable row, calling the import procedure
' for new rows. For existing rows it writes a mapped update wrapped in reconciliation and change
' log calls, then adds a single cache refresh at the end. DoCheckRulesWithLocking revalidates the
' same savable rows in the update rule state.
Imports System.Text
Imports Calvefen.Vision.Platform.Validation

Namespace Import

    <Serializable()>
    Public Class AccountSegmentImportBase
        Inherits CalvefenImportBase(Of AccountSegmentImportList, AccountSegmentImport)

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Segment"
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Overrides Function GetScripts() As List(Of String)

            Dim scripts As List(Of String) = New List(Of String)()

            ' |COLUMNS| is a placeholder that each new row replaces with its mapped column values.
            Dim InsertScript As String = String.Format("EXEC {0} |COLUMNS| ", "[gl].[ImportSegment]")
            Dim changeLogUpdateScript As String = String.Format("EXEC {0} {1},{2},{3},{4},{5}", "[admin].[changeLogMassUpdate]", "gl", "Segment", "@Id", "@Id", "U")

            ' Reconciliation log validation runs before the update and the merge runs after it,
            ' both keyed by @Id against SegmentId.
            Dim recLogValidate As String = String.Format("EXEC {0} '{1}', '{2}', '{3}', @Id", "[core].[validateReconciliationLog]", "Vision453609U", "[gl].[Segment]", "SegmentId")
            Dim recLogMerge As String = String.Format("EXEC {0} '{1}', '{2}', '{3}', @Id", "[core].[mergeReconciliationLog]", "Vision453609U", "[gl].[Segment]", "SegmentId")
            Dim updateCacheScript As String = String.Format("EXEC {0} 'Segment'", "[core].[updateCache]")

            For Each t As AccountSegmentImport In Me._previewData

                ' Rows that are not savable produce no script but still trigger the UI callback
                ' below.
                If t.IsSavable Then
                    Dim reqScript As String
                    Dim reqScriptBuilder As StringBuilder = New StringBuilder()

                    reqScriptBuilder.AppendLine("BEGIN")

                    reqScriptBuilder.AppendLine("BEGIN TRAN")

                    ' @Id carries the row's id into the procedures. New rows get it from the id
                    ' assigned at create time.
                    reqScriptBuilder.AppendLine(String.Format("DECLARE @Id AS INTEGER = {0}", t.Id))

                    If t.IsNew Then
                        reqScript = InsertScript.Replace("|COLUMNS|", BuildInsertString(Mappings, t, "@CreatedBy", "@ApplicationKey"))
                        reqScriptBuilder.AppendLine(reqScript)
                    Else
                        reqScriptBuilder.AppendLine(String.Format("select @Id = {0}", t.Id))

                        reqScriptBuilder.AppendLine(recLogValidate)

                        reqScriptBuilder.AppendLine(BuildUpdateString(Me.Mappings.SelectedMappings, t, "[gl].[Segment]", "SegmentId", "@Id", "LastModifiedBy", "LastModifiedOn"))

                        reqScriptBuilder.AppendLine(recLogMerge)
                        reqScriptBuilder.AppendLine(changeLogUpdateScript)
                    End If
                    reqScriptBuilder.AppendLine("COMMIT TRAN")

                    reqScriptBuilder.AppendLine("END")

                    scripts.Add(reqScriptBuilder.ToString())
                End If

                ' Called once per previewed row, savable or not, so a caller can track progress.
                If Not UIUpdateMethod Is Nothing Then
                    UIUpdateMethod.Invoke()
                End If

            Next

            ' Added after the loop, so the list ends with exactly one cache refresh even when no
            ' row was savable.
            scripts.Add(updateCacheScript)

            Return scripts
        End Function

        Public Overrides Sub DoCheckRulesWithLocking()
            Dim data As AccountSegmentImportList = Me.GetPreviewData()
            ' Filters to savable rows and copies them to a list before rechecking their rules.
            For Each obj As AccountSegmentImport In (From c In data Where c.IsSavable).ToList()
                obj.CheckRules(ValidationRuleState.OnUpdate)
            Next
        End Sub

    End Class

End Namespace
