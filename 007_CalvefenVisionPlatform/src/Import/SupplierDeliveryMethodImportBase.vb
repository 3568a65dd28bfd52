' Drives the supplier delivery method import by binding the list and item types into the generic
' import base. It allows new records to be created and gates access by the supplier import
' permission. GetScripts turns each valid preview item into its own T-SQL batch and transaction
' that calls the import procedure. It logs a supplier change once per distinct supplier and ends
' with a single cache refresh. DoCheckRulesWithLocking re-validates every preview item in update
' mode.
Imports System.Data.SqlClient
Imports System.Text
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Money
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Namespace Import
Public Class SupplierDeliveryMethodImportBase
    Inherits CalvefenImportBase(Of SupplierDeliveryMethodImportList, SupplierDeliveryMethodImport)

    ''' <summary>
    ''' Permission is checked against the SupplierImportBase type name, not this class.
    ''' </summary>
    Public Overrides ReadOnly Property CanAccessView As Boolean
        Get
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(SupplierImportBase).FullName)
        End Get
    End Property

    Public Overrides ReadOnly Property UpdateObjectType() As String
        Get
            Return "Supplier"
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCreateNew() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function GetScripts() As List(Of String)
        Dim scriptList As New List(Of String)

        ' |COLUMNS| is a placeholder filled per item with the mapped parameter list.
        Dim sql As String = String.Format("EXEC {0} |COLUMNS| ", "[cr].[importSupplierDeliveryMethod]")

        ' Refers to @SupplierId, so it only works inside a batch that has already declared that
        ' variable.
        Dim logChangeSupplier As String = String.Format(
         "EXEC {0} 'cr', 'Supplier', @SupplierId, @SupplierId, 'U'", "[admin].[changeLogMassUpdate]")


        Dim updateCache As String = String.Format(
             "EXEC {0} 'Supplier'", "[core].[updateCache]")

        ' Remembers which supplier ids already have a change-log call. For example, three rows for
        ' supplier 12 produce only one log entry, in the first batch.
        Dim suppliers As New Dictionary(Of Integer, String)

        For Each item As SupplierDeliveryMethodImport In CType(_previewData, SupplierDeliveryMethodImportList)
            ' Invalid items produce no script, but the progress callback still fires once for
            ' every item.
            If item.IsValid Then

                Dim str As StringBuilder = New StringBuilder
                str.AppendLine("BEGIN")
                str.AppendLine("BEGIN TRAN")
                str.AppendLine("DECLARE @Id AS INTEGER")
                str.AppendLine(String.Format("DECLARE @SupplierId AS INTEGER = {0}", item.Supplier))

                If Not suppliers.ContainsKey(item.Supplier) Then
                    suppliers.Add(item.Supplier, item.Supplier.ToString)
                    str.AppendLine(logChangeSupplier)
                End If

                Dim scriptSql = sql.Replace("|COLUMNS|", BuildInsertString(Mappings, item, "@LastModifiedBy", "@ApplicationKey"))

                str.AppendLine(scriptSql)

                str.AppendLine("COMMIT TRAN")

                str.AppendLine("END")
                scriptList.Add(str.ToString)
            End If
            If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
        Next

        ' Appended once, after all item batches, even when no item was valid.
        scriptList.Add(updateCache)

        Return scriptList
    End Function

    Public Overrides Sub DoCheckRulesWithLocking()
        For Each item As SupplierDeliveryMethodImport In GetPreviewData()
            If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
            item.CheckRules(ValidationRuleState.OnUpdate)
        Next
    End Sub

End Class
End Namespace
