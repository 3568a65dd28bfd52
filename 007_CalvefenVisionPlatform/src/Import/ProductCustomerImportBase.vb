' Drives the product–customer import. It reuses the product import's access permission and turns
' each valid preview row into its own transactional SQL batch, which logs a change for the product
' and runs the import procedure. The last script refreshes the product cache. A separate pass
' re-runs the update rules on savable rows.
Imports System.Data.SqlClient
Imports System.Text

Namespace Import

    Public Class ProductCustomerImportBase
        Inherits CalvefenImportBase(Of ProductCustomerImportList, ProductCustomerImport)

        Public Overrides ReadOnly Property CanAccessView As Boolean
            Get
                Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ProductImportBase).FullName)
            End Get
        End Property

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Product"
            End Get
        End Property

        Public Overrides Function GetScripts() As List(Of String)
            Dim result As New List(Of String)
            ' The |COLUMNS| marker is replaced for each row with the parameter list built from the
            ' mappings.
            Dim formatedImportCmd As String = $"EXEC {"[ic].[importProductCustomer]"} |COLUMNS| "
            Dim updateCacheCmd As String = $"EXEC {"[core].[updateCache]"} 'Product'"
            Dim changeLogCmd = $"EXEC {"[admin].[changeLogMassUpdate]",0} 'ic', 'Product', @ProductId, @ProductId, 'U'"
            Dim changeLogProductList As New Dictionary(Of Integer, String)

            For Each productCustomer In CType(_previewData, ProductCustomerImportList)

                If productCustomer.IsValid Then
                    Dim cmd As String
                    Dim sb = New StringBuilder
                    sb.AppendLine("BEGIN")
                    sb.AppendLine("BEGIN TRAN")
                    sb.AppendLine($"DECLARE @ProductId AS INTEGER = {productCustomer.ProductCode}")
                    ' Only the first row of each product writes a change-log entry. For rows on
                    ' products 7, 7 and 9, the first and third batches log, and the result holds
                    ' three batches plus the cache command.
                    If Not changeLogProductList.ContainsKey(productCustomer.ProductCode) Then
                        changeLogProductList.Add(productCustomer.ProductCode, productCustomer.ProductCode.ToString())
                        sb.AppendLine(changeLogCmd)
                    End If
                    cmd = formatedImportCmd.Replace("|COLUMNS|", BuildInsertString(Mappings, productCustomer, "@LastModifiedBy", "@ApplicationKey"))
                    sb.AppendLine(cmd)
                    sb.AppendLine("COMMIT TRAN")
                    sb.AppendLine("END")
                    result.Add(sb.ToString())
                End If
                ' The progress callback runs for every row, valid or not.
                If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
            Next
            result.Add(updateCacheCmd)
            Return result
        End Function
        Public Overrides Sub DoCheckRulesWithLocking()
            ' The rows are listed before rule checking starts, so only rows that are savable at
            ' that point get the update-state rules.
            For Each prod As ProductCustomerImport In GetPreviewData.Where(Function(obj) obj.IsSavable).ToList
                If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
                prod.CheckRules(Validation.ValidationRuleState.OnUpdate)
            Next
        End Sub
    End Class
End Namespace
