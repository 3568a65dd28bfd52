' Turns previewed supplier contact rows into SQL batches and rechecks their rules before saving.
' GetScripts walks the preview data once and gives each savable row its own BEGIN TRAN/COMMIT TRAN
' block. New contacts go through the import stored procedure. Existing contacts get a direct
' update, document option updates for eight transaction types and a contact change log entry. A
' dictionary shared across the loop limits the supplier change log to the first block for each
' supplier, and one supplier cache refresh is always appended after all contact blocks.
Imports Csla
Imports System.Data.SqlClient
Imports System.Text

Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core

Namespace Import

    <Serializable()> _
    Partial Public Class SupplierContactImportBase
        Inherits CalvefenImportBase(Of SupplierContactImportList, SupplierContactImport)

        Public Overrides ReadOnly Property CanAccessView() As Boolean
            Get
                ' Access is decided by the permission registered under the supplier import's full
                ' type name.
                Return Principal.CurrentPrincipal.CanAccessObject(GetType(SupplierImportBase).FullName)
            End Get
        End Property

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Contact"
            End Get
        End Property

        Public Overrides ReadOnly Property RefreshCacheObjectType As String
            Get
                ' Matches the 'Supplier' cache refreshed by the final script in GetScripts, even
                ' though the rows written are contacts.
                Return "Supplier"
            End Get
        End Property

        Public Overrides Function GetScripts() As List(Of String)

            Dim updateScripts As New List(Of String)

            Dim contactInsertTemplate As String = String.Format("EXEC {0} @ContactId = @Id OUTPUT, |COLUMNS| ", "[cr].[importSupplierContact]")
            ' These templates refer to @Id and @SupplierId, so they only work inside a generated
            ' block after both variables are declared and set.
            Dim contactChangeLogTemplate As String = String.Format("EXEC {0} 'cr', 'Contact', @Id, @SupplierId, 'U'", "[admin].[changeLogMassUpdate]")
            Dim supplierChangeLogTemplate As String = String.Format("EXEC {0} 'cr', 'Supplier', @SupplierId, @SupplierId, 'U'", "[admin].[changeLogMassUpdate]")
            Dim cacheUpdateTemplate As String = String.Format("EXEC {0} 'Supplier'", "[core].[updateCache]")
            ' Records which supplier ids already have a supplier change log line in an earlier
            ' block; only the keys are checked.
            Dim Suppliers As New Dictionary(Of Integer, String)

            ' Rows that are not savable produce no script but still advance the UI progress
            ' callback.
            For Each item As SupplierContactImport In _previewData
                If item.IsSavable Then

                    Dim statement As String
                    Dim scriptBuilder As New StringBuilder
                    scriptBuilder.AppendLine("BEGIN")
                    scriptBuilder.AppendLine("BEGIN TRAN")
                    scriptBuilder.AppendLine("DECLARE @Id AS INTEGER")
                    scriptBuilder.AppendLine("DECLARE @SupplierId AS INTEGER")
                    ' @SupplierId must be set here, before the supplier change log, the primary
                    ' reset or the contact change log refer to it.
                    scriptBuilder.AppendLine(String.Format("SELECT @SupplierId = {0}", item.Supplier))

                    ' Example: two savable contacts for supplier 42 give two blocks, and only the
                    ' first contains the supplier change log statement.
                    If Not Suppliers.ContainsKey(item.Supplier) Then
                        Suppliers.Add(item.Supplier, item.Supplier.ToString())
                        scriptBuilder.AppendLine(supplierChangeLogTemplate)
                    End If

                    ' The new-contact branch emits only the insert procedure call; it adds no
                    ' change log or document option statements itself.
                    If item.IsNew Then
                        statement = contactInsertTemplate.Replace("|COLUMNS|", BuildInsertString(Mappings, item, String.Empty, String.Empty))
                        scriptBuilder.AppendLine(statement)
                    Else
                        scriptBuilder.AppendLine(String.Format("SELECT @Id = {0}", item.Id))

                        ' Clears the primary flag on every contact of this supplier before the
                        ' contact's own update runs, so the row written next can hold the flag
                        ' alone.
                        If item.IsPrimary Then
                            scriptBuilder.AppendLine(String.Format("UPDATE {0} SET {1} = 0 WHERE {2} = @SupplierId AND {1} = 1", "[cr].[Contact]", "IsPrimary", "SupplierId"))
                        End If

                        scriptBuilder.AppendLine(BuildUpdateString(Mappings.SelectedMappings, item, "[cr].[Contact]", "ContactId", "@Id", String.Empty, String.Empty))
                        ' One statement per purchase-side and payment transaction type, eight in
                        ' total, all keyed on the contact's @Id.
                        scriptBuilder.AppendLine(BuildContactDocumentOptionUpdateStatements("[cr].[ContactDocumentOption]", "ContactId", item, Core.Enumerations.TransactionType.PurchaseRequisition))
                        scriptBuilder.AppendLine(BuildContactDocumentOptionUpdateStatements("[cr].[ContactDocumentOption]", "ContactId", item, Core.Enumerations.TransactionType.PurchaseOrder))
                        scriptBuilder.AppendLine(BuildContactDocumentOptionUpdateStatements("[cr].[ContactDocumentOption]", "ContactId", item, Core.Enumerations.TransactionType.PurchaseDelivery))
                        scriptBuilder.AppendLine(BuildContactDocumentOptionUpdateStatements("[cr].[ContactDocumentOption]", "ContactId", item, Core.Enumerations.TransactionType.PurchaseInvoice))
                        scriptBuilder.AppendLine(BuildContactDocumentOptionUpdateStatements("[cr].[ContactDocumentOption]", "ContactId", item, Core.Enumerations.TransactionType.PurchaseCredit))
                        scriptBuilder.AppendLine(BuildContactDocumentOptionUpdateStatements("[cr].[ContactDocumentOption]", "ContactId", item, Core.Enumerations.TransactionType.PurchaseReturn))
                        scriptBuilder.AppendLine(BuildContactDocumentOptionUpdateStatements("[cr].[ContactDocumentOption]", "ContactId", item, Core.Enumerations.TransactionType.Payment))
                        scriptBuilder.AppendLine(BuildContactDocumentOptionUpdateStatements("[cr].[ContactDocumentOption]", "ContactId", item, Core.Enumerations.TransactionType.Receipt))
                        ' Logged only after the contact and its document options have been updated
                        ' inside the same transaction.
                        scriptBuilder.AppendLine(contactChangeLogTemplate)
                    End If

                    scriptBuilder.AppendLine("COMMIT TRAN")
                    scriptBuilder.AppendLine("END")

                    updateScripts.Add(scriptBuilder.ToString)
                End If
                ' Called once per preview item, whether or not it is savable.
                UIUpdateMethod?.Invoke()
            Next

            ' Appended once, after every contact block, even when no item was savable.
            updateScripts.Add(cacheUpdateTemplate)
            Return updateScripts
        End Function

        Public Overrides Sub DoCheckRulesWithLocking()
            ' Only savable rows are rechecked, with the OnUpdate rule state, and the UI callback
            ' fires before each check.
            For Each Record As SupplierContactImport In Me.GetPreviewData.Where(Function(obj) obj.IsSavable)
                UIUpdateMethod?.Invoke()
                Record.CheckRules(Validation.ValidationRuleState.OnUpdate)
            Next
        End Sub

    End Class
End Namespace
