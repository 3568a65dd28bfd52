' Turns validated customer-contact import rows into one T-SQL batch per row, then adds a final
' cache refresh for customers. GetScripts reads _previewData: new rows get an insert through
' [dr].[importCustomerContact], and existing rows get a mapped update, document-option updates and
' a contact change-log entry. A dictionary shared across the loop makes sure each customer's
' change-log entry is written only in the first batch that touches that customer.
' DoCheckRulesWithLocking re-validates the preview rows, and both loops call UIUpdateMethod once
' per row so the UI can show progress.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Debtors

Namespace Import

    <Serializable()> _
    Public Class CustomerContactImportBase
        Inherits CalvefenImportBase(Of CustomerContactImportList, CustomerContactImport)

        Public Overrides ReadOnly Property CanAccessView As Boolean
            Get
                ' Access is granted by the permission on CustomerImportBase's full type name, not
                ' on this class's own name.
                Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(CustomerImportBase).FullName)
            End Get
        End Property

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Contact"
            End Get
        End Property

        Public Overrides ReadOnly Property RefreshCacheObjectType As String
            Get
                Return "Customer"
            End Get
        End Property

        Public Overrides Function GetScripts() As System.Collections.Generic.List(Of String)

            GetScripts = New List(Of String)

            ' The |COLUMNS| marker is swapped for the mapped column list for each new row, and the
            ' OUTPUT parameter leaves the new contact's key in @Id.
            Dim InsertScript As String = String.Format("EXEC {0} @ContactId = @Id OUTPUT, |COLUMNS| ", "[dr].[importCustomerContact]")
            Dim LogMassUpdateCustomerContact As String = String.Format("EXEC {0} 'dr', 'Contact', @Id, @CustomerId, 'U'", "[admin].[changeLogMassUpdate]")
            Dim LogMassUpdateCustomer As String = String.Format("EXEC {0} 'dr', 'Customer', @CustomerId, @CustomerId, 'U'", "[admin].[changeLogMassUpdate]")
            Dim UpdateCache As String = String.Format("EXEC {0} 'Customer'", "[core].[updateCache]")

            ' Keyed by customer id so the customer-level log call is added once per customer
            ' across the whole import. For example, with two valid rows for customer 42, only the
            ' first batch runs the customer log.
            Dim UpdatedCustomers As New Dictionary(Of Integer, String)

            ' Invalid rows produce no script, but they still advance the UI progress callback
            ' below.
            For Each i In _previewData
                If i.IsValid Then

                    Dim SQL As New System.Text.StringBuilder
                    SQL.AppendLine("BEGIN")
                    SQL.AppendLine("BEGIN TRAN")
                    SQL.AppendLine("DECLARE @Id AS INTEGER")
                    SQL.AppendLine("DECLARE @CustomerId AS INTEGER")
                    ' @CustomerId has to be set before any of the log, primary-reset or update
                    ' statements that refer to it.
                    SQL.AppendLine(String.Format("SELECT @CustomerId = {0}", i.Customer))

                    'update last maintained rdate for customer
                    If Not UpdatedCustomers.ContainsKey(i.Customer) Then
                        UpdatedCustomers.Add(i.Customer, i.Customer.ToString)
                        SQL.AppendLine(LogMassUpdateCustomer)
                    End If

                    If i.IsNew Then
                        ' A new row gets only the insert. The primary reset, document options and
                        ' contact log below apply only to existing contacts.
                        Dim InsertSQL As String = InsertScript.Replace("|COLUMNS|", BuildInsertString(Mappings, i, "", ""))
                        SQL.AppendLine(InsertSQL)
                    Else
                        SQL.AppendLine(String.Format("SELECT @Id = {0}", i.Id))


                        If i.IsPrimary Then
                            ' Runs before the mapped update, so when this contact is marked
                            ' primary, every contact of the same customer that is currently
                            ' flagged primary is cleared first.
                            SQL.AppendLine(String.Format("UPDATE {0} SET {1} = 0 WHERE {2} = @CustomerId AND {1} = 1", "[dr].[Contact]", "IsPrimary", "CustomerId"))
                        End If


                        SQL.AppendLine(BuildUpdateString(Mappings.SelectedMappings, i, "[dr].[Contact]", "ContactId", "@Id", "", ""))

                        ' These calls cover 13 transaction types, one statement per type, all
                        ' keyed on the contact's @Id.
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.SalesQuote))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.SalesOrder))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.SalesDelivery))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.SalesInvoice))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.SalesCredit))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.SalesReturn))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.Payment))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.Receipt))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.JobCostedInvoice))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.JobCredit))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.JobEstimate))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.JobPreInvoice))
                        SQL.AppendLine(BuildContactDocumentOptionUpdateStatements("[dr].[ContactDocumentOption]", "ContactId", i, Core.Enumerations.TransactionType.ServiceQuote))
                        SQL.AppendLine(LogMassUpdateCustomerContact)
                    End If

                    ' Each row commits separately, so one row's batch does not depend on another
                    ' row's.
                    SQL.AppendLine("COMMIT TRAN")
                    SQL.AppendLine("END")

                    GetScripts.Add(SQL.ToString)
                End If
                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If
            Next

            ' Added once, after all row scripts, so the customer cache refreshes after every
            ' change.
            GetScripts.Add(UpdateCache)
        End Function

        ''' <summary>
        ''' Re-checks every preview row under the OnUpdate rule state and updates progress before
        ''' each row.
        ''' </summary>
        Public Overrides Sub DoCheckRulesWithLocking()
            For Each i In GetPreviewData()
                If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
                i.CheckRules(Validation.ValidationRuleState.OnUpdate)
            Next
        End Sub

    End Class

End Namespace
