' Builds the SQL scripts that apply previewed fixed asset import rows to the database. Each valid
' row in the preview data gets its own BEGIN/BEGIN TRAN … COMMIT TRAN block. For a new row, the
' block runs the import procedure, which returns the key in @Id. For an existing row, the block
' sets @Id from the row, validates the reconciliation log, updates the mapped columns, merges the
' reconciliation log and records a change log entry. A single cache refresh script follows all row
' scripts. UIUpdateMethod is invoked once per row here and in DoCheckRulesWithLocking, so the
' caller can report progress.
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Reconciliations
Imports Csla

Namespace Import

    Public Class FixedAssetImportBase

        Inherits CalvefenImportBase(Of FixedAssetImportList, FixedAssetImport)

#Region " Methods "

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "FixedAsset"
            End Get
        End Property

        Public Overrides Function GetScripts() As List(Of String)
            Dim scripts = New List(Of String)

            ' These base strings refer to @Id only as a SQL variable, so each is built once and
            ' reused in every row's block, where @Id is declared.
            Dim changeLogMassUpdateBase = $"EXEC {AdminSchema.ChangeLogMassUpdateProcedure} {ChangeLogModuleTypes.FixedAssets}, FixedAsset, @Id, @Id, {UpdateAction.U}"
            ' |COLUMNS| is a marker replaced per row with the insert column list, and @Id receives
            ' the new key as an OUTPUT parameter so the later statements in the block can use it.
            Dim createSQLBase As String = $"EXEC {FixedAssetSchema.FixedAssetImportProcedure} @FixedAssetId = @Id OUTPUT, |COLUMNS| "
            Dim reconciliationSQLValidate = $"EXEC {CoreSchema.validateReconciliationLogProcedure} '{ReconciliationTypes.Vision453609U}', 
																										'{FixedAssetSchema.FixedAsset}', '{FixedAssetSchema.Id}', @Id"
            Dim reconciliationSQLMerge = $"EXEC {CoreSchema.mergeReconciliationLogProcedure} '{ReconciliationTypes.Vision453609U}',
																										 '{FixedAssetSchema.FixedAsset}', '{FixedAssetSchema.Id}', @Id"
            Dim updateCacheSQL = $"EXEC {AdminSchema.UpdateCacheProcedure} '{CacheTypes.FixedAsset}'"

            ' A row that is not valid adds no script but still triggers a UI update, so progress
            ' counts every preview row.
            For Each impor As FixedAssetImport In _previewData
                If impor.IsValid Then
                    Dim sql As String
                    Dim script As New StringBuilder
                    script.AppendLine("BEGIN")
                    script.AppendLine("BEGIN TRAN")
                    script.AppendLine("DECLARE @Id AS INTEGER")

                    If impor.IsNew Then
                        sql = createSQLBase.Replace("|COLUMNS|", BuildInsertString(Mappings, impor, "@CreatedBy", "@ApplicationKey"))
                        script.AppendLine(sql)
                        script.AppendLine(BuildExtendedPropertyUpdate(Mappings, impor))
                    Else
                        ' Setting @Id from the loaded Id lets the shared reconciliation and change
                        ' log statements target the same record as the update.
                        script.AppendLine($"select @Id = {impor.Id}")
                        ' The reconciliation log is validated before the update and merged only
                        ' after the column and extended property changes.
                        script.AppendLine(reconciliationSQLValidate)
                        script.AppendLine(BuildUpdateString(Mappings.SelectedMappings, impor, FixedAssetSchema.FixedAsset, FixedAssetSchema.Id, impor.Id.ToString, "LastModifiedBy", "LastModifiedOn"))
                        script.AppendLine(BuildExtendedPropertyUpdate(Mappings, impor))
                        script.AppendLine(reconciliationSQLMerge)
                        script.AppendLine(changeLogMassUpdateBase)
                    End If


                    script.AppendLine("COMMIT TRAN")
                    script.AppendLine("END")

                    scripts.Add(script.ToString)
                End If

                Me.UIUpdateMethod?.Invoke()
            Next
            ' The cache refresh is added last and exactly once, even when no row is valid, so the
            ' returned list always holds at least one script.
            scripts.Add(updateCacheSQL)
            Return scripts
        End Function

        Public Overrides Sub DoCheckRulesWithLocking()
            ' ToList takes a snapshot of the savable rows before any rules are re-checked.
            For Each importItem In GetPreviewData().Where(Function(obj) obj.IsSavable).ToList
                Me.UIUpdateMethod?.Invoke()
                importItem.CheckRules(Validation.ValidationRuleState.OnUpdate) ' To downgrade warnings to messages of basically valid data and to enable checking the visual indicator only
            Next
        End Sub

#End Region

    End Class

End Namespace
