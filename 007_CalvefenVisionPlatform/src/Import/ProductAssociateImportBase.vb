' Turns the previewed product-associate rows into SQL batch scripts, and re-runs their validation
' on demand. GetScripts emits one transaction block for each savable row. It then appends a single
' cache-refresh call, so the product cache is refreshed once after all row scripts.
' DoCheckRulesWithLocking applies the update-state rules to the same preview data. When
' UIUpdateMethod is set, both loops call it once per row, savable or not, so a caller can track
' progress.
Imports Calvefen.Vision.Platform.Validation
Imports System.Text

Namespace Import
    <Serializable> Public Class ProductAssociateImportBase
        Inherits CalvefenImportBase(Of ProductAssociateImportList, ProductAssociateImport)

        Public Overrides ReadOnly Property CanAccessView As Boolean
            Get
                Return Security.Principal.CurrentPrincipal().CanAccessObject(GetType(ProductImportBase).FullName)
            End Get
        End Property

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Product"
            End Get
        End Property

        Public Overrides Function GetScripts() As List(Of String)
            Dim scripts As New List(Of String)
            ' The |COLUMNS| token is filled in for each row with the argument list that
            ' BuildInsertString builds from Mappings and that row.
            Dim importSql As String = String.Format("EXEC {0} |COLUMNS| ", "[ic].[importProductAssociate]")
            Dim updateCache As String = String.Format("EXEC {0} 'Product'", "[core].[updateCache]")
            Dim changeLogMass As String = String.Format("EXEC {0} 'ic', 'Product', @ProductId, @ProductId, 'U'", "[admin].[changeLogMassUpdate]")
            ' Tracks which product ids have already been change-logged, so only the first script
            ' for a product logs it; for example, two savable rows for product 8 produce one
            ' changeLogMassUpdate call.
            Dim loggingOfIds As New Dictionary(Of Integer, String)

            For Each item As ProductAssociateImport In CType(_previewData, ProductAssociateImportList)
                If item.IsSavable Then

                    Dim sql As String
                    Dim sb As New StringBuilder
                    sb.AppendLine("BEGIN")
                    sb.AppendLine("BEGIN TRAN")
                    ' The change-log call reads @ProductId, so the declaration has to come first
                    ' in the block.
                    sb.AppendLine(String.Format("DECLARE @ProductId AS INTEGER = {0}", item.ProductCode))
                    If Not loggingOfIds.ContainsKey(item.ProductCode) Then
                        loggingOfIds.Add(item.ProductCode, item.ProductCode.ToString())
                        sb.AppendLine(changeLogMass)
                    End If
                    sql = importSql.Replace("|COLUMNS|", BuildInsertString(Mappings, item, "@LastModifiedBy", "@ApplicationKey"))
                    sb.AppendLine(sql)
                    sb.AppendLine("COMMIT TRAN")
                    sb.AppendLine("END")

                    scripts.Add(sb.ToString)
                End If
                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If
            Next
            ' Appended after the loop so the cache refresh runs once, after all row scripts.
            scripts.Add(updateCache)
            Return scripts

        End Function

        Public Overrides Sub DoCheckRulesWithLocking()
            For Each item As ProductAssociateImport In GetPreviewData()
                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If
                item.CheckRules(ValidationRuleState.OnUpdate)
            Next
        End Sub
    End Class

End Namespace
