' Resolves transaction ids and reference numbers from audit numbers, reads and checks typed values
' from import rows, finds unposted documents raised from a source transaction, and provides small
' formatting and temp-file helpers. GetIdsFromAuditNo hands cashbook receipts and payments to
' BuildIdsForPreview, which returns every matching line, and sends all other types to
' GetIdFromAuditNo, which maps the type to a table and id column and, when nothing matches a
' cashbook audit number, retries as job cost, sales invoice and then sales credit.
' GetItemFromList, GetValueFromEDR and CheckReadOnly append problems to a StringBuilder supplied
' by the caller instead of throwing, so one log can gather every failure across an import. Each
' database helper opens its own Platform connection or uses ScalarCommand, and no state is kept
' between calls.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Commands

    ''' <summary>
    ''' Every member is Shared or a constant, so the class holds no state and needs no setup before
    ''' any call.
    ''' </summary>
    Public Class CommonCommands

        ''' <summary>
        ''' Report names that are compared verbatim with the Description column when one of them is
        ''' passed to PreviewConversionReport.
        ''' </summary>
        Public Const CONVERSION_WARNING_REPORT As String = "Conversion Warning Log"
        Public Const CONVERSION_OPTIONS_REPORT As String = "Conversion Selection Options"

        ''' <summary>
        ''' Receipts and payments can return many cashbook line ids. Every other type returns a
        ''' one-item list holding a single header id, or holding 0 when nothing was found and
        ''' suppressError is True.
        ''' </summary>
        Public Shared Function GetIdsFromAuditNo(transactionType As Enumerations.TransactionType, auditno As String, customerId As Integer, supplierId As Integer, Optional suppressError As Boolean = False) As List(Of Integer)
            Dim ids As New List(Of Integer)
            Select Case transactionType
                Case Enumerations.TransactionType.Receipt, Enumerations.TransactionType.Payment
                    ' The customer or supplier filter and the exclusion of split lines are applied
                    ' only on this path. suppressError is not used here, so an empty result gives
                    ' an empty list rather than an exception.
                    ids = BuildIdsForPreview(transactionType, auditno, customerId, supplierId)
                Case Else
                    ' No reference is passed, so the reference column is never used. The type is
                    ' passed ByRef, but it is this method's own copy, so any type change made by
                    ' the fallback search is not seen by the caller.
                    ids.Add(GetIdFromAuditNo(transactionType, auditno, suppressError, String.Empty))
                    Return ids
            End Select

            Return ids
        End Function

        ''' <summary>
        ''' Gives True only when there is a value to write and the target property is writable. For
        ''' example, value "12" with a property the object reports as read-only logs "Account Code
        ''' is read only.  Can not set value of '12'", assuming ToFriendlyName turns AccountCode
        ''' into that label, and gives False.
        ''' </summary>
        Friend Shared Function CheckReadOnly(errorsText As System.Text.StringBuilder, sourceColumnName As String, destinationObject As Csla.Core.BusinessBase, value As Object, Optional originalValue As String = "", Optional destinationPropertyName As String = "") As Boolean
            ' A null value or an empty string means there is nothing to set. It gives False
            ' without logging, so callers skip the assignment silently.
            If (value Is Nothing OrElse (TypeOf value Is String AndAlso String.IsNullOrEmpty(CStr(value)))) Then
                Return False
            End If

            ' The property is checked under destinationPropertyName when one is given, and under
            ' the source column name otherwise. The log message always uses the column name.
            If Not destinationObject.CanWriteProperty(If(String.IsNullOrWhiteSpace(destinationPropertyName), sourceColumnName, destinationPropertyName)) Then
                ' originalValue lets the message show the text as it was imported rather than the
                ' converted value, for example a code instead of the id it resolved to.
                errorsText.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, If(String.IsNullOrWhiteSpace(originalValue), value, originalValue)))
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Converts a text column into an id through a lookup whose keys must be upper case,
        ''' because the value is upper-cased before the search. A match returns its id. A blank
        ''' value in an optional column returns Nothing. A value that is required or not blank but
        ''' has no match is logged and returns 0, because TryGetValue leaves ItemId at its default.
        ''' </summary>
        Public Shared Function GetItemFromList(lstLookup As Dictionary(Of String, Integer), edr As Core.Data.ExtendedSafeDataReader,
                                               Column As String, SB As System.Text.StringBuilder, Optional IsRequired As Boolean = True,
                                               Optional sMsg As String = "") As Integer?
            Try
                Dim ValueToFind As String = edr.ParseString(Column)
                Dim ItemId As Integer
                ' For example, with key "NSW" mapped to 3, the imported value "nsw" finds 3.
                If Not lstLookup.TryGetValue(ValueToFind.ToUpper, ItemId) Then
                    ' store log for looking up item values
                    If (IsRequired Or Not String.IsNullOrWhiteSpace(ValueToFind)) Then
                        ' Reached when the value is required, or when it is optional but not
                        ' blank. So an optional "XYZ" that does not match still logs "… 'XYZ' not
                        ' found." and gives 0, without the "required" suffix.
                        SB.AppendLine(String.Format("{0} '{1}' not found.{2}", Column.ToFriendlyName, ValueToFind, IIf(IsRequired, String.Format(" A valid {0} is required", Column.ToFriendlyName), String.Empty)))
                    ElseIf String.IsNullOrWhiteSpace(ValueToFind) Then
                        ' Only an optional column with a blank value reaches this line. Nothing
                        ' lets the caller leave a nullable field unset instead of storing 0.
                        Return Nothing
                    End If
                End If
                ' Holds either the matched id or 0 after a logged miss. Callers must treat 0 as
                ' "not found".
                Return ItemId
            Catch ex As ArgumentException
                'Do not log error if column is not required and column is not included in the ED/R
                If (IsRequired) Then
                    ' An ArgumentException is logged as a missing column only for required
                    ' columns, so an optional column left out of the file produces no message.
                    ' sMsg is added to the text as given.
                    SB.AppendLine(String.Format("'{0}' column not found {1}", Column, sMsg))
                End If
                Exit Try
            Catch ex As System.Exception
                ' Any other failure is logged with only the column name, and the method still
                ' returns 0.
                SB.AppendLine(String.Format("Error with {0}", Column.ToFriendlyName))
                Exit Try
            End Try
            ' Both catch blocks end here, so every failure, logged or not, gives 0 rather than
            ' Nothing.
            Return 0
        End Function

        ''' <summary>
        ''' Retrieve value from Extended Data Reader
        ''' </summary>
        ''' <param name="Line">ChildObject to ensure property can be written to</param>
        ''' <param name="columns">DataReader columns collection</param>
        ''' <param name="destinationType">Type of the value to return</param>
        ''' <param name="edr">DataReader to pull value from</param>
        ''' <param name="sourceColumnName">Column to retrieve value from data reader</param>
        ''' <param name="SB">String Builder to hold log values</param>
        ''' <returns>Object to cast to field value</returns>
        ''' <remarks>Primitive Types Only</remarks>
        Public Shared Function GetValueFromEDR(Line As Csla.Core.BusinessBase, columns As DataColumnCollection, destinationType As Type, edr As Core.Data.ExtendedSafeDataReader, sourceColumnName As String, SB As System.Text.StringBuilder) As Object
            ' Every branch that does not return a value falls through to Nothing, so Nothing means
            ' the column is absent, blank, unconvertible or read-only. Only the last three add a
            ' log line.
            Try
                ' An absent or blank column returns Nothing without logging, which lets optional
                ' columns stay unset.
                If columns.Contains(sourceColumnName) AndAlso Not String.IsNullOrWhiteSpace(edr.ParseString(sourceColumnName)) Then
                    ' The Decimal, Integer, Boolean and Date branches follow one pattern: try to
                    ' parse, log a failed parse, then log if the line's property of the same name
                    ' cannot be written, and only then return the value. When Line is Nothing the
                    ' writability check is skipped.
                    If destinationType Is GetType(Decimal) Then
                        Dim temp As Decimal
                        If Not edr.TryParseDecimal(sourceColumnName, temp) Then
                            SB.AppendLine(String.Format("{0} '{1}' could not be converted to a Decimal ", sourceColumnName.ToFriendlyName, edr.ParseString(sourceColumnName)))
                        ElseIf Line IsNot Nothing AndAlso Not Line.CanWriteProperty(sourceColumnName) Then
                            SB.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, edr.ParseString(sourceColumnName)))
                        Else
                            Return temp
                        End If
                    ElseIf destinationType Is GetType(Integer) OrElse destinationType Is GetType(Integer) Then
                        Dim temp As Integer
                        If Not edr.TryParseInteger(sourceColumnName, temp) Then
                            SB.AppendLine(String.Format("{0} '{1}' could not be converted to a Integer ", sourceColumnName.ToFriendlyName, edr.ParseString(sourceColumnName)))
                        ElseIf Line IsNot Nothing AndAlso Not Line.CanWriteProperty(sourceColumnName) Then
                            SB.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, edr.ParseString(sourceColumnName)))
                        Else
                            Return temp
                        End If
                    ElseIf destinationType Is GetType(String) Then
                        ' String values skip the writability check, and whitespace-only text
                        ' becomes Nothing, so a blank string is never written as such.
                        Dim temp As String = edr.GetString(sourceColumnName)
                        Return IIf(String.IsNullOrWhiteSpace(temp), Nothing, temp)
                    ElseIf destinationType Is GetType(Boolean) Then
                        Dim temp As Boolean
                        If Not edr.TryParseBoolean(sourceColumnName, temp) Then
                            SB.AppendLine(String.Format("{0} '{1}' could not be converted to a Boolean ", sourceColumnName.ToFriendlyName, edr.ParseString(sourceColumnName)))
                        ElseIf Line IsNot Nothing AndAlso Not Line.CanWriteProperty(sourceColumnName) Then
                            SB.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, edr.ParseString(sourceColumnName)))
                        Else
                            Return temp
                        End If
                    ElseIf destinationType Is GetType(DateTime) Then
                        Dim temp As Date
                        If Not edr.TryParseDate(sourceColumnName, temp) Then
                            SB.AppendLine(String.Format("{0} '{1}' could not be converted to a Date ", sourceColumnName.ToFriendlyName, edr.ParseString(sourceColumnName)))
                        ElseIf Line IsNot Nothing AndAlso Not Line.CanWriteProperty(sourceColumnName) Then
                            SB.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, edr.ParseString(sourceColumnName)))
                        Else
                            Return temp
                        End If
                    ElseIf destinationType.IsEnum Then
                        ' Enum values must be given by member name or by a numeric string.
                        ' Enum.Parse here is case-sensitive, so a name written in another case
                        ' falls into the catch below.
                        Dim temp As String = edr.GetString(sourceColumnName)
                        Try
                            ' Parsing comes before the writability check, so a read-only property
                            ' with an invalid value logs the conversion error rather than the
                            ' read-only one.
                            Dim x = [Enum].Parse(destinationType, temp)
                            If Line IsNot Nothing AndAlso Not Line.CanWriteProperty(sourceColumnName) Then
                                SB.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, temp))
                            Else
                                Return x
                            End If
                        Catch ex As System.Exception
                            ' The message names the target enum type, for example "Status 'Closed'
                            ' could not be converted to a StatusType", with StatusType standing
                            ' for whatever destinationType is.
                            SB.AppendLine(String.Format("{0} '{1}' could not be converted to a {2} ", sourceColumnName.ToFriendlyName, edr.ParseString(sourceColumnName), destinationType.Name))
                        End Try
                    End If
                End If
            Catch ex As System.Exception
                ' Errors from the reader itself, such as a column listed in columns but not
                ' readable, are logged with the raw column name and the exception text. Nothing is
                ' returned.
                SB.AppendLine(String.Format("Unexpected error for {0} : {1}", sourceColumnName, ex.Message))
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the ids of cashbook lines whose header carries the audit number, with any
        ''' customer or supplier filter, with the amount side that fits the type, and leaving out
        ''' lines that other lines reference as a split. It expects only Receipt or Payment, because
        ''' only those set idField and the base query.
        ''' </summary>
        Private Shared Function BuildIdsForPreview(transactionType As Enumerations.TransactionType, auditno As String, customerId As Integer, supplierId As Integer) As List(Of Integer)
            Dim ids As New List(Of Integer)()

            Dim idField As String = ""
            ' The connection and command are disposed when the Using blocks end, and the reader is
            ' closed before them. No connection is kept after the call.
            Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    Select Case transactionType
                        Case Enumerations.TransactionType.Receipt, Enumerations.TransactionType.Payment
                            idField = "CashbookLineId"
                            ' This produces "SELECT CashbookLineId FROM [cb].[Cashbook] INNER JOIN
                            ' [cb].[CashbookLine] ON
                            ' [cb].[Cashbook].[CashbookId]=[cb].[CashbookLine].[CashbookId] WHERE
                            ' AuditNo = @AuditNo". The next lines append filters with AND.
                            cm.CommandText = String.Format("SELECT {0} FROM {1} INNER JOIN {2} ON {3}={4} WHERE {5} = @AuditNo",
                                                           "CashbookLineId",
                                                           "[cb].[Cashbook]",
                                                           "[cb].[CashbookLine]",
                                                           "[cb].[Cashbook].[CashbookId]", "[cb].[CashbookLine].[CashbookId]", "AuditNo")
                    End Select
                    cm.Parameters.AddWithValue("@AuditNo", auditno)
                    ' A customer filter takes priority. The supplier filter is added only when
                    ' customerId is 0 or less, so passing both ids filters by customer alone. Ids
                    ' of 0 or less add no filter.
                    If customerId > 0 Then
                        cm.CommandText = String.Format("{0} and {1} = @CustomerId", cm.CommandText, "CustomerId")
                        cm.Parameters.AddWithValue("@CustomerId", customerId)
                    ElseIf supplierId > 0 Then
                        cm.CommandText = String.Format("{0} and {1} = @SupplierId", cm.CommandText, "SupplierId")
                        cm.Parameters.AddWithValue("@SupplierId", supplierId)
                    End If
                    ' Receipts keep only lines with a positive Deposit and payments only lines
                    ' with a positive Payment, so a mixed cashbook with the same audit number
                    ' yields only the lines on the requested side.
                    If transactionType = Enumerations.TransactionType.Receipt Then
                        cm.CommandText = String.Format("{0} and {1} > 0", cm.CommandText, "Deposit")
                    ElseIf transactionType = Enumerations.TransactionType.Payment Then
                        cm.CommandText = String.Format("{0} and {1} > 0", cm.CommandText, "Payment")
                    End If
                    'must check for already selected lines
                    cm.CommandText = String.Format("{0} AND ISNULL((SELECT COUNT({1}.{2}) FROM {3} AS {1} GROUP BY {1}.{2} HAVING {1}.{2} = {3}.{4}), 0) = 0", cm.CommandText, "CBL", "SplitLineId", "[cb].[CashbookLine]", "CashbookLineId")

                    ' The subquery appended just before this line counts CashbookLine rows whose
                    ' SplitLineId equals the outer line's CashbookLineId. ISNULL turns "no group"
                    ' into 0, so only lines that no other line refers to as their split parent are
                    ' returned.
                    Using edr = New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
                        While edr.Read
                            ' The reader yields rows in the order the database returns them, and
                            ' no ORDER BY is given, so callers should not rely on the order of the
                            ' list.
                            ids.Add(edr.GetInteger(idField))
                        End While
                    End Using
                End Using
            End Using


            Return ids
        End Function

        ''' <summary>
        ''' transactionType is ByRef. The caller sees Receipt or Payment turned into Cashbook when
        ''' no reference is given, and sees the type that finally matched when the fallback search
        ''' runs.
        ''' </summary>
        Public Shared Function GetIdFromAuditNo(ByRef transactionType As Enumerations.TransactionType, auditNo As String, suppressError As Boolean, reference As String) As Integer
            Dim tableName As String = String.Empty
            Dim idField As String = String.Empty
            Dim auditNoField As String = String.Empty
            Dim refField As String = String.Empty

            ' Without a reference a single cashbook line cannot be picked, so the lookup moves up
            ' to the cashbook header and returns a CashbookId instead of a line id.
            If (transactionType = Enumerations.TransactionType.Receipt Or transactionType = Enumerations.TransactionType.Payment) AndAlso String.IsNullOrEmpty(reference) Then
                transactionType = Enumerations.TransactionType.Cashbook
            End If

            ' Each case sets the table, the id column and the audit column. Only the cashbook-line
            ' case and ManufactureIssue also set a reference column.
            Select Case transactionType
                Case Enumerations.TransactionType.Cashbook
                    tableName = "[cb].[Cashbook]"
                    idField = "CashbookId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.Receipt, Enumerations.TransactionType.Payment
                    tableName = String.Format("{0} CBL INNER JOIN {1} CB ON CB.{2} = CBL.{3}", "[cb].[CashbookLine]", "[cb].[Cashbook]", "CashbookId", "CashbookId")
                    idField = "CashbookLineId"
                    auditNoField = "AuditNo"
                    refField = "Reference"

                Case Enumerations.TransactionType.CustomerJournal
                    tableName = "[dr].[CustomerJournal]"
                    idField = "CustomerJournalId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.SupplierJournal
                    tableName = "[cr].[SupplierJournal]"
                    idField = "SupplierJournalId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.Journal
                    tableName = "[gl].[Journal]"
                    idField = "JournalId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.CurrencyRevaluation
                    tableName = "[trn].[PostGL]"
                    ' Currency revaluation and stock adjustment select a literal NULL instead of
                    ' an id column, so what they return depends on how ScalarCommand converts a
                    ' NULL result to Integer.
                    idField = "NULL AS Id"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.PurchaseDelivery
                    tableName = "[cr].[PurchaseDelivery]"
                    idField = "PurchaseDeliveryId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.PurchaseInvoice
                    tableName = "[cr].[PurchaseInvoice]"
                    idField = "PurchaseInvoiceId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.PurchaseReturn
                    tableName = "[cr].[PurchaseReturn]"
                    idField = "PurchaseReturnId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.PurchaseCredit
                    tableName = "[cr].[PurchaseCredit]"
                    idField = "PurchaseCreditId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.SalesDelivery
                    tableName = "[dr].[SalesDelivery]"
                    idField = "SalesDeliveryId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.SalesInvoice
                    tableName = "[dr].[SalesInvoice]"
                    idField = "SalesInvoiceId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.SalesReturn
                    tableName = "[dr].[SalesReturn]"
                    idField = "SalesReturnId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.SalesCredit
                    tableName = "[dr].[SalesCredit]"
                    idField = "SalesCreditId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.StockAdjustment
                    tableName = "[trn].[PostIC]"
                    idField = "NULL AS Id"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.StockTransfer
                    tableName = "[ic].[Transfer]"
                    idField = "TransferId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.Stocktake
                    tableName = "[ic].[Stocktake]"
                    idField = "StocktakeId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.JobCost
                    tableName = "[jc].[JobCost]"
                    idField = "JobCostId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.Timesheet
                    tableName = "[jc].[TimeSheet]"
                    idField = "TimeSheetId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.JobPreInvoice
                    tableName = "[jc].[PreInvoice]"
                    idField = "PreInvoiceId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.JobCostedInvoice
                    tableName = "[jc].[CostedInvoice]"
                    idField = "CostedInvoiceId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.JobCredit
                    tableName = "[jc].[JobCredit]"
                    idField = "JobCreditId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.ManufactureIssue
                    tableName = "[ic].[ManufactureIssue]"
                    idField = "ManufactureIssueId"
                    auditNoField = "AuditNo"
                    refField = "ManufactureIssueNumber"

                Case Enumerations.TransactionType.ManufactureReturn
                    tableName = "[ic].[ManufactureReturn]"
                    idField = "ManufactureReturnId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.JobJournal
                    tableName = "[jc].[JobJournal]"
                    idField = "JobJournalId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.FixedAssetJournal
                    tableName = "[fa].[FixedAssetJournal]"
                    idField = "FixedAssetJournalId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.DepreciationRun
                    tableName = "[fa].[DepreciationRun]"
                    idField = "DepreciationRunId"
                    auditNoField = "AuditNo"

                Case Enumerations.TransactionType.ServiceAction
                    tableName = "[sv].[ServiceAction]"
                    idField = "ServiceActionId"
                    auditNoField = "AuditNo"
                Case Enumerations.TransactionType.ServiceJournal
                    tableName = "[sv].[ServiceJournal]"
                    idField = "ServiceJournalId"
                    auditNoField = "AuditNo"

                Case Else
                    ' A type with no mapping throws at once, whatever suppressError is, and before
                    ' any query runs.
                    Throw New InvalidOperationException("A valid transaction must be passed in to return the Id")
            End Select

            ' TOP 1 returns one id even when several rows share the audit number. No ORDER BY is
            ' given, so the query does not fix which row that is.
            Dim sql As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = @AuditNo", idField, tableName, auditNoField)
            ' The reference filter is used only when both the reference and the column exist. For
            ' example, Receipt with reference "R100" gives "… WHERE AuditNo = @AuditNo AND
            ' Reference = @Reference", while ManufactureReturn ignores a reference it is given.
            If Not String.IsNullOrEmpty(reference) AndAlso Not String.IsNullOrEmpty(refField) Then
                sql = String.Format(" {0} AND {1} = @Reference", sql, refField)
            End If
            Dim params As New Dictionary(Of String, Object)
            params.Add("@AuditNo", auditNo)
            If Not String.IsNullOrEmpty(reference) AndAlso Not String.IsNullOrEmpty(refField) Then
                params.Add("@Reference", reference)
            End If
            ' Zero is treated as "not found" below, so a real id of 0 cannot be told apart from a
            ' miss.
            Dim transactionId As Integer = Core.Data.ScalarCommand.Execute(Of Integer)(sql, params)

            ' The fallback applies only to cashbook-family types. For example, a Receipt with no
            ' reference becomes Cashbook, finds nothing, then tries JobCost, SalesInvoice and
            ' SalesCredit in that order and stops at the first non-zero id.
            If transactionId = 0 Then
                If transactionType = Enumerations.TransactionType.Receipt OrElse transactionType = Enumerations.TransactionType.Payment OrElse
                    transactionType = Enumerations.TransactionType.Cashbook Then
                    'Then we double check if the Billback is from a job
                    transactionType = Enumerations.TransactionType.JobCost
                    ' Nested calls always suppress errors so the chain can go on, and none of the
                    ' fallback types enters this branch again, so the nesting goes one level deep.
                    ' If all of them fail, transactionType is left as SalesCredit.
                    transactionId = GetIdFromAuditNo(transactionType, auditNo, True, reference)
                    If transactionId = 0 Then
                        transactionType = Enumerations.TransactionType.SalesInvoice
                        transactionId = GetIdFromAuditNo(transactionType, auditNo, True, reference)
                    End If
                    If transactionId = 0 Then
                        transactionType = Enumerations.TransactionType.SalesCredit
                        transactionId = GetIdFromAuditNo(transactionType, auditNo, True, reference)
                    End If
                End If
                ' Only after every fallback has failed does the caller's suppressError decide
                ' between throwing and returning 0.
                If transactionId = 0 Then
                    If Not suppressError Then
                        Throw New InvalidOperationException("A valid transaction must be passed in to return the Id")
                    End If
                End If
            End If
            Return transactionId
        End Function

        ''' <summary>
        ''' Returns the document number stored against an id for the mapped types. An unmapped type,
        ''' a missing row or any exception gives an empty string, so callers cannot tell a failure
        ''' from a blank number.
        ''' </summary>
        Public Shared Function GetTransactionReferenceFromId(transactionType As Enumerations.TransactionType, transactionId As Integer) As String
            Try
                Dim tableName As String = String.Empty
                Dim idField As String = String.Empty
                Dim refField As String = String.Empty

                Select Case transactionType
                    Case Enumerations.TransactionType.Payment, Enumerations.TransactionType.Receipt
                        tableName = "[cb].[Cashbook]"
                        idField = "CashbookId"
                        refField = "CashbookNumber"
                        ' For receipts and payments the id given is a cashbook line id. It is
                        ' first swapped for its parent CashbookId, and then the header's
                        ' CashbookNumber is read below.
                        Dim lineSql As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @TransactionId", idField, "[cb].[CashbookLine]", "CashbookLineId")
                        Dim lineParams As New Dictionary(Of String, Object)
                        lineParams.Add("@TransactionId", transactionId)
                        transactionId = Core.Data.ScalarCommand.Execute(Of Integer)(lineSql, lineParams)

                    Case Enumerations.TransactionType.Cashbook
                        tableName = "[cb].[Cashbook]"
                        idField = "CashbookId"
                        refField = "CashbookNumber"

                    Case Enumerations.TransactionType.CustomerJournal
                        tableName = "[dr].[CustomerJournal]"
                        idField = "CustomerJournalId"
                        refField = "CustomerJournalNumber"

                    Case Enumerations.TransactionType.SupplierJournal
                        tableName = "[cr].[SupplierJournal]"
                        idField = "SupplierJournalId"
                        refField = "SupplierJournalNumber"

                    Case Enumerations.TransactionType.Journal
                        tableName = "[gl].[Journal]"
                        idField = "JournalId"
                        refField = "JournalNumber"

                    Case Enumerations.TransactionType.PurchaseRequisition
                        tableName = "[cr].[PurchaseRequisition]"
                        idField = "PurchaseRequisitionId"
                        refField = "PurchaseRequisitionNumber"

                    Case Enumerations.TransactionType.PurchaseOrder
                        tableName = "[cr].[PurchaseOrder]"
                        idField = "PurchaseOrderId"
                        refField = "PurchaseOrderNumber"

                    Case Enumerations.TransactionType.PurchaseDelivery
                        tableName = "[cr].[PurchaseDelivery]"
                        idField = "PurchaseDeliveryId"
                        refField = "PurchaseDeliveryNumber"

                    Case Enumerations.TransactionType.PurchaseInvoice
                        tableName = "[cr].[PurchaseInvoice]"
                        idField = "PurchaseInvoiceId"
                        refField = "PurchaseInvoiceNumber"

                    Case Enumerations.TransactionType.PurchaseReturn
                        tableName = "[cr].[PurchaseReturn]"
                        idField = "PurchaseReturnId"
                        refField = "PurchaseReturnNumber"

                    Case Enumerations.TransactionType.PurchaseCredit
                        tableName = "[cr].[PurchaseCredit]"
                        idField = "PurchaseCreditId"
                        refField = "PurchaseCreditNumber"

                    Case Enumerations.TransactionType.SalesQuote
                        tableName = "[dr].[SalesQuote]"
                        idField = "SalesQuoteId"
                        refField = "SalesQuoteNumber"

                    Case Enumerations.TransactionType.SalesOrder
                        tableName = "[dr].[SalesOrder]"
                        idField = "SalesOrderId"
                        refField = "SalesOrderNumber"

                    Case Enumerations.TransactionType.SalesDelivery
                        tableName = "[dr].[SalesDelivery]"
                        idField = "SalesDeliveryId"
                        refField = "SalesDeliveryNumber"

                    Case Enumerations.TransactionType.SalesInvoice
                        tableName = "[dr].[SalesInvoice]"
                        idField = "SalesInvoiceId"
                        refField = "SalesInvoiceNumber"

                    Case Enumerations.TransactionType.SalesReturn
                        tableName = "[dr].[SalesReturn]"
                        idField = "SalesReturnId"
                        refField = "SalesReturnNumber"

                    Case Enumerations.TransactionType.SalesCredit
                        tableName = "[dr].[SalesCredit]"
                        idField = "SalesCreditId"
                        refField = "SalesCreditNumber"

                    Case Enumerations.TransactionType.StockTransfer
                        tableName = "[ic].[Transfer]"
                        idField = "TransferId"
                        refField = "TransferNumber"

                    Case Enumerations.TransactionType.Stocktake
                        tableName = "[ic].[Stocktake]"
                        idField = "StocktakeId"
                        refField = "StocktakeNumber"

                    Case Enumerations.TransactionType.ManufactureIssue
                        tableName = "[ic].[ManufactureIssue]"
                        idField = "ManufactureIssueId"
                        refField = "ManufactureIssueNumber"

                    Case Enumerations.TransactionType.ManufactureReturn
                        tableName = "[ic].[ManufactureReturn]"
                        idField = "ManufactureReturnId"
                        refField = "ManufactureReturnNumber"

                    Case Enumerations.TransactionType.JobEstimate
                        tableName = "[jc].[JobEstimate]"
                        idField = "JobEstimateId"
                        refField = "JobEstimateNumber"

                    Case Enumerations.TransactionType.JobCost
                        tableName = "[jc].[JobCost]"
                        idField = "JobCostId"
                        refField = "JobCostNumber"

                    Case Enumerations.TransactionType.JobPreInvoice
                        tableName = "[jc].[PreInvoice]"
                        idField = "PreInvoiceId"
                        refField = "PreInvoiceNumber"

                    Case Enumerations.TransactionType.JobCostedInvoice
                        tableName = "[jc].[CostedInvoice]"
                        idField = "CostedInvoiceId"
                        refField = "CostedInvoiceNumber"
                    Case Else
                        ' Types without a mapping return at once without querying.
                        Return ""
                End Select
                ' There is no TOP clause here, so the id column is expected to be unique within
                ' its table.
                Dim sql As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @TransactionId", refField, tableName, idField)
                Dim params As New Dictionary(Of String, Object)
                params.Add("@TransactionId", transactionId)

                Return Core.Data.ScalarCommand.Execute(Of String)(sql, params)
            Catch ex As System.Exception
                ' A database or conversion failure is swallowed and gives the same empty string as
                ' an unmapped type.
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Finds documents of the target type, given as its .NET type, that are not yet posted and
        ''' have at least one line pointing back to the source transaction. Results are keyed by
        ''' header id, with the document number as the value. An unmapped type returns an empty
        ''' dictionary without a query.
        ''' </summary>
        Public Shared Function FindSavedTransaction(sourceTransactionType As Enumerations.TransactionType, transactionId As Integer, transactionType As Type) As Dictionary(Of Integer, String)
            ' The enum name, such as "SalesOrder", is matched against the SourceDocumentType
            ' column, so renaming an enum member changes which rows match.
            Dim sourceDocumentTypeId As String = sourceTransactionType.ToString()
            Dim headerEntityTableName As String = ""
            Dim lineEntityTableName As String = ""
            Dim lineNumberFldName As String = ""
            Dim idFldName As String = ""
            Dim sourceDocTypeFldName As String = ""
            Dim dicReturnPurchaseDocs = New Dictionary(Of Integer, String)
            ' Types are compared exactly, so a subclass of one of these types falls to Case Else
            ' and gets an empty result.
            Select Case transactionType
                Case GetType(Debtors.Transaction.SalesDelivery)
                    headerEntityTableName = "[dr].[SalesDelivery]"
                    lineEntityTableName = "[dr].[SalesDeliveryLine]"
                    lineNumberFldName = "SalesDeliveryNumber"
                    idFldName = "SalesDeliveryId"
                    sourceDocTypeFldName = "SourceDocumentId"
                Case GetType(Debtors.Transaction.SalesInvoice)
                    headerEntityTableName = "[dr].[SalesInvoice]"
                    lineEntityTableName = "[dr].[SalesInvoiceLine]"
                    lineNumberFldName = "SalesInvoiceNumber"
                    idFldName = "SalesInvoiceId"
                    sourceDocTypeFldName = "SourceDocumentId"
                Case GetType(Debtors.Transaction.SalesCredit)
                    headerEntityTableName = "[dr].[SalesCredit]"
                    lineEntityTableName = "[dr].[SalesCreditLine]"
                    lineNumberFldName = "SalesCreditNumber"
                    idFldName = "SalesCreditId"
                    sourceDocTypeFldName = "SourceDocumentId"
                Case GetType(Debtors.Transaction.SalesReturn)
                    headerEntityTableName = "[dr].[SalesReturn]"
                    lineEntityTableName = "[dr].[SalesReturnLine]"
                    lineNumberFldName = "SalesReturnNumber"
                    idFldName = "SalesReturnId"
                    sourceDocTypeFldName = "SourceDocumentId"
                Case GetType(Creditors.Transaction.PurchaseDelivery)
                    headerEntityTableName = "[cr].[PurchaseDelivery]"
                    lineEntityTableName = "[cr].[PurchaseDeliveryLine]"
                    lineNumberFldName = "PurchaseDeliveryNumber"
                    idFldName = "PurchaseDeliveryId"
                    sourceDocTypeFldName = "SourceDocumentId"
                Case GetType(Creditors.Transaction.PurchaseInvoice)
                    headerEntityTableName = "[cr].[PurchaseInvoice]"
                    lineEntityTableName = "[cr].[PurchaseInvoiceLine]"
                    lineNumberFldName = "PurchaseInvoiceNumber"
                    idFldName = "PurchaseInvoiceId"
                    sourceDocTypeFldName = "SourceDocumentId"
                Case GetType(Creditors.Transaction.PurchaseCredit)
                    headerEntityTableName = "[cr].[PurchaseCredit]"
                    lineEntityTableName = "[cr].[PurchaseCreditLine]"
                    lineNumberFldName = "PurchaseCreditNumber"
                    idFldName = "PurchaseCreditId"
                    sourceDocTypeFldName = "SourceDocumentId"
                Case GetType(Creditors.Transaction.PurchaseReturn)
                    headerEntityTableName = "[cr].[PurchaseReturn]"
                    lineEntityTableName = "[cr].[PurchaseReturnLine]"
                    lineNumberFldName = "PurchaseReturnNumber"
                    idFldName = "PurchaseReturnId"
                    sourceDocTypeFldName = "SourceDocumentId"
                Case GetType(Inventory.Transaction.ManufactureIssue)
                    headerEntityTableName = "[ic].[ManufactureIssue]"
                    lineEntityTableName = "[ic].[ManufactureIssueLine]"
                    lineNumberFldName = "ManufactureIssueNumber"
                    idFldName = "ManufactureIssueId"
                    sourceDocTypeFldName = "SourceOrderId"
                    ' Manufacture issue and return lines refer to the source through SourceOrderId
                    ' and are not filtered by source type, so any line with a matching
                    ' SourceOrderId counts.
                    sourceDocumentTypeId = ""
                Case GetType(Inventory.Transaction.ManufactureReturn)
                    headerEntityTableName = "[ic].[ManufactureReturn]"
                    lineEntityTableName = "[ic].[ManufactureReturnLine]"
                    lineNumberFldName = "ManufactureReturnNumber"
                    idFldName = "ManufactureReturnId"
                    sourceDocTypeFldName = "SourceOrderId"
                    sourceDocumentTypeId = ""
                Case GetType(Service.Transaction.ServiceAction)
                    headerEntityTableName = "[sv].[ServiceAction]"
                    lineEntityTableName = "[sv].[ServiceActionLine]"
                    lineNumberFldName = "ServiceActionNumber"
                    idFldName = "ServiceActionId"
                    sourceDocTypeFldName = "SourceId"
                Case Else
                    ' The dictionary is returned empty, not Nothing, so callers can test Count
                    ' without checking for null.
                    Return dicReturnPurchaseDocs
            End Select


            Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' DISTINCT folds several lines of one header into a single row, which keeps
                    ' Add from being given the same header id twice.
                    cm.CommandText = String.Format(
                    "SELECT DISTINCT HD.{0}, HD.{1}
                                FROM {2} HD
                               INNER JOIN {3} LINE
                                  ON HD.{4} = LINE.{5} 
                               WHERE LINE.{6} = @TransactionId
                                 AND HD.IsPosted = @IsPosted", idFldName, lineNumberFldName, headerEntityTableName, lineEntityTableName, idFldName, idFldName, sourceDocTypeFldName)
                    ' The source-type filter is skipped only when the type name was cleared above,
                    ' which happens for the manufacture cases.
                    If Not String.IsNullOrEmpty(sourceDocumentTypeId) Then
                        cm.CommandText = String.Format("{0} AND SourceDocumentType = @SourceDocumentType", cm.CommandText)
                        cm.Parameters.AddWithValue("@SourceDocumentType", sourceDocumentTypeId)
                    End If
                    cm.Parameters.AddWithValue("@TransactionId", transactionId)
                    ' Only documents still unposted are returned, so posted ones that came from
                    ' the same source are ignored.
                    cm.Parameters.AddWithValue("@IsPosted", False)
                    Using edr = New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
                        While edr.Read
                            ' The dictionary keeps the order in which the reader delivered the
                            ' rows, and that order is not set by the query.
                            dicReturnPurchaseDocs.Add(edr.GetInteger(idFldName), edr.GetString(lineNumberFldName))
                        End While
                    End Using
                End Using
            End Using
            Return dicReturnPurchaseDocs
        End Function

        Public Shared Function PreviewConversionReport(Report As String, ByRef Extension As String) As Byte()
            Using conMgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = conMgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Reads the stored report file and its extension from the verification log,
                    ' matching Description exactly. With several matching rows, TOP(1) without
                    ' ORDER BY takes one that the query does not fix.
                    cmd.CommandText = String.Format("SELECT TOP(1) {0},{1} FROM {2} WHERE {3} = @Report", "Data", "Extension", "[cm].[VerificationLog]", "Description")
                    cmd.Parameters.AddWithValue("@Report", Report)

                    Using edr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If edr.Read Then
                            ' Extension is written only when a row is found. When none is found
                            ' the caller's variable keeps its earlier value and the method returns
                            ' Nothing.
                            Extension = edr.GetString("Extension")
                            ' TryCast gives Nothing when the Data value is not a byte array, for
                            ' example a database NULL, so a found row can still return Nothing.
                            Return TryCast(edr.GetValue("Data"), Byte())
                        End If
                        Return Nothing
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Adds one to the trailing number, for example "PO0041" to "PO0042".
        ''' </summary>
        Public Shared Function IncrementReferenceNumber(currentReferenceNumber As String) As String
            Return IncrementReferenceNumber(currentReferenceNumber, 1)
        End Function

        ''' <summary>
        ''' Only the last run of digits changes, and only when the text ends with a digit. Leading
        ''' zeros are kept by padding to the old width. Empty text, text without a final digit, or
        ''' any failure returns the input unchanged.
        ''' </summary>
        Public Shared Function IncrementReferenceNumber(currentReferenceNumber As String, incrementAmount As Integer) As String
            Try
                ' "A12B" is returned as is because its last character is not a digit. IsNumeric is
                ' called with a single character here.
                If Not String.IsNullOrEmpty(currentReferenceNumber) AndAlso IsNumeric(currentReferenceNumber.Last) Then
                    Dim matches = System.Text.RegularExpressions.Regex.Matches(currentReferenceNumber, "(\d+)")
                    ' The last match is the trailing digit run, because the last character is
                    ' known to be a digit. For "INV2023-0099" it is "0099", so the "2023" is left
                    ' alone.
                    Dim lastNumber As String = matches(matches.Count - 1).Value
                    ' "0099" plus 1 is 100, padded to "0100", which gives "INV2023-0100". "INV999"
                    ' gives "INV1000", since padding never shortens a longer result. A digit run
                    ' too long for Decimal throws, and the catch then returns the input unchanged.
                    currentReferenceNumber = String.Format("{0}{1}", currentReferenceNumber.Substring(0, currentReferenceNumber.Length - lastNumber.Length), (Convert.ToDecimal(lastNumber) + incrementAmount).ToString.PadLeft(lastNumber.Length, Convert.ToChar("0")))
                End If
            Catch ex As System.Exception
            End Try

            Return currentReferenceNumber
        End Function

        ''' <summary>
        ''' Returns "" only when both parts are blank. When just one is blank the pattern is still
        ''' used, so "A" with "" gives "A ()".
        ''' </summary>
        Public Shared Function FormatCodeAndDescription(code As String, description As String) As String
            If String.IsNullOrWhiteSpace(code) AndAlso String.IsNullOrWhiteSpace(description) Then
                Return ""
            Else
                Return String.Format("{0} ({1})", code, description)
            End If
        End Function

        ''' <summary>
        ''' Always builds three lines: the street, then "suburb state postcode", then the country. A
        ''' blank part leaves its line empty but keeps the line breaks, so callers can rely on the
        ''' layout.
        ''' </summary>
        Public Shared Function FormatAddress(street As String, suburb As String, state As String, postCode As String, country As String) As String
            Dim sb As New System.Text.StringBuilder
            If Not String.IsNullOrWhiteSpace(street) Then
                sb.AppendLine(street)
            Else
                ' An empty line stands in for a missing street, so the suburb line stays second.
                sb.AppendLine()
            End If
            If Not String.IsNullOrWhiteSpace(suburb) Then
                ' Each of suburb and state ends with a space, so with no postcode the second line
                ' ends in a trailing space, for example "Richmond VIC ".
                sb.Append(String.Format("{0} ", suburb))
            End If
            If Not String.IsNullOrWhiteSpace(state) Then
                sb.Append(String.Format("{0} ", state))
            End If
            If Not String.IsNullOrWhiteSpace(postCode) Then
                sb.AppendLine(postCode)
            Else
                ' The line break comes from the postcode branch, so it ends line two even when the
                ' postcode is blank.
                sb.AppendLine()
            End If
            If Not String.IsNullOrWhiteSpace(country) Then
                ' The country line has no trailing newline, so the result never ends in a line
                ' break unless the country is blank.
                sb.Append(country)
            End If
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Null gives an empty string, so callers can bind a nullable hours value straight to a
        ''' text field.
        ''' </summary>
        Public Shared Function FormatHHMM(value As Decimal?) As String
            If Not value.HasValue Then
                Return ""
            Else
                Dim totalTime As Decimal = Convert.ToDecimal(value)
                ' Minutes are rounded to the nearest whole minute before they are split. For
                ' example, 1.999 hours is 119.94 minutes, which rounds to 120 and gives "02:00"
                ' rather than "01:60".
                Dim totalMinutes As Decimal = Math.Round(Math.Abs(totalTime) * 60, MidpointRounding.AwayFromZero)
                Dim hours As Decimal = Math.Truncate(totalMinutes / 60)
                ' Decimal hours become HH:MM, for example 1.5 gives "01:30" and 1.25 gives
                ' "01:15". The sign is applied once to the whole value, so -1.5 gives "-01:30".
                Dim minutes As Decimal = totalMinutes - hours * 60

                ' The minus sign is added only when at least one rounded minute remains, so -0.001
                ' gives "00:00" and not "-00:00". Hours over 99 simply get more digits, for
                ' example 100.5 gives "100:30".
                Return String.Format("{0}{1:00}:{2:00}", If(totalTime < 0 AndAlso totalMinutes > 0, "-", ""), hours, minutes)
            End If
        End Function

        ''' <summary>
        ''' Shortens a screen name for display according to its group and subgroup. Each Replace
        ''' changes every occurrence, and an unknown group only gets the Casefile change.
        ''' </summary>
        Public Shared Function TrimName(name As String, group As String, subGroup As String) As String
            ' This runs for every group, before the group rules, so those rules see "Case File".
            name = name.Replace("Casefile", "Case File")
            If group = "Maintenance" Then
                name = name.Replace(" Dock View", "")
            End If
            If group = "Transaction" Then
                name = name.Replace(" Form", "")
            End If

            If group = "Enquiry" Then
                name = name.Replace(" Viewer", "")
                name = name.Replace(" History", "")
                name = name.Replace("Time Sheet", "Timesheet")
                ' Every "Invoice" becomes "Invoice & Credit", so "Sales Invoice" in the Debtors
                ' subgroup becomes "Invoice & Credit" once "Sales " is removed below.
                name = name.Replace("Invoice", "Invoice & Credit")
                name = name.Replace("Delivery", "Delivery & Return")
                Select Case subGroup
                    Case "Account"
                        name = name.Replace("Account ", "")
                    Case "Creditors"
                        name = name.Replace("Purchase ", "")
                    Case "Debtors"
                        name = name.Replace("Sales ", "")
                    Case "Fixed Assets"
                        name = name.Replace("Fixed Asset ", "")
                    Case "Jobs"
                        name = name.Replace("Job ", "")
                    Case "Product", "Structured Product"
                        If name <> "Product" Then
                            name = name.Replace("Product ", "")
                        End If
                    Case "Project"
                        If name <> "Project" Then
                            name = name.Replace("Project ", "")
                        End If
                    Case "Service Item"
                        name = name.Replace("Service Item ", "")
                    Case "Service Model"
                        name = name.Replace("Service Model ", "")
                    Case "Service Request"
                        name = name.Replace("Service Request ", "")
                End Select
            End If

            If group = "Report" Then
                ' Longer suffixes are removed first. If " Form" ran first, "Stock List Report
                ' Form" would become "Stock List Report" and the longer patterns could no longer
                ' match.
                name = name.Replace(" List Report Form", "")
                name = name.Replace(" Report Form", "")
                name = name.Replace(" Report View", "")
                name = name.Replace(" Form", "")
                name = name.Replace(" Grid", "")
            End If

            If group = "Administration" Then
                ' Both spellings are turned into " Lookup", so "Tax Look Up Edit" and "Tax Lookup
                ' Edit" both become "Tax Lookup".
                name = name.Replace(" Look Up Edit", " Lookup")
                name = name.Replace(" Lookup Edit", " Lookup")
                name = name.Replace("Repository Item ", "")
            End If

            Return name
        End Function

        ''' <summary>
        ''' Writes the bytes to a named file in the user's temp folder and returns its full path.
        ''' Any existing file with that name is overwritten.
        ''' </summary>
        Public Shared Function CreateFile(ByVal fileNameWithoutExtension As String, ByVal fileData() As Byte, ByVal extension As String) As String
            ' All dots are removed from the extension, so ".pdf" and "pdf" both give "name.pdf".
            ' The name itself is used as given, and RemoveInvalidFileNameChars can clean it first.
            Dim tempFile = System.IO.Path.Combine(System.IO.Path.GetTempPath(), String.Format("{0}.{1}", fileNameWithoutExtension, extension.Replace(".", "")))
            System.IO.File.WriteAllBytes(tempFile, fileData)
            Return tempFile
        End Function

        Public Shared Function CreateFile(ByVal fileData() As Byte, ByVal extension As String) As String
            ' The extension must be given without a dot, since one is added here. GetTempFileName
            ' also creates an empty .tmp file, which is removed once the data is written to the
            ' renamed path.
            Dim tempName = System.IO.Path.GetTempFileName()
            ' Replace acts on ".tmp" with its dot, so a temp name like "tmpA1B2.tmp" becomes
            ' "tmpA1B2.pdf" and the "tmp" prefix is kept.
            Dim tempFile = tempName.Replace(".tmp", String.Format(".{0}", extension))
            System.IO.File.WriteAllBytes(tempFile, fileData)
            ' When the extension is "tmp" the two paths are the same, and deleting would remove
            ' the file that was just written, so the delete is skipped.
            If Not String.Equals(tempName, tempFile, StringComparison.OrdinalIgnoreCase) Then
                System.IO.File.Delete(tempName)
            End If
            Return tempFile
        End Function

        ''' <summary>
        ''' Reads the whole file into memory. The file is opened for reading only, and the stream is
        ''' closed when the Using blocks end.
        ''' </summary>
        Public Shared Function ConvertFileToByteArray(filename As String) As Byte()
            Using fs As New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Using br As New System.IO.BinaryReader(fs)
                    ' The length comes from FileInfo, and a file larger than Integer.MaxValue
                    ' bytes makes CInt throw OverflowException.
                    Return br.ReadBytes(CInt(New System.IO.FileInfo(filename).Length))
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Removes every character the current platform forbids in file names. For example, "Q1/Q2
        ''' Report" becomes "Q1Q2 Report", since '/' is invalid on every platform.
        ''' </summary>
        Public Shared Function RemoveInvalidFileNameChars(fileName As String) As String
            ' The invalid characters are escaped and wrapped in one character class, so a single
            ' Replace call removes all of them.
            Dim r = New System.Text.RegularExpressions.Regex(String.Format("[{0}]", System.Text.RegularExpressions.Regex.Escape(New String(System.IO.Path.GetInvalidFileNameChars))))
            Return r.Replace(fileName, String.Empty)
        End Function
    End Class

End Namespace
