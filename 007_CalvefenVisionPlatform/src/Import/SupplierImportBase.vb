' Builds the T-SQL batches that write previewed supplier rows to the database, one BEGIN/BEGIN
' TRAN ... COMMIT TRAN block per savable row. A new row runs [cr].[importSupplier], which returns
' its id into @Id through OUTPUT, and then writes extended properties. An existing row sets @Id
' from the item, runs the reconciliation log validation, then updates the supplier, addresses,
' bank account and document options, then merges the log and writes the change log. One cache
' refresh is appended after all row blocks. DoCheckRulesWithLocking re-runs OnUpdate rules on the
' same savable rows, and both methods invoke UIUpdateMethod once per row.
Imports System.Text

Namespace Import
<Serializable()> _
Public Class SupplierImportBase
    Inherits CalvefenImportBase(Of SupplierImportList, SupplierImport)

    Public Overrides ReadOnly Property UpdateObjectType As String
        Get
            Return "Supplier"
        End Get
    End Property

    Public Overrides Function GetScripts() As List(Of String)
        Dim list = New List(Of String)


        'Update Log
        Dim exec As String = String.Format("EXEC {0} {1},{2},{3},{4},{5}", "[admin].[changeLogMassUpdate]", "'cr'", "'Supplier'", "@Id", "@Id", "'U'")
        'Update Supplier
        Dim execUpdate As String = String.Format("EXEC {0} @SupplierId = @Id OUTPUT, |COLUMNS| ", "[cr].[importSupplier]")
        ' sqlvRL, sqlmRL and exec are fixed text that refers to @Id, so they only run correctly
        ' inside a block where @Id has already been declared and set.
        Dim sqlvRL As String = String.Format("EXEC {0} N'{1}', N'{2}', N'{3}', @Id", "[core].[validateReconciliationLog]", "Vision", "[cr].[Supplier]", "SupplierId")
        Dim sqlmRL As String = String.Format("EXEC {0} N'{1}', N'{2}', N'{3}', @Id", "[core].[mergeReconciliationLog]", "Vision", "[cr].[Supplier]", "SupplierId")
        'Update Cache
        Dim execUpdateCache As String = String.Format("EXEC {0} '{1}'", "[core].[updateCache]", "Supplier")

        ' A row that is not savable produces no script, but UIUpdateMethod is still invoked for
        ' it, so progress counts every previewed row.
        For Each item As SupplierImport In _previewData
            If item.IsSavable Then
                Dim scriptBuilder As New StringBuilder()
                scriptBuilder.AppendLine("BEGIN")
                scriptBuilder.AppendLine("BEGIN TRAN")
                ' Each block is a separate string in the list, so each one declares its own @Id
                ' without clashing with the others.
                scriptBuilder.AppendLine("DECLARE @Id AS INTEGER")
                If item.IsNew Then
                    ' The |COLUMNS| placeholder is replaced with the arguments built from all
                    ' Mappings, and @CreatedBy and @ApplicationKey stay as parameter names that
                    ' must be supplied when the script is executed.
                    Dim execInsert As String = execUpdate.Replace("|COLUMNS|", BuildInsertString(Mappings, item, "@CreatedBy", "@ApplicationKey"))
                    scriptBuilder.AppendLine(execInsert)
                    scriptBuilder.AppendLine(BuildExtendedPropertyUpdate(Mappings, item))
                Else
                    ' For an existing row @Id comes from item.Id, so every later statement in this
                    ' block targets that SupplierId.
                    scriptBuilder.AppendLine(String.Format("select @Id = {0}", item.Id))
                    scriptBuilder.AppendLine(sqlvRL)
                    ' Only SelectedMappings feed the update, whereas the insert path passes the
                    ' whole Mappings object.
                    scriptBuilder.AppendLine(BuildUpdateString(Mappings.SelectedMappings, item, "[cr].[Supplier]", "SupplierId", item.Id.ToString, "LastModifiedBy", "LastModifiedOn"))
                    scriptBuilder.AppendLine(BuildAddressUpdateStatements("[cr].[Address]", "SupplierId", item, Core.Enumerations.AddressType.Postal))
                    ' Postal and physical addresses get separate statements against the same
                    ' [cr].[Address] table.
                    scriptBuilder.AppendLine(BuildAddressUpdateStatements("[cr].[Address]", "SupplierId", item, Core.Enumerations.AddressType.Physical))
                    scriptBuilder.AppendLine(BuildBankUpdateStatements("[cr].[BankAccount]", "SupplierId", item))
                    ' One statement set is built per transaction type, eight in all, each against
                    ' [cr].[SupplierDocumentOption] for this SupplierId.
                    scriptBuilder.AppendLine(BuildDocumentOptionUpdateStatements("[cr].[SupplierDocumentOption]", "SupplierId", item, Core.Enumerations.TransactionType.PurchaseRequisition))
                    scriptBuilder.AppendLine(BuildDocumentOptionUpdateStatements("[cr].[SupplierDocumentOption]", "SupplierId", item, Core.Enumerations.TransactionType.PurchaseOrder))
                    scriptBuilder.AppendLine(BuildDocumentOptionUpdateStatements("[cr].[SupplierDocumentOption]", "SupplierId", item, Core.Enumerations.TransactionType.PurchaseDelivery))
                    scriptBuilder.AppendLine(BuildDocumentOptionUpdateStatements("[cr].[SupplierDocumentOption]", "SupplierId", item, Core.Enumerations.TransactionType.PurchaseInvoice))
                    scriptBuilder.AppendLine(BuildDocumentOptionUpdateStatements("[cr].[SupplierDocumentOption]", "SupplierId", item, Core.Enumerations.TransactionType.PurchaseCredit))
                    scriptBuilder.AppendLine(BuildDocumentOptionUpdateStatements("[cr].[SupplierDocumentOption]", "SupplierId", item, Core.Enumerations.TransactionType.PurchaseReturn))
                    scriptBuilder.AppendLine(BuildDocumentOptionUpdateStatements("[cr].[SupplierDocumentOption]", "SupplierId", item, Core.Enumerations.TransactionType.Payment))
                    scriptBuilder.AppendLine(BuildDocumentOptionUpdateStatements("[cr].[SupplierDocumentOption]", "SupplierId", item, Core.Enumerations.TransactionType.Receipt))
                    scriptBuilder.AppendLine(BuildExtendedPropertyUpdate(Mappings, item))
                    ' The log merge and the change log entry come after every data change, so they
                    ' see the final state of the supplier.
                    scriptBuilder.AppendLine(sqlmRL)
                    scriptBuilder.AppendLine(exec)
                End If
                scriptBuilder.AppendLine("COMMIT TRAN")
                scriptBuilder.AppendLine("END")

                list.Add(scriptBuilder.ToString)
            End If
            If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
        Next
        ' The cache refresh is added once after the loop, so the list holds this entry even when
        ' no row is savable.
        list.Add(execUpdateCache)
        Return list
    End Function

    Public Overrides Sub DoCheckRulesWithLocking()

        ' The savable rows are copied to a list first, and UIUpdateMethod fires before each row's
        ' rules run.
        For Each item As SupplierImport In GetPreviewData().Where(Function(obj) obj.IsSavable).ToList
            If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
            item.CheckRules(Validation.ValidationRuleState.OnUpdate)
        Next
    End Sub
End Class
End Namespace
