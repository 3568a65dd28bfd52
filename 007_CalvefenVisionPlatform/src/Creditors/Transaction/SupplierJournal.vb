' Models a creditor journal whose lines each move an amount between a supplier and a general
' ledger account, saving it through the cr schema stored procedures and turning it into ledger
' postings when processed. A new journal gets its defaults in DataPortal_Create. DataPortal_Fetch
' reads a header result set and then the line rows. Insert, Update and DoProcess all go through
' DoInsertUpdate and differ only in the posted flag. Posting collects general ledger entries from
' each line, one creditor posting per line, and bank postings for lines on bank or credit card
' accounts. Lines can be bulk-imported from a DataTable, where loaded rows are removed and
' rejected rows stay behind with an Error column.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Csla
Imports Csla.Data

Namespace Creditors.Transaction

    ''' <summary>
    ''' Serializable CSLA object for the journal header; the lines live in a
    ''' SupplierJournalLineList, and the save, validation and posting hooks are overridden from the
    ''' base transaction class.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SupplierJournal
        Inherits CalvefenTransactionBase(Of SupplierJournal, SupplierJournalLineList, SupplierJournalLine)

        Implements ISupplierJournalTransaction, ITransactionDocument, Core.ICloneAsNew

#Region "Import"

        Public Class ImportFormat

        End Class

#End Region

#Region "Properties"

        ''' <summary>
        ''' Registered CSLA properties for the header. Description defaults to an empty string; the
        ''' others keep their type defaults until DataPortal_Create, DataPortal_Fetch or a save
        ''' loads them.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description", "Description", String.Empty))
        Private Shared ReadOnly _OffsetMethodProperty As PropertyInfo(Of OffsetMethod) = RegisterProperty(Of OffsetMethod)(New PropertyInfo(Of OffsetMethod)("OffsetMethod"))
        Private Shared ReadOnly _IncrementReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IncrementReference"))
        Private Shared ReadOnly _CopyPreviousLinesDateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("CopyPreviousLinesDate"))
        Private Shared ReadOnly _CopyPreviousLinesDescriptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("CopyPreviousLinesDescription"))
        Private Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("CopyPreviousLinesReference"))


        ''' <summary>
        ''' Read-only to callers; it changes only through LoadProperty in create, fetch, save and
        ''' CloneAsNew.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fixed for every instance; it is passed into each creditor and bank posting and returned
        ''' by the interface members below.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType As TransactionType
            Get
                Return Enumerations.TransactionType.SupplierJournal
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes go straight to TransactionNumber, so both names always show the same
        ''' value.
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Property SupplierJournalNumber() As String
            Get
                Return Me.TransactionNumber
            End Get
            Set(ByVal value As String)
                TransactionNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Header text, limited to 50 characters by the validation attribute; each line has its own
        ''' separate Description.
        ''' </summary>
        <Validation.StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded as ByOffset on create and fetch, and forced to ByTransaction by DoProcess and
        ''' Reverse. DoInsertUpdate does not write it and the fetch does not read it, so a value set
        ''' here does not survive a reload.
        ''' </summary>
        Public Property OffsetMethod As OffsetMethod Implements ISupplierJournalTransaction.OffsetMethod
            Get
                Return GetProperty(_OffsetMethodProperty)
            End Get
            Set(value As OffsetMethod)
                SetProperty(_OffsetMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The three CopyPreviousLines flags start as True on a new journal and are stored with the
        ''' header. CopyPreviousLinesReference also controls IncrementReference through
        ''' CanWriteProperty and the IncrementReferenceAllowed rule.
        ''' </summary>
        Public Property CopyPreviousLinesDescription As Boolean Implements ISupplierJournalTransaction.CopyPreviousLinesDescription
            Get
                Return GetProperty(_CopyPreviousLinesDescriptionProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_CopyPreviousLinesDescriptionProperty, value)
            End Set
        End Property

        Public Property CopyPreviousLinesReference As Boolean Implements ISupplierJournalTransaction.CopyPreviousLinesReference
            Get
                Return GetProperty(_CopyPreviousLinesReferenceProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_CopyPreviousLinesReferenceProperty, value)
            End Set
        End Property

        Public Property CopyPreviousLinesDate As Boolean Implements ISupplierJournalTransaction.CopyPreviousLinesDate
            Get
                Return GetProperty(_CopyPreviousLinesDateProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_CopyPreviousLinesDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts as True. While CopyPreviousLinesReference is False the setter is refused by
        ''' CanWriteProperty, and the rule resets this value to False when that flag changes.
        ''' </summary>
        Public Property IncrementReference As Boolean Implements ISupplierJournalTransaction.IncrementReference
            Get
                Return GetProperty(_IncrementReferenceProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncrementReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Builds the distinct set of line transaction dates for the base class to check. For
        ''' example, three lines where two share a date give a list of two dates. Lines that are not
        ''' SupplierJournalLine are skipped.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                Dim dates As New List(Of Date)

                For Each line As ITransactionLine In Lines
                    If TypeOf line Is SupplierJournalLine AndAlso
                        Not dates.Contains(CType(line, SupplierJournalLine).TransactionDate) Then

                        dates.Add(CType(line, SupplierJournalLine).TransactionDate)
                    End If
                Next

                Return dates

            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Drops every line that has no supplier (Supplier = 0), with list change events held off
        ''' while it runs.
        ''' </summary>
        Public Overrides Sub ClearNewLines()

            ' The current event setting is captured so the Finally block restores it exactly,
            ' rather than forcing events on.
            Dim RaiseListChangedEventsBefore As Boolean =
                Me.Lines.RaiseListChangedEvents

            Try

                Me.Lines.RaiseListChangedEvents = False

                ' ToList takes a snapshot first, so removing from Lines does not disturb the
                ' enumeration that drives the removals.
                Me.Lines.Where(Function(obj) obj.Supplier = 0).ToList.ForEach(Function(obj) Me.Lines.Remove(obj))

            Finally

                Me.Lines.RaiseListChangedEvents = RaiseListChangedEventsBefore

            End Try

        End Sub

#End Region

#Region "Posting Methods"

        ''' <summary>
        ''' Base postings are added first, and then each line appends its own entries to the same
        ''' list, so the entries follow line order.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))

            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            For Each Line As SupplierJournalLine In Me.Lines

                Line.AddGeneralLedgerPostings(AutoPostings, Postings)

            Next

        End Sub

        ''' <summary>
        ''' Produces exactly one creditor ledger posting per line. Each posting carries
        ''' base-currency and line-currency amounts, the line's currency and exchange rate, and its
        ''' offsets.
        ''' </summary>
        Protected Overrides ReadOnly Property CreditorLedgerPostings As IEnumerable(Of IPostCRTransactionLine)
            Get

                Dim Postings As New List(Of IPostCRTransactionLine)

                For Each Line As SupplierJournalLine In Me.Lines

                    ' Unrealised gain is split by sign into the last two arguments. A positive
                    ' value goes into the first and a negative value is negated into the second:
                    ' 25 gives (25, 0), -12.50 gives (0, 12.50) and zero gives (0, 0).
                    Postings.Add(CRPosting.NewObject(Line.Supplier, _
                                                     Line.Id, _
                                                     Me.Id, _
                                                     Me.TransactionType, _
                                                     Line.BaseDebit, _
                                                     Line.BaseCredit, _
                                                     Line.BaseOutstanding, _
                                                     Line.Debit, _
                                                     Line.Credit, _
                                                     Line.Outstanding, _
                                                     Line.CurrencyDetails.Id, _
                                                     Line.ExchangeRateIsFixed, _
                                                     Line.ExchangeRate, _
                                                     Line.Description, _
                                                     Me.TransactionNumber, _
                                                     Line.Reference, _
                                                     Line.TransactionDate, _
                                                     Line.TransactionType, _
                                                     Line.OffsetLines, _
                                                     If(Line.UnRealisedGain > 0, Line.UnRealisedGain, 0), _
                                                     If(Line.UnRealisedGain > 0, 0, -Line.UnRealisedGain)))

                Next

                Return Postings

            End Get
        End Property

        ''' <summary>
        ''' Only lines on bank or credit card accounts produce a bank posting; all other lines are
        ''' skipped.
        ''' </summary>
        Protected Overrides ReadOnly Property BankPostings As IEnumerable(Of IPostBKTransactionLine)
            Get

                Dim Postings As New List(Of IPostBKTransactionLine)

                For Each Line As SupplierJournalLine In Me.Lines

                    If Line.AccountDetails.AccountType.IsBank OrElse Line.AccountDetails.AccountType.IsCreditCard Then

                        ' Bank account details are fetched for each qualifying line so the
                        ' currency of a bank account can be tested below.
                        Dim Account As BankAccountDetailInfo = BankAccountDetailInfo.GetObject(Line.Account)

                        ' Credit card lines and bank lines in base currency post BaseDebit and
                        ' BaseCredit, with the source label "Journals".
                        If Line.AccountDetails.AccountType.IsCreditCard OrElse
                            (Line.AccountDetails.AccountType.IsBank AndAlso Account.Currency.IsBaseCurrency) Then

                            Postings.Add(BKPosting.NewObject(Line.Account, _
                                                             Line.Id, _
                                                             Me.Id, _
                                                             Me.TransactionType, _
                                                             Line.BaseDebit, _
                                                             Line.BaseCredit, _
                                                             Line.Description, _
                                                             Line.Reference, _
                                                             "Journals", _
                                                             Line.TransactionDate, _
                                                             Me.TransactionType, _
                                                             True))

                        ElseIf Line.AccountDetails.AccountType.IsBank AndAlso Account.Currency.IsBaseCurrency = False Then

                            ' A bank account not in base currency posts the line's own Debit and
                            ' Credit instead of the base amounts.
                            Postings.Add(BKPosting.NewObject(Line.Account, _
                                                             Line.Id, _
                                                             Me.Id, _
                                                             Me.TransactionType, _
                                                             Line.Debit, _
                                                             Line.Credit, _
                                                             Line.Description, _
                                                             Line.Reference, _
                                                             "Journals", _
                                                             Line.TransactionDate, _
                                                             Me.TransactionType, _
                                                             True))

                        End If

                    End If

                Next

                Return Postings

            End Get
        End Property

#End Region

#Region "Data Processing"

        ''' <summary>
        ''' Processing runs the rules with the OnUpdate state and forces every line to be written.
        ''' It switches offsetting to ByTransaction and saves with IsPosted True, which also sends
        ''' BatchNo and SequenceNo and logs a Process entry.
        ''' </summary>
        Protected Overrides Sub DoProcess()

            Me.CheckRules(ValidationRuleState.OnUpdate)

            'ensure all lines are marked as dirty so they are updated
            'with any validation changes that may have occured
            Lines.ToList().ConvertAll(Of ITransactionLine)(Function(obj) obj) _
                .ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())

            ' Overrides whatever offset method was loaded on create or fetch, before the header
            ' and lines are saved.
            Me.OffsetMethod = Enumerations.OffsetMethod.ByTransaction

            Me.DoInsertUpdate(True)

        End Sub

#End Region

#Region "Validation"

        ''' <summary>
        ''' Returns False at once when any line has a supplier but no account (Account zero or
        ''' negative), before the base checks run. A line with neither passes this test because
        ''' Supplier must be above 0 to trigger it.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get

                If Me.Lines.Any(Function(obj) obj.Supplier > 0 AndAlso obj.Account <= 0) Then Return False Else Return MyBase.IsValid

            End Get
        End Property

#End Region

#Region "Child Events"

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
        End Sub

#End Region

#Region "Data Import"

        ''' <summary>
        ''' Import is allowed on an unprocessed journal, or on a processed one only when
        ''' AllowWriteAfterProcess is set, and in both cases only if Lines is writable. For example,
        ''' a processed journal with AllowWriteAfterProcess False gives False whatever the Lines
        ''' permission.
        ''' </summary>
        Public Overrides ReadOnly Property CanImportTransactionLines As Boolean
            Get
                Return ((MyBase.AllowWriteAfterProcess AndAlso Me.IsProcessed) OrElse (Not Me.IsProcessed)) _
                    AndAlso CanWriteProperty("Lines")
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty table describing the import columns. Only Supplier and Account are
        ''' enforced by ValidateDataTable. Supplier, Account, Project and AnalysisCode hold lookup
        ''' text that the import turns into ids.
        ''' </summary>
        Public Overrides Function ImportTransactionLinesLayout() As DataTable

            Dim dt As DataTable = New DataTable

            With dt.Columns
                .Add("Supplier", GetType(String))
                .Add("Account", GetType(String))
                .Add("Reference", GetType(String))
                .Add("Description", GetType(String))
                .Add("Debit", GetType(Decimal))
                .Add("Credit", GetType(Decimal))
                .Add("Project", GetType(String))
                .Add("AnalysisCode", GetType(String))
                .Add("TransactionDate", GetType(Date))
            End With

            Return dt

        End Function

        ''' <summary>
        ''' Renames legacy column names in place on the caller's table and throws when a required
        ''' column is absent.
        ''' </summary>
        Private Sub ValidateDataTable(ByVal lines As DataTable)

            Dim Columns As DataColumnCollection = lines.Columns
            Dim MissingCols As String = ""

            'Prepare for v6 imports
            If Columns.Contains("AccountNumber") Then Columns("AccountNumber").ColumnName = "Account"
            ' These renames change the passed table itself, so the caller's DataTable keeps the
            ' new names after import.
            If Columns.Contains("Date") Then Columns("Date").ColumnName = "TransactionDate"

            ' Each missing name is appended with a trailing comma, and the Substring below drops
            ' the last comma. If both are missing, the message lists "Supplier,Account".
            If Not Columns.Contains("Supplier") Then MissingCols = String.Format("{0}{1},", MissingCols, "Supplier")
            If Not Columns.Contains("Account") Then MissingCols = String.Format("{0}{1},", MissingCols, "Account")

            If Not String.IsNullOrWhiteSpace(MissingCols) Then

                Throw New System.Exception(String.Format("Error in import file.{0} The following required column(s) could not be found : {1}", _
                                                  Environment.NewLine, _
                                                  MissingCols.Substring(0, MissingCols.Length - 1)))

            End If

        End Sub

        ''' <summary>
        ''' Reads each row, resolves its lookups and adds a line. On success the row is removed from
        ''' the table; on failure the line is discarded and the row gets an Error message.
        ''' Afterwards the table holds only the rejected rows.
        ''' </summary>
        Public Overrides Sub ImportTransactionLines(ByVal transactionLines As DataTable)

            ' Returns without doing anything when import is not permitted; the table is left
            ' untouched, with no Error column.
            If Not Me.CanImportTransactionLines Then Exit Sub

            ValidateDataTable(transactionLines)

            ' The lookup dictionaries are loaded once and reused for every row to turn text codes
            ' into ids.
            Dim suppliers As Dictionary(Of String, Integer) = SupplierLookupInfoList.GetDictionary
            Dim gls As Dictionary(Of String, Integer) = AccountLookupInfoList.GetDictionary
            Dim projects As Dictionary(Of String, Integer) = ProjectLookupInfoList.GetDictionary
            Dim analysis As Dictionary(Of String, Integer) = AnalysisCodeLookupInfoList.GetDictionary

            Dim taxCodeLookup As Dictionary(Of String, Integer) = Core.TaxCodeLookupInfoList.GetDictionary

            ' The Error column is added to the caller's table so rejected rows can carry their
            ' messages back.
            Dim ErrorColumn = New DataColumn("Error", GetType(String))
            transactionLines.Columns.Add(ErrorColumn)

            ' Tracks the table position of the row being read. A successful row is removed, which
            ' shifts the next row into the same index; a failed row stays and advances the index.
            ' For rows A (ok), B (bad), C (ok): A is removed at 0, B stays at 0 and the index
            ' becomes 1, then C is removed at 1, leaving only B.
            Dim dRowIndex As Integer = 0

            Dim RaiseListChangedEventsBefore As Boolean =
                Me.Lines.RaiseListChangedEvents
            Try

                ' List events are suppressed while many lines are added and removed; the Finally
                ' block restores them and raises a single Lines change.
                Me.Lines.RaiseListChangedEvents = False

                Dim sjLine As SupplierJournalLine = Nothing

                Using exReader As ExtendedSafeDataReader = New ExtendedSafeDataReader(transactionLines.CreateDataReader)
                    Do While exReader.Read
                        Dim ErrorDescription As New System.Text.StringBuilder

                        ErrorDescription.Clear()

                        Try

                            Dim SupplierLkUp As System.String = ""
                            ' Supplier and Account are parsed with the final argument True and the
                            ' other fields with False, matching the two columns ValidateDataTable
                            ' requires.
                            Dim SupplierId As System.Nullable(Of Integer) = exReader.ParseInteger("Supplier", ErrorDescription, suppliers, SupplierLkUp, True)

                            Dim GlLkUp As System.String = ""
                            Dim AccountId As System.Nullable(Of Integer) = exReader.ParseInteger("Account", ErrorDescription, gls, GlLkUp, True)

                            Dim Description As System.String = exReader.ParseString("Description", ErrorDescription, False)
                            Dim Reference As System.String = exReader.ParseString("Reference", ErrorDescription, False)
                            Dim Debit As System.Nullable(Of Decimal) = exReader.ParseDecimal("Debit", ErrorDescription, False)
                            Dim Credit As System.Nullable(Of Decimal) = exReader.ParseDecimal("Credit", ErrorDescription, False)

                            Dim ProjLkUp As System.String = ""
                            Dim ProjectId As System.Nullable(Of Integer) = exReader.ParseInteger("Project", ErrorDescription, projects, ProjLkUp, False)

                            Dim AnalysisLkUp As System.String = ""
                            Dim AnalysisId As System.Nullable(Of Integer) = exReader.ParseInteger("AnalysisCode", ErrorDescription, analysis, AnalysisLkUp, False)

                            Dim TransactionDate As System.Nullable(Of Date) = exReader.ParseDate("TransactionDate", ErrorDescription, False)

                            ' A line is created only when no field has recorded an error message.
                            If ErrorDescription.Length <= 0 Then

                                Try

                                    sjLine = Nothing
                                    ' AddNew attaches the line to Lines immediately, so every
                                    ' failure path below must remove it again.
                                    sjLine = Me.Lines.AddNew

                                    ' Each field is assigned only when CheckReadOnly returns True.
                                    ' Any message recorded in ErrorDescription during these checks
                                    ' causes the line to be removed below.
                                    If CommonCommands.CheckReadOnly(ErrorDescription, "Supplier", sjLine, SupplierId, SupplierLkUp) Then sjLine.Supplier = SupplierId
                                    If CommonCommands.CheckReadOnly(ErrorDescription, "Account", sjLine, AccountId, GlLkUp) Then sjLine.Account = AccountId

                                    If CommonCommands.CheckReadOnly(ErrorDescription, "Reference", sjLine, Reference) Then sjLine.Reference = Reference
                                    If CommonCommands.CheckReadOnly(ErrorDescription, "Description", sjLine, Description) Then sjLine.Description = Description

                                    If CommonCommands.CheckReadOnly(ErrorDescription, "Debit", sjLine, Debit) Then sjLine.Debit = Debit
                                    If CommonCommands.CheckReadOnly(ErrorDescription, "Credit", sjLine, Credit) Then sjLine.Credit = Credit

                                    If CommonCommands.CheckReadOnly(ErrorDescription, "TransactionDate", sjLine, TransactionDate) Then sjLine.TransactionDate = TransactionDate

                                    If CommonCommands.CheckReadOnly(ErrorDescription, "Project", sjLine, ProjectId, ProjLkUp) Then sjLine.Project = ProjectId
                                    If CommonCommands.CheckReadOnly(ErrorDescription, "AnalysisCode", sjLine, AnalysisId, AnalysisLkUp) Then sjLine.AnalysisCode = AnalysisId

                                    ' With no errors the line stays and its source row is removed,
                                    ' so the next row moves into dRowIndex.
                                    If ErrorDescription.Length = 0 Then
                                        transactionLines.Rows.RemoveAt(dRowIndex)

                                    Else
                                        Me.Lines.Remove(sjLine)

                                    End If

                                Catch childex As System.Exception
                                    ' An exception from a setter discards the partly filled line
                                    ' and records the message against the row.
                                    Me.Lines.Remove(sjLine)

                                    ErrorDescription.AppendLine(childex.Message)

                                End Try

                            End If

                        Catch ex As System.Exception
                            ' Failures outside the line handling are also recorded as row
                            ' messages, and the import moves on to the next row.
                            ErrorDescription.AppendLine(ex.Message)
                        End Try

                        ' The message goes to the row still at dRowIndex. That is the row just
                        ' read, because every successful row before it has already been removed.
                        If ErrorDescription.Length > 0 Then
                            transactionLines.Rows(dRowIndex).Item(ErrorColumn) = ErrorDescription.ToString

                            dRowIndex = dRowIndex + 1

                        End If

                    Loop
                End Using
            Finally

                Me.Lines.RaiseListChangedEvents = RaiseListChangedEventsBefore
                ' One change notification for Lines replaces the suppressed per-item events, and
                ' it is raised even if every row failed.
                PropertyHasChanged(_LinesProperty.Name)

            End Try

            ' Commits the imported lines into the current edit level.
            ApplyEdit()

        End Sub

#End Region

#Region "Cloning"

        ''' <summary>
        ''' Before cloning, each line drops the offsets it has not modified.
        ''' </summary>
        Protected Overrides Sub OnBeforeClone()
            Me.Lines.Cast(Of SupplierJournalLine)().ToList().ForEach(Sub(obj) obj.RemoveUnmodifiedOffsets())
        End Sub

#End Region

#Region "Data Saving"

        ''' <summary>
        ''' Offsets are reloaded only after a save that left the journal clean and unprocessed. A
        ''' processed journal, or one that is still dirty, keeps its offsets as they are in memory.
        ''' </summary>
        Protected Overrides Sub OnAfterSave()

            'Reload line offsets when the save is finished so thedetails 
            'are available when accounting for a partial return
            If Not Me.IsDirty AndAlso Not IsProcessed Then
                For Each Line In Me.Lines
                    CType(Line, ITransactionLineOffsets).ReloadOffsets()
                Next

            End If

        End Sub

#End Region

#Region "Reverse"

        ''' <summary>
        ''' Flips each line to the opposite side in place. For example, Debit 0 / Credit 80 becomes
        ''' Debit 80 / Credit 0. Offsetting is switched to ByTransaction, and list events are
        ''' suppressed while the lines change.
        ''' </summary>
        Public Sub Reverse()

            Try
                Me.OffsetMethod = Enumerations.OffsetMethod.ByTransaction
                Me.Lines.RaiseListChangedEvents = False

                For Each line As SupplierJournalLine In Me.Lines.ToList

                    ' Offsets stay attached to the line but are excluded from processing, before
                    ' the amounts are swapped.
                    line.OffsetLines.ToList.ForEach(Sub(offset) offset.Process = False)

                    ' A non-zero Credit always wins, so a line with both sides set keeps only its
                    ' credit amount, moved to Debit. For example, Debit 10 / Credit 30 becomes
                    ' Debit 30 / Credit 0.
                    If line.Credit <> 0 Then
                        line.Debit = line.Credit
                        line.Credit = 0

                    Else
                        line.Credit = line.Debit
                        line.Debit = 0

                    End If

                Next

            Finally
                ' Events are switched on unconditionally here, followed by one Lines change
                ' notification.
                Me.Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try

        End Sub

#End Region

#Region "Permissions"

        ''' <summary>
        ''' Refuses writes to IncrementReference while CopyPreviousLinesReference is False. Every
        ''' other property, and IncrementReference otherwise, falls through to the base check. The
        ''' import's CanWriteProperty("Lines") test also passes through here.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_IncrementReferenceProperty.Name) AndAlso Not CopyPreviousLinesReference Then Return False

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region "Validation Rules"

        ''' <summary>
        ''' Adds two rules to the base ones: a duplicate check for automatic transaction numbers,
        ''' and the rule that clears IncrementReference when CopyPreviousLinesReference changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The duplicate check receives the table, number column and id column names, plus the
            ' Id and IsAutomatic property names. These literals match the ones GetObject uses to
            ' find a journal by number.
            Me.ValidationRules.AddRule(Of SupplierJournal, Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed,
                                           New Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty,
                                                                                 _IdProperty.Name,
                                                                                 _IsAutomaticProperty.Name,
                                                                                 "[cr].[SupplierJournal]",
                                                                                 "SupplierJournalNumber",
                                                                                 "SupplierJournalId"))

            Me.ValidationRules.AddRule(Of SupplierJournal)(AddressOf IncrementReferenceAllowed, _
                                                        _CopyPreviousLinesReferenceProperty)

        End Sub

        ''' <summary>
        ''' Clears the increment reference when previous line references are not copied.
        ''' </summary>
        Private Shared Function IncrementReferenceAllowed(target As SupplierJournal, _
                                                          e As Csla.Validation.RuleArgs) As Boolean

            ' Acts only when the rule fires from a property change, so fetch and update checks
            ' never alter IncrementReference. It never reports a broken rule.
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

            If Not target.CopyPreviousLinesReference Then
                ' LoadProperty bypasses CanWriteProperty, which would refuse this write once
                ' CopyPreviousLinesReference is False.
                target.LoadProperty(_IncrementReferenceProperty, False)
            End If

            Return True

        End Function

#End Region

#Region "Sql Commands"

#Region "Creation"

#Region "Factory Methods"

        ''' <summary>
        ''' Private, so instances come only from the factory and data portal methods.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Loads an existing journal, replaces its offset method with the caller's choice, and
        ''' returns the copy made by ObjectCloner.CloneAsNew.
        ''' </summary>
        Public Shared Function FetchAndClone(ByVal sourceObject As ITransaction, ByVal transactionId As Integer, ByVal offsetMethod As OffsetMethod) As SupplierJournal

            Dim journal As SupplierJournal = SupplierJournal.GetObject(sourceObject, transactionId)
            journal.LoadProperty(Of OffsetMethod)(_OffsetMethodProperty, offsetMethod)
            Return ObjectCloner.CloneAsNew(journal)

        End Function

        ''' <summary>
        ''' Finds the journal's id from its number with a parameterised query, then calls the
        ''' id-based GetObject. A number with no matching row raises DoesNotExistException.
        ''' </summary>
        Public Overloads Shared Function GetObject(sourceObject As ITransaction, transactionNumber As String) As SupplierJournal

            Dim journalId As Integer? = ScalarCommand.Execute(Of Integer?) _
                                                      (String.Format("SELECT {0} FROM {1}" & vbNewLine & _
                                                                     "                                                    WHERE {2} = @TransactionNumber", _
                                                                     "SupplierJournalId", _
                                                                     "[cr].[SupplierJournal]", _
                                                                     "SupplierJournalNumber"), _
                                      "@TransactionNumber", transactionNumber)

            If journalId.HasValue Then

                Return SupplierJournal.GetObject(sourceObject, journalId.Value)

            Else
                Throw New DoesNotExistException(GetType(SupplierJournal))

            End If

        End Function

#End Region

#Region "Data Portal"

        ''' <summary>
        ''' Sets up a new journal: an Id from GetNextId, an empty line list, ByOffset offsetting and
        ''' all four header flags True. The base create runs after these defaults are set.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            LoadProperty(Of Integer)(_IdProperty, GetNextId())
            LoadProperty(Of SupplierJournalLineList)(_LinesProperty, SupplierJournalLineList.NewList)
            LoadProperty(Of OffsetMethod)(_OffsetMethodProperty, Enumerations.OffsetMethod.ByOffset)
            LoadProperty(Of Boolean)(_CopyPreviousLinesDescriptionProperty, True)
            LoadProperty(Of Boolean)(_CopyPreviousLinesReferenceProperty, True)
            LoadProperty(Of Boolean)(_CopyPreviousLinesDateProperty, True)
            LoadProperty(Of Boolean)(_IncrementReferenceProperty, True)

            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Expects the stored procedure to return the header row first and the line rows in the
        ''' next result set; NextResult moves to the lines before the list reads them.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SupplierJournal, Integer))

            ' Offset method is not part of the fetched data, so every loaded journal starts with
            ' ByOffset.
            LoadProperty(Of OffsetMethod)(_OffsetMethodProperty, Enumerations.OffsetMethod.ByOffset)

            Using CM As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager( _
                ConnectionManager.ConnectionType.Platform)

                Using cmCommand As SqlClient.SqlCommand = CM.Connection.CreateCommand

                    cmCommand.CommandType = CommandType.StoredProcedure
                    cmCommand.CommandText = "[cr].[getSupplierJournal]"
                    cmCommand.Parameters.AddWithValue("@SupplierJournalId", criteria.Value)

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmCommand.ExecuteReader)

                        If dr.Read Then

                            With dr

                                LoadProperty(Of Integer)(_IdProperty, .GetInteger("SupplierJournalId"))
                                LoadProperty(Of String)(_TransactionNumberProperty, .GetString("SupplierJournalNumber"))
                                ' IsAutomatic comes from the current numbering setting, not from
                                ' the stored row.
                                If Me.UseAutomaticNumbering Then LoadProperty(Of Boolean)(_IsAutomaticProperty, True)

                                LoadProperty(Of String)(_DescriptionProperty, .GetString("Description"))

                                LoadProperty(Of Boolean)(_CopyPreviousLinesDescriptionProperty, .GetBoolean("CopyPreviousLinesDescription"))
                                LoadProperty(Of Boolean)(_CopyPreviousLinesReferenceProperty, .GetBoolean("CopyPreviousLinesReference"))
                                LoadProperty(Of Boolean)(_CopyPreviousLinesDateProperty, .GetBoolean("CopyPreviousLinesDate"))
                                LoadProperty(Of Boolean)(_IncrementReferenceProperty, .GetBoolean("IncrementReference"))

                                ' A posted journal is marked processed, which affects
                                ' CanImportTransactionLines and OnAfterSave.
                                If .GetBoolean("IsPosted") Then MarkProcessed()

                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")

                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                .NextResult()

                                LoadProperty(Of SupplierJournalLineList)(_LinesProperty, SupplierJournalLineList.GetList(dr))

                                ' Rules run with the OnFetch state, so IncrementReferenceAllowed
                                ' leaves the loaded IncrementReference alone.
                                CheckRules(ValidationRuleState.OnFetch)

                            End With

                        Else ' no data was returned - thrtow error
                            Throw New DoesNotExistException(Me.GetType)
                        End If

                    End Using

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Insert and update both call DoInsertUpdate with IsPosted False, inside a transaction
        ''' scope that also covers the child line updates.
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
        ''' The Delete log entry is written before the delete procedure runs.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SupplierJournal, Integer))

            Using CM As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

                Using cmCommand As SqlClient.SqlCommand = CM.Connection.CreateCommand

                    cmCommand.CommandType = CommandType.StoredProcedure
                    cmCommand.CommandText = "[cr].[deleteSupplierJournal]"

                    With cmCommand

                        .Parameters.AddWithValue("@SupplierJournalId", criteria.Value)

                        .ExecuteNonQuery()

                    End With

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Single save path for header and lines. One merge procedure handles both new and existing
        ''' journals, and the server returns the final Id and LastModifiedOn through InputOutput
        ''' parameters. The child lines are saved afterwards.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)

            Using CM As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmCommand As SqlClient.SqlCommand = CM.Connection.CreateCommand

                    cmCommand.CommandType = CommandType.StoredProcedure

                    cmCommand.CommandText = "[cr].[mergeSupplierJournal]"

                    With cmCommand

                        ' The Id goes in as its current value and comes back from the procedure; a
                        ' new journal reloads it from this parameter.
                        Dim pId As SqlClient.SqlParameter = .Parameters.AddWithValue("@SupplierJournalId", Me.Id)
                        pId.Direction = ParameterDirection.InputOutput

                        ' Date.Now is only the input; the value the server returns is the one
                        ' stored in _LastModifiedDateTime.
                        Dim pLastModifiedOn As SqlClient.SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Date.Now)
                        pLastModifiedOn.Direction = ParameterDirection.InputOutput

                        ' Only a new automatic journal takes a number from TransactionAutoNumber;
                        ' an existing journal keeps its stored number.
                        If Me.IsAutomatic AndAlso Me.IsNew Then LoadProperty(Of String)(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))

                        .Parameters.AddWithValue("@SupplierJournalNumber", TransactionNumber)
                        .Parameters.AddWithValue("@Description", Description)

                        .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)

                        .Parameters.AddWithValue("@IsPosted", IsPosted)

                        .Parameters.AddWithValue("@CopyPreviousLinesDescription", Me.CopyPreviousLinesDescription)
                        .Parameters.AddWithValue("@CopyPreviousLinesReference", Me.CopyPreviousLinesReference)
                        .Parameters.AddWithValue("@CopyPreviousLinesDate", Me.CopyPreviousLinesDate)
                        .Parameters.AddWithValue("@IncrementReference", Me.IncrementReference)

                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)

                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        ' Batch and sequence numbers are sent only when posting.
                        If IsPosted Then

                            .Parameters.AddWithValue("@BatchNo", BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", SequenceNo)

                        End If

                        .ExecuteNonQuery()

                        _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                        _LastModifiedDateTime = Convert.ToDateTime(pLastModifiedOn.Value)

                        ' For a new journal, the returned Id replaces the one loaded at create,
                        ' and the creation fields copy the modification values just returned.
                        If Me.IsNew Then

                            LoadProperty(Of Integer)(_IdProperty, Convert.ToInt32(pId.Value))

                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime

                        End If

                        ' Posting logs a Process entry; otherwise IsNew chooses between an Add
                        ' entry and an Edit entry.
                        If IsPosted Then
                            Admin.ApplicationLog.WriteEntry(Convert.ToInt32(pId.Value), Me.GetType, Enumerations.ApplicationLogAction.Process)

                        Else
                            Admin.ApplicationLog.WriteEntry(Convert.ToInt32(pId.Value), Me.GetType, If(Me.IsNew, Enumerations.ApplicationLogAction.Add, Enumerations.ApplicationLogAction.Edit))

                        End If

                        ' Children are saved last, after the header row exists and the Id has been
                        ' reloaded.
                        FieldManager.UpdateChildren(Me)

                    End With

                End Using

            End Using

        End Sub

#End Region

#End Region

#End Region

#Region "Interface Implementation"

        ''' <summary>
        ''' The header has no single account, so this always reports 0; accounts are held on each
        ''' line.
        ''' </summary>
        Private ReadOnly Property AccountId As Integer Implements ITransactionDocument.AccountId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' These explicit interface members return the journal's own transaction type, Id and
        ''' number.
        ''' </summary>
        Private ReadOnly Property SourceTransactionType As TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property TransactionReference As String Implements ITransactionDocument.TransactionReference
            Get
                Return Me.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property TransactionType1 As TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Turns the copy into an unsaved journal. It marks the copy new, gives it a fresh Id, and
        ''' resets the number to the default auto-number text with IsAutomatic set, or to an empty
        ''' string, then reruns the rules with the OnFetch state.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            LoadProperty(Of Integer)(_IdProperty, GetNextId())
            If Me.UseAutomaticNumbering Then
                LoadProperty(Of String)(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(Of Boolean)(_IsAutomaticProperty, True)
            Else
                LoadProperty(Of String)(_TransactionNumberProperty, String.Empty)
            End If
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

#End Region

    End Class

End Namespace
