' Models a fixed asset journal as a CSLA business object: a header holding a description and
' copy-forward options over a list of journal lines, each posting one fixed asset and book. Lines
' reach the list by hand entry or through ImportTransactionLines, which validates a DataTable row
' by row and leaves failing rows in it with an Error column. On processing, DoProcess checks
' rules, marks every line dirty and saves with the posted flag, while the overridden posting
' properties derive fixed asset ledger, general ledger and bank postings from the lines.
' DoCheckRulesWithLocking locks the distinct assets in the database before the base rule check
' runs. Persistence goes through stored procedures, with DoInsertUpdate writing the header first
' and then its child lines.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.ComponentModel

Namespace FixedAssets.Transaction
    <Serializable()>
    Partial Public NotInheritable Class FixedAssetJournal
        Inherits CalvefenTransactionBase(Of FixedAssetJournal, FixedAssetJournalLineList, FixedAssetJournalLine)
        Implements IFixedAssetJournalTransaction, ITransactionDocument, ICloneAsNew

#Region "Properties"
        ''' <summary>
        ''' Registered CSLA properties backing the header. The four copy and increment flags are all
        ''' loaded as False on create and read from the stored record on fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _CopyPreviousLinesDateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDate)
        Private Shared ReadOnly _CopyPreviousLinesDescriptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDescription)
        Private Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesReference)
        Private Shared ReadOnly _IncrementReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncrementReference)

#Region "Id"

        ''' <summary>
        ''' Set only by LoadProperty: GetNextId on create or clone, the stored key on fetch, and the
        ''' output parameter after a first insert.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region "TransactionType"
        ''' <summary>
        ''' Fixed to FixedAssetJournal; the value is stamped on every fixed asset and bank posting
        ''' built below.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType As Enumerations.TransactionType
            Get
                Return Enumerations.TransactionType.FixedAssetJournal
            End Get
        End Property
#End Region

#Region "FixedAssetJournalNumber"

        ''' <summary>
        ''' Kept as a pass-through so callers using the older name still read and write the shared
        ''' TransactionNumber.
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Property FixedAssetJournalNumber() As String
            Get
                Return TransactionNumber
            End Get
            Set(ByVal value As String)
                TransactionNumber = value
            End Set
        End Property

#End Region

#Region "Description"

        <StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

#End Region

#Region "CopyPrevioustLinesDescription"

        ''' <summary>
        ''' When True, new lines are meant to take the description of the previous line; the value
        ''' round-trips through the merge and get procedures.
        ''' </summary>
        Public Property CopyPreviousLinesDescription As Boolean Implements IFixedAssetJournalTransaction.CopyPreviousLinesDescription
            Get
                Return GetProperty(_CopyPreviousLinesDescriptionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CopyPreviousLinesDescriptionProperty, value)
            End Set
        End Property

#End Region

#Region "CopyPrevioustLinesReference"

        ''' <summary>
        ''' Also gates IncrementReference: CanWriteProperty makes that flag read-only while this is
        ''' False, and IncrementReferenceAllowed clears it on save.
        ''' </summary>
        Public Property CopyPreviousLinesReference As Boolean Implements IFixedAssetJournalTransaction.CopyPreviousLinesReference
            Get
                Return GetProperty(_CopyPreviousLinesReferenceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CopyPreviousLinesReferenceProperty, value)
            End Set
        End Property

#End Region

#Region "CopyPreviousLinesDate"

        Public Property CopyPreviousLinesDate As Boolean Implements IFixedAssetJournalTransaction.CopyPreviousLinesDate
            Get
                Return GetProperty(_CopyPreviousLinesDateProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CopyPreviousLinesDateProperty, value)
            End Set
        End Property

#End Region

#Region "IncrementReference"

        ''' <summary>
        ''' Only writable and only kept on save while CopyPreviousLinesReference is True.
        ''' </summary>
        Public Property IncrementReference As Boolean Implements IFixedAssetJournalTransaction.IncrementReference
            Get
                Return GetProperty(_IncrementReferenceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncrementReferenceProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region "Methods"

#Region "Overrides"

        ''' <summary>
        ''' Collects each distinct transaction date of the lines that post to the general ledger;
        ''' lines with GeneralLedgerTakeUp off add no date. Two GL lines dated on the same day yield
        ''' one entry, since Contains blocks repeats.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck() As IEnumerable(Of Date)
            Get
                Dim result As New List(Of Date)
                For Each line As ITransactionLine In Lines
                    ' The type test skips any item in Lines that is not a FixedAssetJournalLine
                    ' instead of failing the cast.
                    If TypeOf line Is FixedAssetJournalLine Then
                        With DirectCast(line, FixedAssetJournalLine)
                            If .GeneralLedgerTakeUp AndAlso Not result.Contains(.TransactionDate) Then
                                result.Add(.TransactionDate)
                            End If
                        End With
                    End If
                Next
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Drops lines that still have no fixed asset (FixedAsset = 0), which are taken to be blank
        ''' rows.
        ''' </summary>
        Public Overrides Sub ClearNewLines()
            Dim restoreRLEs As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                ' ToList takes a snapshot first so removing items does not disturb the
                ' enumeration; list change events stay off during the removals and the Finally
                ' restores their earlier state even if a removal throws.
                Lines.Where(Function(obj) obj.FixedAsset = 0).ToList().ForEach(Sub(obj) Lines.Remove(obj))
            Finally
                Lines.RaiseListChangedEvents = restoreRLEs
            End Try
        End Sub

        ''' <summary>
        ''' Builds a one-column table of asset ids and hands it to the lock procedure before the
        ''' base class checks rules, so the locks are taken first. Distinct means three lines on the
        ''' same asset send that id once.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()

            Dim fixedAssetIds As New DataTable
            fixedAssetIds.Columns.Add("FixedAssetId", GetType(Integer))
            For Each assetId As Integer In Lines.Select(Of Integer)(Function(obj) obj.FixedAsset).Distinct()
                fixedAssetIds.Rows.Add(assetId)
            Next

            ScalarCommand.ExecuteNonQuery("[fa].[lockFixedAssetProcessing]", New Dictionary(Of String, Object) From
                  {
                    {"@FixedAssets", fixedAssetIds}
                  }, False)

            MyBase.DoCheckRulesWithLocking()

        End Sub

        ''' <summary>
        ''' Base postings are added first, then each line appends its own general ledger postings to
        ''' the same shared list.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))

            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            For Each line As FixedAssetJournalLine In Lines
                line.AddGeneralLedgerPostings(AutoPostings, Postings)
            Next

        End Sub


        ''' <summary>
        ''' Builds bank ledger postings only for lines that post to the general ledger, use an
        ''' acquisition, appreciation or write-down method, and hit a bank or credit-card account.
        ''' Any other line contributes nothing.
        ''' </summary>
        Protected Overrides ReadOnly Property BankPostings() As IEnumerable(Of IPostBKTransactionLine)
            Get
                Dim result As New List(Of IPostBKTransactionLine)
                For Each line As FixedAssetJournalLine In Lines
                    If line.GeneralLedgerTakeUp Then

                        ' Only acquisition, appreciation and write-down lines move money through a bank
                        ' or credit-card account. Every other posting method produces no bank
                        ' posting.
                        If (line.PostingMethod = FixedAssetPostingMethod.Acquisition OrElse line.PostingMethod = FixedAssetPostingMethod.Appreciation OrElse line.PostingMethod = FixedAssetPostingMethod.WriteDown) Then

                            ' The bank account detail is fetched only after the account type shows
                            ' bank or credit card.
                            If line.AccountDetails.AccountType.IsBank OrElse line.AccountDetails.AccountType.IsCreditCard Then

                                Dim bankAccount As BankAccountDetailInfo = BankAccountDetailInfo.GetObject(line.Account)

                                ' Credit-card accounts and bank accounts in the base currency
                                ' receive the line amounts unchanged. A negative debit or credit
                                ' is sent as 0.
                                If line.AccountDetails.AccountType.IsCreditCard OrElse (line.AccountDetails.AccountType.IsBank AndAlso bankAccount.Currency.IsBaseCurrency) Then

                                    result.Add(BKPosting.NewObject(bankAccount.Id,
                                                                   line.Id,
                                                                   Me.Id,
                                                                   Me.TransactionType,
                                                                   If(line.Debit > 0, line.Debit, 0),
                                                                   If(line.Credit > 0, line.Credit, 0),
                                                                   line.Description,
                                                                   line.Reference,
                                                                   "FA Journal",
                                                                   line.TransactionDate,
                                                                   TransactionType,
                                                                   True))

                                Else
                                    ' Foreign-currency bank accounts get the amounts converted at
                                    ' the account's exchange rate and rounded to the currency's
                                    ' decimals, midpoint away from zero. Debit 250 at rate 0.8333
                                    ' with 2 decimals gives 208.325, which rounds to 208.33.
                                    If line.AccountDetails.AccountType.IsBank Then

                                        If Not bankAccount.Currency.IsBaseCurrency Then

                                            result.Add(BKPosting.NewObject(bankAccount.Id,
                                                                           line.Id,
                                                                           Me.Id,
                                                                           Me.TransactionType,
                                                                           If(line.Debit > 0, Math.Round(line.Debit * bankAccount.ExchangeRate, bankAccount.Currency.Decimals, MidpointRounding.AwayFromZero), 0),
                                                                           If(line.Credit > 0, Math.Round(line.Credit * bankAccount.ExchangeRate, bankAccount.Currency.Decimals, MidpointRounding.AwayFromZero), 0),
                                                                           line.Description,
                                                                           line.Reference,
                                                                           "FA Journal",
                                                                           line.TransactionDate,
                                                                           Me.TransactionType,
                                                                           True))
                                        End If

                                    End If
                                End If

                            End If

                        End If


                    End If
                Next
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Every line yields one fixed asset ledger posting carrying the journal's
        ''' TransactionNumber and type, whether or not it posts to the general ledger.
        ''' </summary>
        Protected Overrides ReadOnly Property FixedAssetLedgerPostings() As IEnumerable(Of IPostFATransactionLine)
            Get
                Dim result As New List(Of IPostFATransactionLine)
                Dim extraRecords As List(Of FAPosting)
                For Each line As FixedAssetJournalLine In Lines
                    result.Add(FAPosting.NewObject(line.FixedAsset, line.DepreciationBook, line.PostingMethod, line.Debit, line.Credit, line.Description, TransactionNumber, line.Reference, line.TransactionDate, line.Id, TransactionType))
                    ' Disposal lines may carry extra records from ExtraDisposalRecords, appended
                    ' right after that line's own posting.
                    If line.PostingMethod = FixedAssetPostingMethod.Disposal Then
                        extraRecords = line.ExtraDisposalRecords
                        If extraRecords.Count > 0 Then
                            result.AddRange(extraRecords)
                        End If
                    End If
                Next
                Return result
            End Get
        End Property


        ''' <summary>
        ''' Processing path: rules are checked in the OnUpdate state, then every line is marked
        ''' dirty so UpdateChildren writes all of them, and the header is saved with IsPosted True,
        ''' which also sends the batch and sequence numbers.
        ''' </summary>
        Protected Overrides Sub DoProcess()
            Me.CheckRules(ValidationRuleState.OnUpdate)

            ' ConvertAll views each line through ITransactionLine to reach IsDirty and
            ' MarkAsDirty; lines already dirty are left alone.
            Me.Lines.ToList.ConvertAll(Of ITransactionLine)(Function(obj) obj).ForEach(
                                         Sub(obj)
                                             If Not obj.IsDirty Then obj.MarkAsDirty()
                                         End Sub)

            Me.DoInsertUpdate(True)
        End Sub

        ''' <summary>
        ''' Only forwards to the base handler; no journal-specific reaction to child changes is made
        ''' here.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
        End Sub

#Region "IImportTransaction"

        ''' <summary>
        ''' Import is allowed when the journal is unprocessed, or processed with
        ''' AllowWriteAfterProcess set, and in both cases only if Lines itself is writable. AndAlso
        ''' binds tighter than OrElse, so the first part reads (AllowWriteAfterProcess And
        ''' IsProcessed) Or Not IsProcessed.
        ''' </summary>
        Public Overrides ReadOnly Property CanImportTransactionLines As Boolean
            Get
                Return (Me.AllowWriteAfterProcess AndAlso Me.IsProcessed OrElse Not Me.IsProcessed) AndAlso CanWriteProperty("Lines")
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty table with the column names and types the importer reads.
        ''' ValidateDataTable also accepts AccountNumber, Date, FixedAssetCode and
        ''' DepreciationBookCode and renames them to these names.
        ''' </summary>
        Public Overrides Function ImportTransactionLinesLayout() As DataTable
            Dim result As New DataTable
            With result
                .Columns.Add("FixedAsset", GetType(String))
                .Columns.Add("DepreciationBook", GetType(String))
                .Columns.Add("PostingMethod", GetType(String))
                .Columns.Add("Description", GetType(String))
                .Columns.Add("Reference", GetType(String))
                .Columns.Add("TransactionDate", GetType(Date))
                .Columns.Add("PostToGL", GetType(Boolean))
                .Columns.Add("Account", GetType(String))
                .Columns.Add("Debit", GetType(Decimal))
                .Columns.Add("Credit", GetType(Decimal))
                .Columns.Add("Project", GetType(String))
                .Columns.Add("AnalysisCode", GetType(String))
            End With
            Return result
        End Function

        ''' <summary>
        ''' Renames the accepted alternative headings in place on the caller's table, then checks
        ''' the three required columns. Missing names are gathered with a trailing comma that
        ''' Substring trims off: if FixedAsset and PostingMethod are absent, the message lists
        ''' "FixedAsset,PostingMethod".
        ''' </summary>
        Private Sub ValidateDataTable(ByVal lines As DataTable)

            Dim col = lines.Columns
            Dim missingColumns As String = ""

            If col.Contains("AccountNumber") Then
                col("AccountNumber").ColumnName = "Account"
            End If
            If col.Contains("Date") Then
                col("Date").ColumnName = "TransactionDate"
            End If
            If col.Contains("FixedAssetCode") Then
                col("FixedAssetCode").ColumnName = "FixedAsset"
            End If
            If col.Contains("DepreciationBookCode") Then
                col("DepreciationBookCode").ColumnName = "DepreciationBook"
            End If

            If Not col.Contains("FixedAsset") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "FixedAsset")
            End If
            If Not col.Contains("DepreciationBook") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "DepreciationBook")
            End If
            If Not col.Contains("PostingMethod") Then
                missingColumns = String.Format("{0}{1},", missingColumns, "PostingMethod")
            End If

            If Not String.IsNullOrWhiteSpace(missingColumns) Then
                Throw New System.Exception(String.Format("Error in import file.{0} The following required column(s) could not be found : {1}", Environment.NewLine, missingColumns.Substring(0, missingColumns.Length - 1)))
            End If
        End Sub

        ''' <summary>
        ''' Imports rows as new lines. A row imports only if every field parses and can be written;
        ''' successful rows are removed from the caller's table, and failing rows stay with their
        ''' messages in an added Error column. A missing required column throws before any row is
        ''' read. When CanImportTransactionLines is False the method does nothing.
        ''' </summary>
        Public Overrides Sub ImportTransactionLines(ByVal transactionLines As System.Data.DataTable)
            If CanImportTransactionLines Then

                ValidateDataTable(transactionLines)

                ' Lookup dictionaries are loaded once per import and resolve the code text in each
                ' row to an id.
                Dim fixedAssetDict = FixedAssetLookupInfoList.GetDictionary()
                Dim booksDict = DepreciationBookLookupInfoList.GetDictionary()
                Dim accountDict = AccountLookupInfoList.GetDictionary()
                Dim projectDict = ProjectLookupInfoList.GetDictionary()
                Dim costValueDict = AnalysisCodeLookupInfoList.GetDictionary()

                ' Adding this column means the caller's table cannot already have an Error column.
                Dim errorColumn As New DataColumn("Error", GetType(String))
                transactionLines.Columns.Add(errorColumn)

                ' Tracks the row index in the table. Rows that import are deleted, so the next row
                ' moves into the same index; only a failing row advances i. If rows 0 and 2 fail
                ' and row 1 succeeds, the table ends as the two failing rows with i = 2.
                Dim i As Integer = 0

                ' List change events stay off during the loop so each AddNew and Remove does not
                ' notify; the Finally restores them and raises one change for Lines.
                Dim restoreRLEs As Boolean = Lines.RaiseListChangedEvents
                Try
                    Lines.RaiseListChangedEvents = False
                    Dim line As FixedAssetJournalLine = Nothing

                    Using vdr As New ExtendedSafeDataReader(transactionLines.CreateDataReader)
                        While vdr.Read

                            ' Each row starts with an empty buffer. Every Parse call appends its
                            ' own error text to it, and any text at all marks the row as failed.
                            Dim sb As New Text.StringBuilder
                            sb.Clear()

                            Try

                                Dim fixedAssetError As String = ""
                                ' FixedAsset, DepreciationBook and PostingMethod are parsed with
                                ' the trailing True flag, and those are the same three columns
                                ' ValidateDataTable requires.
                                Dim fixedAsset = vdr.ParseInteger("FixedAsset", sb, fixedAssetDict, fixedAssetError, True)

                                Dim depreciationBookError As String = ""
                                Dim depreciationBook = vdr.ParseInteger("DepreciationBook", sb, booksDict, depreciationBookError, True)

                                Dim postingMethodError As String = ""
                                Dim postingMethod = vdr.ParseEnum(Of FixedAssetPostingMethod?)("PostingMethod", sb, postingMethodError, True)

                                Dim accountError As String = ""
                                Dim account = vdr.ParseInteger("Account", sb, accountDict, accountError)
                                Dim description = vdr.ParseString("Description", sb)
                                Dim reference = vdr.ParseString("Reference", sb)
                                Dim debit = vdr.ParseDecimal("Debit", sb)
                                Dim credit = vdr.ParseDecimal("Credit", sb)
                                Dim postToGL = vdr.ParseBoolean("PostToGL", sb)
                                ' The string declared before each lookup parse is passed with the
                                ' parsed value to CheckReadOnly in the same way as fixedAssetError
                                ' and the other error strings.
                                Dim projectId As String = "" : Dim project = vdr.ParseInteger("Project", sb, projectDict, projectId)
                                Dim costCode As String = "" : Dim costCenter = vdr.ParseInteger("AnalysisCode", sb, costValueDict, costCode)
                                Dim transactionDate = vdr.ParseDate("TransactionDate", sb)
                                ' A line is created only when no field failed to parse. Otherwise
                                ' the row falls through to the error write below.
                                If sb.Length <= 0 Then

                                    Try

                                        ' Cleared before AddNew so that if AddNew throws, the
                                        ' Catch removes nothing instead of the line kept from an
                                        ' earlier row.
                                        line = Nothing
                                        line = Lines.AddNew()

                                        ' Each value is assigned only when CheckReadOnly lets it
                                        ' through; a field it rejects leaves the property unset
                                        ' and adds text to sb.
                                        If CommonCommands.CheckReadOnly(sb, "FixedAsset", line, fixedAsset, fixedAssetError) Then
                                            line.FixedAsset = fixedAsset.Value
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "DepreciationBook", line, depreciationBook, depreciationBookError) Then
                                            line.DepreciationBook = depreciationBook.Value
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "PostingMethod", line, postingMethod, postingMethodError) Then
                                            line.PostingMethod = postingMethod.Value
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "Reference", line, reference) Then
                                            line.Reference = reference
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "Description", line, description) Then
                                            line.Description = description
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "Debit", line, debit) Then
                                            line.Debit = debit.Value
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "Credit", line, credit) Then
                                            line.Credit = credit.Value
                                        End If

                                        ' The import column PostToGL maps to the
                                        ' GeneralLedgerTakeUp property, so both names are handed
                                        ' to CheckReadOnly.
                                        If CommonCommands.CheckReadOnly(sb, "PostToGL", line, postToGL, "", "GeneralLedgerTakeUp") Then
                                            line.GeneralLedgerTakeUp = postToGL.Value
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "Account", line, account, accountError) Then
                                            line.Account = account.Value
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "TransactionDate", line, transactionDate) Then
                                            line.TransactionDate = transactionDate.Value
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "Project", line, project, projectId) Then
                                            line.Project = project.Value
                                        End If

                                        If CommonCommands.CheckReadOnly(sb, "AnalysisCode", line, costCenter, costCode) Then
                                            line.AnalysisCode = costCenter.Value
                                        End If

                                        ' A line with no errors stays in Lines and its source row
                                        ' is removed. Otherwise the half-filled line is taken back
                                        ' out and the row keeps its errors.
                                        If sb.Length = 0 Then
                                            transactionLines.Rows.RemoveAt(i)
                                        Else
                                            Lines.Remove(line)
                                        End If

                                    Catch ex As System.Exception
                                        ' Any exception while filling the line discards that line
                                        ' and records the message against the row.
                                        Lines.Remove(line)
                                        sb.AppendLine(ex.Message)
                                    End Try

                                End If
                            Catch ex As System.Exception
                                ' Catches failures in the parsing steps so one bad row does not
                                ' stop the rest of the import.
                                sb.AppendLine(ex.Message)
                            End Try

                            If sb.Length > 0 Then
                                transactionLines.Rows(i)(errorColumn) = sb.ToString()
                                i = i + 1
                            End If

                        End While
                    End Using
                Finally
                    Lines.RaiseListChangedEvents = restoreRLEs
                    ' Raised once here because the per-item list notifications were suppressed
                    ' during the loop.
                    PropertyHasChanged(_LinesProperty.Name)
                End Try
                ' Commits the edit level after the import.
                MyBase.ApplyEdit()
            End If
        End Sub

#End Region

        ''' <summary>
        ''' IncrementReference is read-only while CopyPreviousLinesReference is False; every other
        ''' property defers to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_IncrementReferenceProperty.Name) AndAlso CopyPreviousLinesReference = False Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region "Validation"

        ''' <summary>
        ''' Adds two rules to the base set: one rejects a duplicate automatic number against the
        ''' stored journal numbers, and one keeps IncrementReference in step with
        ''' CopyPreviousLinesReference.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of FixedAssetJournal, NoAutoNumberDuplicatesAllowedArgs)(
                AddressOf NoDuplicateAutoTransactionNumberAllowed,
                New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[fa].[FixedAssetJournal]", "FixedAssetJournalNumber", "FixedAssetJournalId", Nothing))

            ValidationRules.AddRule(Of FixedAssetJournal)(AddressOf IncrementReferenceAllowed, _CopyPreviousLinesReferenceProperty)
        End Sub

        ''' <summary>
        ''' Never breaks. Outside the OnSave state it does nothing; on save it loads False into
        ''' IncrementReference when copying the previous reference is off. LoadProperty bypasses
        ''' CanWriteProperty, which would otherwise block the write.
        ''' </summary>
        Private Shared Function IncrementReferenceAllowed(target As FixedAssetJournal, e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnSave Then
                Return True
            End If

            If Not target.CopyPreviousLinesReference Then
                target.LoadProperty(_IncrementReferenceProperty, False)
            End If

            Return True

        End Function

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Private so instances come only from the data portal factories.
        ''' </summary>
        Private Sub New()
            'prevent direct creation
        End Sub

#End Region

#Region "Factory Methods"


        ''' <summary>
        ''' Resolves a journal number to its id with a parameterised scalar query, then loads it
        ''' through the id overload. An unknown number throws DoesNotExistException instead of
        ''' returning Nothing.
        ''' </summary>
        Public Shared Function GetObject(ByVal sourceObject As ITransaction,
                                         ByVal transactionNumber As String) As FixedAssetJournal

            Dim FixedAssetJournalId As Integer? = ScalarCommand.Execute(Of Integer?)(
                                       String.Format(
                                       "SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber",
                                        "FixedAssetJournalId",
                                        "[fa].[FixedAssetJournal]",
                                        "FixedAssetJournalNumber"), "@TransactionNumber", transactionNumber)

            If FixedAssetJournalId.HasValue Then
                Return GetObject(sourceObject, FixedAssetJournalId.Value)
            Else
                Throw New DoesNotExistException(GetType(FixedAssetJournal))
            End If

        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' A new journal gets a provisional id from GetNextId, an empty line list and all copy and
        ''' increment flags False before the base create runs.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_LinesProperty, FixedAssetJournalLineList.NewList)
            LoadProperty(_CopyPreviousLinesDescriptionProperty, False)
            LoadProperty(_CopyPreviousLinesReferenceProperty, False)
            LoadProperty(_CopyPreviousLinesDateProperty, False)
            LoadProperty(_IncrementReferenceProperty, False)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' The procedure returns the header in its first result set and the lines in the next. An
        ''' id with no header row throws DoesNotExistException.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAssetJournal, Integer))
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[fa].[getFixedAssetJournal]"
                    cm.Parameters.AddWithValue("@FixedAssetJournalId", criteria.Value)
                    Using sdr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        If sdr.Read Then
                            With sdr
                                LoadProperty(_IdProperty, .GetInteger("FixedAssetJournalId"))
                                LoadProperty(_TransactionNumberProperty, .GetString("FixedAssetJournalNumber"))
                                ' IsAutomatic is set from the current UseAutomaticNumbering
                                ' setting, not from the stored record.
                                If UseAutomaticNumbering Then
                                    LoadProperty(_IsAutomaticProperty, True)
                                End If
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_CopyPreviousLinesDescriptionProperty, .GetBoolean("CopyPreviousLinesDescription"))
                                LoadProperty(_CopyPreviousLinesReferenceProperty, .GetBoolean("CopyPreviousLinesReference"))
                                LoadProperty(_CopyPreviousLinesDateProperty, .GetBoolean("CopyPreviousLinesDate"))
                                LoadProperty(_IncrementReferenceProperty, .GetBoolean("IncrementReference"))
                                ' A journal stored as posted is marked processed, which
                                ' CanImportTransactionLines reads above.
                                If .GetBoolean("IsPosted") Then
                                    MarkProcessed()
                                End If
                                Me._CreatedBy = .GetString("CreatedBy")
                                Me._CreationDateTime = .GetDateTime("CreatedOn")
                                Me._LastModifiedBy = .GetString("LastModifiedBy")
                                Me._LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                ' Moves the shared reader to the line rows; the line list reads
                                ' them from the same reader.
                                .NextResult()
                                LoadProperty(_LinesProperty, FixedAssetJournalLineList.GetList(sdr))

                                ' Rules run only after the lines are loaded, in the OnFetch state,
                                ' so IncrementReferenceAllowed leaves the flags as stored.
                                CheckRules(ValidationRuleState.OnFetch)
                            End With
                        Else
                            Throw New DoesNotExistException(Me.GetType)
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Ordinary saves run inside a transaction scope and always send IsPosted False; only
        ''' DoProcess saves as posted.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate(False)
        End Sub

        ''' <summary>
        ''' The log entry is written before the delete procedure runs, inside the same transaction
        ''' scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of FixedAssetJournal, Integer))
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[fa].[deleteFixedAssetJournal]"
                    With cm
                        .Parameters.AddWithValue("@FixedAssetJournalId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves the header through one merge procedure for insert, update and post, then saves the
        ''' child lines. Id and LastModifiedOn go in and come back as output values.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[fa].[mergeFixedAssetJournal]"
                    With cm
                        Dim pId = .Parameters.AddWithValue("@FixedAssetJournalId", Me.Id)
                        pId.Direction = ParameterDirection.InputOutput
                        Dim pLastModified = .Parameters.AddWithValue("@LastModifiedOn", Date.Now)
                        pLastModified.Direction = ParameterDirection.InputOutput

                        ' A new automatic journal takes its number from TransactionAutoNumber only
                        ' here, just before the first write; an existing journal keeps its number.
                        If Me.IsAutomatic AndAlso Me.IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                        .Parameters.AddWithValue("@FixedAssetJournalNumber", Me.TransactionNumber)
                        .Parameters.AddWithValue("@Description", Me.Description)
                        .Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                        .Parameters.AddWithValue("@IsPosted", IsPosted)
                        .Parameters.AddWithValue("@CopyPreviousLinesDescription", Me.CopyPreviousLinesDescription)
                        .Parameters.AddWithValue("@CopyPreviousLinesReference", Me.CopyPreviousLinesReference)
                        .Parameters.AddWithValue("@CopyPreviousLinesDate", Me.CopyPreviousLinesDate)
                        .Parameters.AddWithValue("@IncrementReference", Me.IncrementReference)
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        ' Batch and sequence numbers are sent only when posting.
                        If IsPosted Then
                            .Parameters.AddWithValue("@BatchNo", Me.BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", Me.SequenceNo)
                        End If

                        .ExecuteNonQuery()
                        Me._LastModifiedBy = Principal.CurrentPrincipal().UserName
                        ' The stored modification time is taken from the output parameter, not
                        ' from the Date.Now value sent in.
                        Me._LastModifiedDateTime = Convert.ToDateTime(pLastModified.Value)

                        ' Still IsNew at this point, since UpdateChildren has not yet run. A first
                        ' insert takes its real id from the output parameter, and creation audit
                        ' fields copy the modification values.
                        If Me.IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                            Me._CreatedBy = Me._LastModifiedBy
                            Me._CreationDateTime = Me._LastModifiedDateTime
                        End If

                        ' Posting logs a Process action; otherwise IsNew picks Create or Update.
                        If IsPosted Then
                            ApplicationLog.WriteEntry(Me.Id, Me.GetType, ApplicationLogAction.Process)
                        Else
                            ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                        End If

                        ' Children are saved last, after the header write and the id load above.
                        FieldManager.UpdateChildren(Me)

                    End With
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region "ITransactionDocument Implementation"

        ''' <summary>
        ''' The journal exposes no header account through this interface and always returns 0.
        ''' </summary>
        Private ReadOnly Property ITranDoc_AccountId() As Integer Implements ITransactionDocument.AccountId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITranDoc_SourceTransactionType() As TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Returns the journal's Id, and TransactionReference below returns its TransactionNumber.
        ''' </summary>
        Private ReadOnly Property ITranDoc_TransactionId() As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property ITranDoc_TransactionReference() As String Implements ITransactionDocument.TransactionReference
            Get
                Return Me.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property ITranDoc_TransactionType() As TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

#End Region

#Region "ICloneAsNew Implementation"

        ''' <summary>
        ''' Turns a loaded journal into a new one: it is marked new, given a fresh id, and its
        ''' number reset to the auto-number default text or to empty. The line list is left as it
        ''' is. Rules rerun in the OnFetch state.
        ''' </summary>
        Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MyBase.MarkNew()
            LoadProperty(_IdProperty, GetNextId)
            If UseAutomaticNumbering Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText())
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TransactionNumberProperty, String.Empty)
            End If
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

#End Region

        Public Class ImportFormat
        End Class

    End Class

End Namespace
