' Models a general ledger journal: a header with date, description, project and analysis code, and
' a list of debit/credit lines that must balance before the journal can be processed. Lines arrive
' by hand, by DataTable import, or by copying a standing journal. Header rules copy the date,
' project and analysis code down to the lines when the rules run in the OnFetch state. Saving
' sends the header to the [gl].[mergeJournal] procedure and then saves the lines. Processing
' validates, marks every line dirty, writes the journal as posted, and exposes the general ledger,
' tax and bank postings the base class consumes.
Imports System.ComponentModel
Imports Csla.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Transaction
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Commands

Namespace GeneralLedger.Transaction

    ''' <summary>
    ''' Represents a Journal Transaction
    ''' </summary>
    <Serializable()> _
    Partial Public NotInheritable Class Journal
        Inherits CalvefenTransactionBase(Of Journal, JournalLineList, JournalLine)
        Implements IJournalTransaction
        Implements ITransactionDocument
        Implements ICloneAsNew

#Region " Properties "

#Region "Constants and Statics"
        ''' <summary>
        ''' CSLA property registrations. The lambda names the property, so GetProperty, SetProperty
        ''' and LoadProperty find the backing field by it. LoadProperty writes without running rules
        ''' or authorization, which the data portal methods below rely on when loading stored
        ''' values.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        ''' <summary>
        ''' The three copy and increment flags are per-journal settings. They are stored with the
        ''' header and all start True on create. The class keeps IncrementReference read-only
        ''' whenever CopyPreviousLinesReference is False.
        ''' </summary>
        Private Shared ReadOnly _CopyPreviousLinesDescriptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDescription)
        Private Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesReference)
        Private Shared ReadOnly _IncrementReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncrementReference)

#End Region

#Region " Fields "

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Loaded either from GetNextId on create and clone, or from the database on fetch and
        ''' after a first insert. It has no public setter.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fixed at TransactionType.Journal. The ITransactionDocument members and the bank postings
        ''' reuse it.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType As TransactionType
            Get
                Return TransactionType.Journal
            End Get
        End Property

        ''' <summary>
        ''' Kept as a plain pass-through to the base TransactionNumber, so reads and writes through
        ''' either name see the same value.
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Property JournalNumber As String
            Get
                Return MyBase.TransactionNumber
            End Get
            Set(value As String)
                MyBase.TransactionNumber = value
            End Set
        End Property

        ''' <summary>
        ''' The data annotations make a description mandatory and cap it at 50 characters.
        ''' </summary>
        <Required()> _
        <StringLength(50)> _
        Public Overloads Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_DescriptionProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Changing this header date only reaches the lines through TransactionDateValueUpdated,
        ''' and that rule acts only in the OnFetch rule state.
        ''' </summary>
        Public Overloads Property TransactionDate() As Date Implements IJournalTransaction.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_TransactionDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Holds a project id, with 0 meaning none. Whether it is kept, cleared or copied to the
        ''' lines depends on Defaults.GL.ProjectLevel (see ProjectValueUpdated).
        ''' </summary>
        Public Overloads Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds an analysis code id, with 0 meaning none. It is governed by
        ''' Defaults.GL.AnalysisCodeLevel in the same way as Project.
        ''' </summary>
        Public Overloads Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

#End Region

#Region " Private Properties "

#End Region

#Region " Protected Properties "

        ''' <summary>
        ''' Dates are taken from the lines, not the header, because each line carries its own
        ''' TransactionDate. Only lines that implement IPostGLTransactionLine count. Duplicates are
        ''' dropped and first-seen order is kept, so lines dated 1st, 3rd, 1st give the list {1st,
        ''' 3rd}. An empty line list gives an empty list.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                Dim tempList As New List(Of Date)

                For Each line In Lines
                    If TypeOf line Is IPostGLTransactionLine Then
                        If Not tempList.Contains(CType(line, IPostGLTransactionLine).TransactionDate) Then
                            tempList.Add(CType(line, IPostGLTransactionLine).TransactionDate)
                        End If
                    End If
                Next

                Return tempList
            End Get
        End Property

#End Region

#End Region

#Region " Properties "

        Public Overloads Property CopyPreviousLinesDescription As Boolean Implements IJournalTransaction.CopyPreviousLinesDescription
            Get
                Return GetProperty(_CopyPreviousLinesDescriptionProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_CopyPreviousLinesDescriptionProperty, Value)
            End Set
        End Property

        Public Overloads Property CopyPreviousLinesReference As Boolean Implements IJournalTransaction.CopyPreviousLinesReference
            Get
                Return GetProperty(_CopyPreviousLinesReferenceProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_CopyPreviousLinesReferenceProperty, Value)
            End Set
        End Property

        Public Overloads Property IncrementReference As Boolean Implements IJournalTransaction.IncrementReference
            Get
                Return GetProperty(_IncrementReferenceProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncrementReferenceProperty, Value)
            End Set
        End Property

#End Region

#Region " Methods "

#Region "Clear Blank Lines"

        ''' <summary>
        ''' Removes every line whose Account is 0, taken to be a blank entry row. The matches are
        ''' copied with ToList first, so the list is not changed while the query enumerates it.
        ''' </summary>
        Public Overrides Sub ClearNewLines()
            Dim OriginalRaiseListEvent As Boolean = Lines.RaiseListChangedEvents
            Try
                ' List-change events are switched off so each removal does not notify listeners.
                ' The Finally block restores the caller's earlier setting even if a removal
                ' throws.
                Lines.RaiseListChangedEvents = False
                Call (From i In Lines Where i.Account = 0).ToList.ForEach(Function(obj) Lines.Remove(obj))
            Finally
                Lines.RaiseListChangedEvents = OriginalRaiseListEvent
            End Try
        End Sub

#End Region

#Region " Process "

#Region "General Ledger Postings"
        ''' <summary>
        ''' The base postings are added first. Then each GL-postable line is added as-is, and a tax
        ''' auto-posting is built for it.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings( _
            AutoPostings As AutoPostingList, _
            Postings As List(Of IPostGLTransactionLine))

            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            ' Add GL Postings
            For Each line In Lines
                If TypeOf line Is IPostGLTransactionLine Then
                    Postings.Add(line)

                    Dim taxAccount As Integer

                    ' The tax account follows the line's tax transaction type: Payment uses the
                    ' TaxOnDebit default and anything else uses TaxOnCredit.
                    If line.TaxTransactionType = TransactionType.Payment Then
                        taxAccount = Me.Defaults.GL.TaxOnDebit
                    Else
                        taxAccount = Me.Defaults.GL.TaxOnCredit
                    End If

                    ' The tax sits on the same side as the line's amount. For a line with Debit
                    ' 115 and Tax 15, the posting is debit 15, credit 0. A line with both Debit
                    ' and Credit above zero would carry Tax on both sides. A tax auto-posting is
                    ' created for every postable line, including ones whose Tax is 0.
                    AutoPostings.Add(
                        GLPosting.NewObject(
                        taxAccount,
                        If(line.Debit > 0, line.Tax, 0),
                        If(line.Credit > 0, line.Tax, 0),
                        "AUTOPOSTING",
                        line.Reference,
                        Me.TransactionNumber,
                        Me.TransactionDate,
                        TransactionType.Journal,
                        line.Project))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds in all the Bank Posting Lines
        ''' </summary>
        Protected Overrides ReadOnly Property BankPostings As IEnumerable(Of IPostBKTransactionLine)
            Get
                ' Only lines on bank or credit card accounts give a bank posting, and every amount
                ' excludes the line's tax. The line credit is passed to BKPosting.NewObject before
                ' the line debit.
                Dim bankLines As New List(Of IPostBKTransactionLine)
                For Each line In Me.Lines

                    If line.AccountDetails.AccountType.IsBank OrElse line.AccountDetails.AccountType.IsCreditCard Then
                        ' Bank details are fetched for credit card accounts as well, because the
                        ' rounding below uses bankDetail.Currency.Decimals in both branches.
                        Dim bankDetail = BankAccountDetailInfo.GetObject(line.Account)

                        ' AndAlso binds tighter than OrElse, so this reads IsCreditCard OrElse
                        ' (IsBank AndAlso base currency). Credit cards always take this branch,
                        ' whatever their currency.
                        If line.AccountDetails.AccountType.IsCreditCard OrElse _
                            line.AccountDetails.AccountType.IsBank AndAlso bankDetail.Currency.IsBaseCurrency Then

                            ' The amounts stay in the line's own currency. For example, Debit
                            ' 100.005 with Tax 0 and 2 currency decimals rounds away from zero to
                            ' 100.01.
                            bankLines.Add(BKPosting.NewObject(
                                line.Account,
                                line.Id,
                                Id,
                                TransactionType,
                                If(line.Credit > 0, Decimal.Round(line.Credit - line.Tax, bankDetail.Currency.Decimals, MidpointRounding.AwayFromZero), 0),
                                If(line.Debit > 0, Decimal.Round(line.Debit - line.Tax, bankDetail.Currency.Decimals, MidpointRounding.AwayFromZero), 0),
                                line.Description,
                                line.Reference,
                                "Journal",
                                line.TransactionDate,
                                TransactionType,
                                line.Presented))
                        ElseIf line.AccountDetails.AccountType.IsBank AndAlso Not bankDetail.Currency.IsBaseCurrency Then
                            ' A foreign-currency bank account gets the net amount multiplied by
                            ' the account's ExchangeRate before rounding. For example, Debit 100
                            ' with Tax 0 at rate 1.25 and 2 decimals gives 125.00.
                            bankLines.Add(BKPosting.NewObject(
                                line.Account,
                                line.Id,
                                Id,
                                TransactionType,
                                If(line.Credit > 0, Decimal.Round((line.Credit - line.Tax) * bankDetail.ExchangeRate, bankDetail.Currency.Decimals, MidpointRounding.AwayFromZero), 0),
                                If(line.Debit > 0, Decimal.Round((line.Debit - line.Tax) * bankDetail.ExchangeRate, bankDetail.Currency.Decimals, MidpointRounding.AwayFromZero), 0),
                                line.Description,
                                line.Reference,
                                "Journal",
                                line.TransactionDate,
                                TransactionType,
                                line.Presented))
                        End If

                    End If
                Next
                Return bankLines
            End Get
        End Property

#End Region

        ''' <summary>
        ''' This is the processing path, as opposed to a plain save. It checks rules in the OnUpdate
        ''' state, forces every line dirty, and then writes the journal with IsPosted True.
        ''' </summary>
        Protected Overrides Sub DoProcess()
            ' Check all of the construction/process rules
            CheckRules(ValidationRuleState.OnUpdate)

            ' Ensure valid status of all lines
            Dim lineList As List(Of ITransactionLine) = Lines.ToList.ConvertAll(Function(obj) CType(obj, ITransactionLine))
            ' Each line is marked dirty so that each one counts as changed when
            ' FieldManager.UpdateChildren runs at the end of DoInsertUpdate, including lines that
            ' were not edited.
            lineList.ForEach(Sub(obj)
                                 If Not obj.IsDirty Then obj.MarkAsDirty()
                             End Sub)

            ' Write the transaction
            DoInsertUpdate(True)

        End Sub

        ''' <summary>
        ''' Adds a balance test on the lines to the base conditions, so an unbalanced journal never
        ''' reports itself processable.
        ''' </summary>
        Public Overrides ReadOnly Property IsProcessable As Boolean
            Get
                Return MyBase.IsProcessable AndAlso Lines.IsBalanced()
            End Get
        End Property

#Region "Import"

        ''' <summary>
        ''' Can this object import a transaction?
        ''' </summary>
        ''' <remarks>Not supported for Journals</remarks>
        Public Overrides ReadOnly Property CanImportTransaction As Boolean
            Get
                ' Importing a whole transaction is turned off here. Only line import is offered.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Can this object import transaction lines?
        ''' </summary>
        Public Overrides ReadOnly Property CanImportTransactionLines As Boolean
            Get
                ' Line import needs an unprocessed journal, or a processed one when
                ' AllowWriteAfterProcess is set. In both cases the Lines property must also be
                ' writable.
                Return ((AllowWriteAfterProcess AndAlso IsProcessed) OrElse Not IsProcessed) AndAlso CanWriteProperty("Lines")
            End Get
        End Property

        ''' <summary>
        ''' Returns a datatable layout
        ''' </summary>
        Public Overrides Function ImportTransactionLinesLayout() As DataTable
            ' Gives the column layout callers can fill for ImportTransactionLines. Account,
            ' Project, AnalysisCode, TaxCode and TaxMethod are text values that import resolves to
            ' ids or enum values.
            Dim dt As New DataTable
            dt.Columns.Add("Account", GetType(String))
            dt.Columns.Add("Reference", GetType(String))
            dt.Columns.Add("Description", GetType(String))
            dt.Columns.Add("Debit", GetType(Decimal))
            dt.Columns.Add("Credit", GetType(Decimal))
            dt.Columns.Add("Project", GetType(String))
            dt.Columns.Add("AnalysisCode", GetType(String))
            dt.Columns.Add("TaxCode", GetType(String))
            dt.Columns.Add("TaxMethod", GetType(String))
            Return dt
        End Function

        ''' <summary>
        ''' Validates the datatable with all the column headings used for coming imports
        ''' </summary>
        Private Sub ValidateDataTable(ByVal table As DataTable)
            ' Accepts an AccountNumber heading by renaming it to Account in place, so the caller's
            ' table is changed. Account is the only column whose absence is an error.
            Dim Columns = table.Columns
            Dim Msg As String = ""
            If Columns.Contains("AccountNumber") Then
                Columns("AccountNumber").ColumnName = "Account"
            End If
            ' Missing names build up as "Name," entries. The Substring below drops the final comma
            ' before the message is thrown.
            If Not Columns.Contains("Account") Then Msg = String.Format("{0}{1},", Msg, "Account")
            If Not String.IsNullOrWhiteSpace(Msg) Then
                Throw New System.Exception(String.Format("Error in import file.{0} The following required column(s) could not be found : {1}", Environment.NewLine, Msg.Substring(0, Msg.Length - 1)))
            End If
        End Sub

        ''' <summary>
        ''' Imports the Data table (The only required column is Account)
        ''' </summary>
        Public Overrides Sub ImportTransactionLines(ByVal transactionLines As DataTable)

            ' Nothing happens, and no Error column is added, when line import is not allowed.
            If CanImportTransactionLines Then
                ValidateDataTable(transactionLines)

                ' The lookup dictionaries are loaded once per import and reused for every row when
                ' text values are resolved to ids.
                Dim Accounts = AccountLookupInfoList.GetDictionary()
                Dim Projects = ProjectLookupInfoList.GetDictionary()
                Dim AnalysisCodes = AnalysisCodeLookupInfoList.GetDictionary()
                Dim TaxCodes = Common.TaxCodeLookupInfoList.GetDictionary()

                ' The caller's table gains an Error column. After import it holds only the rows
                ' that failed, each with its messages in that column.
                Dim Err As New DataColumn("Error", GetType(String))
                transactionLines.Columns.Add(Err)
                Dim I As Integer = 0

                Dim OriginalRaiseListEvent As Boolean = Lines.RaiseListChangedEvents
                Try
                    Lines.RaiseListChangedEvents = False

                    Dim NewRecord As JournalLine = Nothing
                    Using dr As New ExtendedSafeDataReader(transactionLines.CreateDataReader())
                        While dr.Read
                            Dim Sb As New StringBuilder
                            Sb.Clear()
                            Try
                                Dim ErrDescription As String = ""
                                ' Account is the only value parsed as required. Every parse adds
                                ' its problems to Sb, which is the single signal used to decide
                                ' whether the row may become a line.
                                Dim AccountId = dr.ParseInteger("Account", Sb, Accounts, ErrDescription, True, Nothing, "", "")

                                Dim LineDescription = dr.ParseString("Description", Sb, False, Nothing, "", "")
                                Dim Reference = dr.ParseString("Reference", Sb, False, Nothing, "", "")
                                Dim Debit = dr.ParseDecimal("Debit", Sb, False, Nothing, "", "")
                                Dim Credit = dr.ParseDecimal("Credit", Sb, False, Nothing, "", "")

                                Dim ProjectErrDescription As String = ""
                                Dim ProjectId = dr.ParseInteger("Project", Sb, Projects, ProjectErrDescription, False, Nothing, "", "")

                                Dim AnalysisCodeErrDescription As String = ""
                                Dim AnalysisCodeId = dr.ParseInteger("AnalysisCode", Sb, AnalysisCodes, AnalysisCodeErrDescription, False, Nothing, "", "")

                                Dim TaxCodeErrDescription As String = ""
                                Dim TaxCodeId = dr.ParseInteger("TaxCode", Sb, TaxCodes, TaxCodeErrDescription, False, Nothing, "", "")

                                Dim TaxMethodErrDescription As String = ""
                                Dim TaxMethod = dr.ParseEnum(Of CashbookTaxMethod?)("TaxMethod", Sb, TaxMethodErrDescription, False, Nothing, "", "")

                                ' A line is created only if every value parsed without adding
                                ' anything to Sb.
                                If Sb.Length <= 0 Then
                                    Try
                                        NewRecord = Nothing
                                        ' The line is added to the list first and its fields set
                                        ' afterwards. Each value is assigned only when
                                        ' CommonCommands.CheckReadOnly returns True for that
                                        ' field.
                                        NewRecord = Lines.AddNew()

                                        If CommonCommands.CheckReadOnly(Sb, "Account", NewRecord, AccountId, ErrDescription, "") Then NewRecord.Account = AccountId
                                        If CommonCommands.CheckReadOnly(Sb, "Reference", NewRecord, Reference, "", "") Then NewRecord.Reference = Reference
                                        If CommonCommands.CheckReadOnly(Sb, "Description", NewRecord, LineDescription, "", "") Then NewRecord.Description = LineDescription
                                        If CommonCommands.CheckReadOnly(Sb, "Debit", NewRecord, Debit, "", "") Then NewRecord.Debit = Debit
                                        If CommonCommands.CheckReadOnly(Sb, "Credit", NewRecord, Credit, "", "") Then NewRecord.Credit = Credit
                                        If CommonCommands.CheckReadOnly(Sb, "Project", NewRecord, ProjectId, ProjectErrDescription, "") Then NewRecord.Project = ProjectId
                                        If CommonCommands.CheckReadOnly(Sb, "AnalysisCode", NewRecord, AnalysisCodeId, AnalysisCodeErrDescription, "") Then NewRecord.AnalysisCode = AnalysisCodeId
                                        If CommonCommands.CheckReadOnly(Sb, "TaxCode", NewRecord, TaxCodeId, TaxCodeErrDescription, "") Then NewRecord.TaxCode = TaxCodeId
                                        If CommonCommands.CheckReadOnly(Sb, "TaxMethod", NewRecord, TaxMethod, TaxMethodErrDescription, "") Then NewRecord.TaxMethod = TaxMethod

                                        ' An empty Sb means the row became a line and is removed
                                        ' from the table. Otherwise the half-filled line is taken
                                        ' back out of the journal.
                                        If Sb.Length = 0 Then
                                            transactionLines.Rows.RemoveAt(I)
                                        Else
                                            Lines.Remove(NewRecord)
                                        End If

                                    Catch ex As System.Exception
                                        ' If a setter throws, the new line is removed and the
                                        ' exception text becomes the row's error.
                                        Lines.Remove(NewRecord)
                                        Sb.AppendLine(ex.Message)
                                    End Try
                                End If
                            Catch ex As System.Exception
                                Sb.AppendLine(ex.Message)
                            End Try
                            ' Rows with messages keep them in the Error column and advance I, as
                            ' described above.
                            If Sb.Length > 0 Then
                                transactionLines.Rows(I)(Err) = Sb.ToString()
                                I += 1
                            End If
                        End While
                    End Using
                Finally
                    ' The earlier event setting is restored, and one change notification for Lines
                    ' replaces the ones suppressed during import.
                    Lines.RaiseListChangedEvents = OriginalRaiseListEvent
                    PropertyHasChanged(_LinesProperty.Name)
                End Try
                ' ApplyEdit commits the imported lines into the current edit level.
                ApplyEdit()
            End If
        End Sub

#End Region

#End Region

#End Region

#Region " Methods "

        ''' <summary>
        ''' Handles Child property changed events
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)
            ' Bubbles the child change up to the base class first, then decides whether the Lines
            ' property should be treated as changed, which re-runs rules tied to it such as
            ' JournalMustBeBalanced.
            MyBase.OnChildChanged(e)

            ' AndAlso binds tighter than OrElse, so the JournalLine type check applies only to the
            ' Debit test. A Credit change from any child, or a deletion reported by the
            ' JournalLineList, also qualifies.
            If TypeOf e.ChildObject Is JournalLine AndAlso e.PropertyChangedArgs?.PropertyName = "Debit" _
                     OrElse e.PropertyChangedArgs?.PropertyName = "Credit" _
                     OrElse (TypeOf e.ChildObject Is JournalLineList AndAlso e.ListChangedArgs?.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted) Then

                PropertyHasChanged(_LinesProperty.Name)
            End If
        End Sub

#Region " Reverse "

        ''' <summary>
        ''' Reverses all of the debit and credit lines
        ''' </summary>
        Public Sub Reverse()
            ' Each line's amount moves to the other side. Credit 50 becomes Debit 50, Credit 0,
            ' and Debit 80 becomes Credit 80, Debit 0. A line with both sides at zero stays zero.
            ' A line with both sides filled keeps only its former credit, now as the debit.
            Try
                Lines.RaiseListChangedEvents = False

                Lines.ToList.ForEach(
                    Sub(line)
                        If line.Credit <> 0 Then
                            line.Debit = line.Credit
                            line.Credit = 0
                        Else
                            line.Credit = line.Debit
                            line.Debit = 0
                        End If
                    End Sub)
            Finally
                ' Events are switched back on unconditionally, and one Lines notification re-runs
                ' the balance rule.
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

#End Region

#Region " Create Journal from Standing Journal "

        ''' <summary>
        ''' Builds a journal from a standing journal's header and lines, then processes it at once
        ''' through ITransaction.Process.
        ''' </summary>
        Public Shared Sub CreateJournal(ByVal Transaction As StandingJournal)

            Dim NewJournal As Journal = CreateJournalHeader(Transaction)
            For Each Line As IJournalTransactionLine In Transaction.Lines
                AddNewJournalLine(NewJournal, Line)
            Next

            NewJournal = CType(NewJournal, ITransaction).Process()

        End Sub

        Private Shared Function CreateJournalHeader(ByVal Transaction As StandingJournal) As Journal
            Dim NewJournal = NewObject(Transaction, True, False)
            With NewJournal
                .AutoGeneratedTransaction = True
                .AnalysisCode = Transaction.AnalysisCode
                .Project = Transaction.Project
                .TransactionDate = Transaction.TransactionDate
                .Description = Transaction.Description
                If Not .UseAutomaticNumbering Then .TransactionNumber = Transaction.TransactionNumber
            End With
            Return NewJournal
        End Function

        Private Shared Function AddNewJournalLine(ByVal targetJournal As Journal, ByVal line As IJournalTransactionLine) As IJournalTransactionLine
            ' Each copied line takes the target journal's TransactionDate rather than a date from
            ' the source line. Tax fields are not among the values copied.
            Dim newItem As JournalLine = targetJournal.Lines.AddNew
            With newItem
                .Account = line.Account
                .TransactionDate = targetJournal.TransactionDate
                .AnalysisCode = line.AnalysisCode
                .Reference = line.Reference
                .Description = line.Description
                .Debit = line.Debit
                .Credit = line.Credit
                .Notes = line.Notes
                .Project = line.Project
            End With
            Return newItem
        End Function

#End Region

#End Region

#Region " Rules "

        ''' <summary>
        ''' Determines if a property is writeable based on the status of the object
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' IncrementReference can be written only while CopyPreviousLinesReference is True. All
            ' other properties defer to the base rules.
            If propertyName.Equals(_IncrementReferenceProperty.Name) AndAlso CopyPreviousLinesReference = False Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The base rules are added first, then the journal-specific ones. The trailing 0 and 1 on
        ''' the analysis code rules are rule priorities, so AnalysisCodeValueUpdated runs before
        ''' AnalysisCodeRequired.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Duplicate checking for automatic numbers is pointed at the JournalNumber and
            ' JournalId columns of [gl].[Journal].
            ValidationRules.AddRule(Of Journal, NoAutoNumberDuplicatesAllowedArgs) _
                (AddressOf NoDuplicateAutoTransactionNumberAllowed, _
                New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _
                                                      _IdProperty.Name, _
                                                      _IsAutomaticProperty.Name, _
                                                      "[gl].[Journal]", _
                                                      "JournalNumber", _
                                                      "JournalId", _
                                                      Nothing))

            ValidationRules.AddRule(Of Journal)(AddressOf ProjectValueUpdated, _ProjectProperty, 0)
            ValidationRules.AddRule(Of Journal)(AddressOf TransactionDateValueUpdated, _TransactionDateProperty)
            ValidationRules.AddRule(Of Journal)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of Journal)(AddressOf ValidTurnoverYear, _TransactionDateProperty)
            ValidationRules.AddRule(Of Journal)(AddressOf ProjectRequired, _ProjectProperty)
            ValidationRules.AddRule(Of Journal)(AddressOf AnalysisCodeValueUpdated, _AnalysisCodeProperty, 0)
            ValidationRules.AddRule(Of Journal)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty, 1)
            ValidationRules.AddRule(Of Journal)(AddressOf JournalMustBeBalanced, _LinesProperty)
            ValidationRules.AddRule(Of Journal)(AddressOf IncrementReferenceAllowed, _CopyPreviousLinesReferenceProperty)
        End Sub

        ''' <summary>
        ''' Does work only in the OnFetch rule state. There it clears IncrementReference when
        ''' CopyPreviousLinesReference is False, so a loaded or cloned journal cannot keep an
        ''' increment flag without copying. It never reports an error.
        ''' </summary>
        Private Shared Function IncrementReferenceAllowed(ByVal target As Journal, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnFetch Then
                Return True
            End If

            If target.CopyPreviousLinesReference = False Then
                target.LoadProperty(_IncrementReferenceProperty, False)
            End If

            Return True
        End Function

        Private Shared Function ProjectRequired(ByVal target As Journal, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' A project is demanded only when the GL defaults force one and projects are held on
            ' the header. Project <> Nothing on an Integer means a non-zero id.
            If target.Defaults.GL.ForceProject AndAlso target.Defaults.GL.ProjectLevel = TransactionLevelMethod.ByHeader Then
                e.Description = "A project is required"
                Return (target.Project <> Nothing)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Like the other ValueUpdated rules, it acts only while RuleState is OnFetch. In this
        ''' class CheckRules runs with OnFetch at the end of DataPortal_Fetch and CloneAsNew.
        ''' </summary>
        Private Shared Function ProjectValueUpdated(ByVal target As Journal, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnFetch Then
                Return True
            End If

            target.Lines.RaiseListChangedEvents = False
            ' When projects are not kept on the header, any header project is cleared. When they
            ' are kept on the header, the header value overwrites every line's project, including
            ' 0.
            If target.Defaults.GL.ProjectLevel <> TransactionLevelMethod.ByHeader AndAlso target.Project <> Nothing Then
                target.Project = Nothing
            ElseIf target.Defaults.GL.ProjectLevel = TransactionLevelMethod.ByHeader Then
                For Each Line In target.Lines
                    Line.Project = target.Project
                Next
            End If
            ' Events are switched back on unconditionally after the lines are updated.
            target.Lines.RaiseListChangedEvents = True

            Return True
        End Function

        Private Shared Function AnalysisCodeRequired(ByVal target As Journal, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Mirrors ProjectRequired, using the analysis code force flag and level from the GL
            ' defaults.
            If target.Defaults.GL.ForceAnalysisCode AndAlso target.Defaults.GL.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                e.Description = "An analysis code is required"
                Return (target.AnalysisCode <> Nothing)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Follows the same pattern as ProjectValueUpdated for analysis codes: clear the header
        ''' value when codes are not held on the header, or push the header value to every line when
        ''' they are.
        ''' </summary>
        Private Shared Function AnalysisCodeValueUpdated(ByVal target As Journal, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnFetch Then
                Return True
            End If

            target.Lines.RaiseListChangedEvents = False
            If target.Defaults.GL.AnalysisCodeLevel <> TransactionLevelMethod.ByHeader AndAlso target.AnalysisCode <> Nothing Then
                target.AnalysisCode = Nothing
            ElseIf target.Defaults.GL.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                For Each Line In target.Lines
                    Line.AnalysisCode = target.AnalysisCode
                Next
            End If
            target.Lines.RaiseListChangedEvents = True

            Return True
        End Function

        ''' <summary>
        ''' In the OnFetch state, stamps the header date onto every line, so all lines share one
        ''' date after fetch or clone.
        ''' </summary>
        Private Shared Function TransactionDateValueUpdated(ByVal target As Journal, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnFetch Then
                Return True
            End If

            target.Lines.RaiseListChangedEvents = False
            For Each Line In target.Lines
                Line.TransactionDate = target.TransactionDate
            Next
            target.Lines.RaiseListChangedEvents = True

            Return True
        End Function

        ''' <summary>
        ''' Sums Debit minus Credit over all lines. Debit 100 against Credit 90 gives 10 and reports
        ''' 10 on the debit side. A sum of -5 reports 5 on the credit side. An empty journal sums to
        ''' 0 and passes.
        ''' </summary>
        Private Shared Function JournalMustBeBalanced(ByVal target As Journal, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim s As Decimal
            s = (From o In target.Lines Select o.Debit - o.Credit).Sum()
            If s <> 0 Then
                e.Description = String.Format(UserDefaultManager.GetManager.CM.Currency.NumberFormat, _
                    "The journal is out of balance by {0:n} on the {1:n} side", Math.Abs(s), If(s < 0, "credit", "debit"))
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

#Region " Constructor "

        ''' <summary>
        ''' The constructor is private so instances come only from the factory and data portal
        ''' methods.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Fetch And Clone "

        ''' <summary>
        ''' Loads the journal by id through GetObject and returns the result of
        ''' Core.ObjectCloner.CloneAsNew instead of the loaded instance.
        ''' </summary>
        Public Shared Function FetchAndClone( _
              ByVal sourceObject As ITransaction, _
              ByVal transactionId As Integer) As Journal

            Dim originalJournal = GetObject(sourceObject, transactionId)

            Return Core.ObjectCloner.CloneAsNew(Of Journal)(originalJournal)
        End Function

#End Region

#Region " Get the Object "


        Public Overloads Shared Function GetObject(
        ByVal sourceObject As ITransaction,
        ByVal transactionNumber As String) As Journal

            ' Finds the id by journal number with a parameterised scalar query, then delegates to
            ' the id-based GetObject. A null result means no match and raises
            ' DoesNotExistException.
            Dim journalId = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", "JournalId", "[gl].[Journal]", "JournalNumber"), "@TransactionNumber", transactionNumber)

            If journalId IsNot Nothing Then Return GetObject(sourceObject, journalId.Value)

            Throw New DoesNotExistException(GetType(Journal))
        End Function

#End Region

#Region " Create the Object "

        ''' <summary>
        ''' Overrides the default create method as we also need to load the default values
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            ' A new journal gets its Id from GetNextId, today's system date, an empty line list
            ' and all three copy flags set, before the base create runs.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_LinesProperty, JournalLineList.NewList)
            LoadProperty(_CopyPreviousLinesReferenceProperty, True)
            LoadProperty(_IncrementReferenceProperty, True)
            LoadProperty(_CopyPreviousLinesDescriptionProperty, True)
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Fetch the Object "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Journal, Integer))
            ' The [gl].[getJournal] procedure returns two result sets: the header row first, then
            ' the lines, which are read after NextResult.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = ctx.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[gl].[getJournal]"
                    cm.Parameters.AddWithValue("@JournalId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        If dr.Read Then
                            With dr
                                LoadProperty(_IdProperty, .GetInteger("JournalId"))
                                LoadProperty(_TransactionNumberProperty, .GetString("JournalNumber"))
                                ' IsAutomatic is set from the current numbering setting rather
                                ' than from a stored column.
                                If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                                LoadProperty(_CopyPreviousLinesDescriptionProperty, .GetBoolean("CopyPreviousLinesDescription"))
                                LoadProperty(_CopyPreviousLinesReferenceProperty, .GetBoolean("CopyPreviousLinesReference"))
                                LoadProperty(_IncrementReferenceProperty, .GetBoolean("IncrementReference"))
                                ' A stored IsPosted flag puts the loaded journal into the
                                ' processed state.
                                If .GetBoolean("IsPosted") Then MarkProcessed()
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                dr.NextResult()

                                LoadProperty(_LinesProperty, JournalLineList.GetList(dr))
                            End With
                        Else
                            ' No header row for the id raises DoesNotExistException.
                            Throw New DoesNotExistException(Me.GetType())
                        End If
                        ' Runs the rules in the OnFetch state, which triggers the ValueUpdated
                        ' rules that bring the lines into line with the header.
                        CheckRules(ValidationRuleState.OnFetch)
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region " Insert the Object "

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            ' An ordinary save, whether insert or update, writes through the shared merge with
            ' IsPosted False inside a transaction scope. Only DoProcess writes posted.
            DoInsertUpdate(False)
        End Sub

#End Region

#Region " Update the Object "

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate(False)
        End Sub

#End Region

#Region " Delete the Object "

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Journal, Integer))
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The delete is logged before the [gl].[deleteJournal] procedure runs, within the
                ' same transaction scope.
                ApplicationLog.WriteEntry(criteria.Value, GetType(Journal), ApplicationLogAction.Delete)
                Using cm As SqlCommand = ctx.Connection.CreateCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[gl].[deleteJournal]"
                    cm.Parameters.AddWithValue("@JournalId", criteria.Value)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Common Save Methods "

        ''' <summary>
        ''' One merge procedure handles both insert and update. IsPosted separates processing from
        ''' an ordinary save, and the caller's transaction scope covers the header and the children
        ''' saved below.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = ctx.Connection.CreateCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[gl].[mergeJournal]"
                    ' Input/output parameter: the procedure returns the stored journal id in it,
                    ' which is read back for new journals.
                    Dim IdParam As SqlParameter = cm.Parameters.AddWithValue("@JournalId", Me.Id)
                    IdParam.Direction = ParameterDirection.InputOutput
                    ' Sent as the local time and read back after execution, so the object holds
                    ' the timestamp the procedure returns.
                    Dim LastModifiedOn As SqlParameter = cm.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    LastModifiedOn.Direction = ParameterDirection.InputOutput

                    ' Automatic numbers are drawn only for new automatic journals, just before the
                    ' write, so an existing journal keeps its number.
                    If Me.IsAutomatic AndAlso Me.IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(GetType(Journal)))

                    cm.Parameters.AddWithValue("@JournalNumber", Me.TransactionNumber)
                    cm.Parameters.AddWithValue("@Description", Me.Description)
                    cm.Parameters.AddWithValue("@TransactionDate", Me.TransactionDate)
                    cm.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                    cm.Parameters.AddWithValue("@IsPosted", IsPosted)
                    cm.Parameters.AddWithValue("@ProjectId", Me.Project)
                    cm.Parameters.AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                    cm.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                    cm.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    cm.Parameters.AddWithValue("@CopyPreviousLinesDescription", Me.CopyPreviousLinesDescription)
                    cm.Parameters.AddWithValue("@CopyPreviousLinesReference", Me.CopyPreviousLinesReference)
                    cm.Parameters.AddWithValue("@IncrementReference", Me.IncrementReference)

                    ' The batch and sequence numbers are passed only when posting.
                    If IsPosted Then
                        cm.Parameters.AddWithValue("@BatchNo", BatchNo)
                        cm.Parameters.AddWithValue("@SequenceNo", SequenceNo)
                    End If
                    cm.ExecuteNonQuery()

                    _LastModifiedBy = Principal.CurrentPrincipal().UserName
                    _LastModifiedDateTime = Convert.ToDateTime(LastModifiedOn.Value)

                    ' IsNew is still True at this point, so a first insert loads the returned id
                    ' and takes the modification user and time as its creation values.
                    If IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(IdParam.Value))
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                    ' A posted write is logged as Process. Otherwise the entry is Insert or
                    ' Update, depending on whether the journal was new.
                    If IsPosted Then
                        ApplicationLog.WriteEntry(Convert.ToInt32(IdParam.Value), GetType(Journal), ApplicationLogAction.Process)
                    Else
                        ApplicationLog.WriteEntry(Convert.ToInt32(IdParam.Value), GetType(Journal), If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                    End If

                    ' The lines are saved after the header write, so they are saved with the
                    ' header's Id already loaded.
                    FieldManager.UpdateChildren(Me)
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region " IDocument "

        Private ReadOnly Property IDocument_AccountId As Integer Implements ITransactionDocument.AccountId
            Get
                ' A journal has no single account, so the document account id is 0.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IDocument_SourceTransactionType As TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property IDocument_TransactionId As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property IDocument_TransactionReference As String Implements ITransactionDocument.TransactionReference
            Get
                Return TransactionNumber
            End Get
        End Property

        Private ReadOnly Property IDocument_TransactionType As TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

#End Region

#Region " ICloneAsNew "

        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' Turns the instance into a new, unsaved journal. It gets a fresh Id, and its number
            ' is reset to the auto-number default text when automatic numbering is on, or to an
            ' empty string otherwise.
            MarkNew()
            LoadProperty(_IdProperty, GetNextId())
            If UseAutomaticNumbering Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText())
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TransactionNumberProperty, String.Empty)
            End If
            ' The date is reset to the system date, then the OnFetch rules push that date, and the
            ' header project and analysis code, down to the copied lines.
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

#End Region

#Region " Import Format "

        Public Class ImportFormat

        End Class

#End Region

    End Class


End Namespace
