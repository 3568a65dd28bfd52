' Represents a debtors customer journal as a CSLA business object: a header (description,
' numbering, offset method and copy-from-previous-line flags) that owns a list of
' CustomerJournalLine rows. Data is fetched and merged through the [dr] stored procedures, and the
' header is written before FieldManager.UpdateChildren saves the lines. Posting builds general
' ledger, debtor and bank postings from the lines, and DoProcess writes the journal as posted.
' Lines can also be bulk-imported from a DataTable, which is handed back holding only the failed
' rows, each with an Error column. The IncrementReference flag is tied to
' CopyPreviousLinesReference through CanWriteProperty and a validation rule.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Admin

Namespace Debtors.Transaction

  <Serializable()>
  Partial Public NotInheritable Class CustomerJournal
    Inherits Core.Transaction.CalvefenTransactionBase(Of CustomerJournal, CustomerJournalLineList, CustomerJournalLine)

    Implements ICustomerJournalTransaction, Core.Transaction.ITransactionDocument, ICloneAsNew

#Region " Property Registration "

    ''' <summary>
    ''' Id is set only through LoadProperty (create, fetch, merge output, clone); the public
    ''' property has no setter.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description", "Description", String.Empty))
    Private Shared ReadOnly _OffsetMethodProperty As PropertyInfo(Of Enumerations.OffsetMethod) = RegisterProperty(Of Enumerations.OffsetMethod)(New PropertyInfo(Of Enumerations.OffsetMethod)("OffsetMethod"))
    ''' <summary>
    ''' IncrementReference is writable only while CopyPreviousLinesReference is True; see
    ''' CanWriteProperty and IncrementReferenceAllowed.
    ''' </summary>
    Private Shared ReadOnly _IncrementReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IncrementReference"))
    Private Shared ReadOnly _CopyPreviousLinesDateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("CopyPreviousLinesDate"))
    Private Shared ReadOnly _CopyPreviousLinesDescriptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("CopyPreviousLinesDescription"))
    Private Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("CopyPreviousLinesReference"))

#End Region


#Region " Properties "

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return MyBase.GetProperty(_IdProperty)
      End Get
    End Property

    Public Overrides ReadOnly Property TransactionType As Enumerations.TransactionType
      Get
        Return Enumerations.TransactionType.CustomerJournal
      End Get
    End Property


    ''' <summary>
    ''' Alias that reads and writes TransactionNumber, so both names share one stored value.
    ''' </summary>
    <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
    Public Property CustomerJournalNumber As String
      Get
        Return TransactionNumber
      End Get
      Set(value As String)
        TransactionNumber = value
      End Set
    End Property

    <Validation.StringLength(50)>
    Public Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    Public Property OffsetMethod() As Enumerations.OffsetMethod Implements ICustomerJournalTransaction.OffsetMethod
      Get
        Return GetProperty(_OffsetMethodProperty)
      End Get
      Set(ByVal value As Enumerations.OffsetMethod)
        SetProperty(_OffsetMethodProperty, value)
      End Set
    End Property

    Public Property CopyPreviousLinesDescription() As Boolean Implements ICustomerJournalTransaction.CopyPreviousLinesDescription
      Get
        Return GetProperty(_CopyPreviousLinesDescriptionProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_CopyPreviousLinesDescriptionProperty, value)
      End Set
    End Property

    Public Property CopyPreviousLinesReference() As Boolean Implements ICustomerJournalTransaction.CopyPreviousLinesReference
      Get
        Return GetProperty(_CopyPreviousLinesReferenceProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_CopyPreviousLinesReferenceProperty, value)
      End Set
    End Property

    Public Property CopyPreviousLinesDate() As Boolean Implements ICustomerJournalTransaction.CopyPreviousLinesDate
      Get
        Return GetProperty(_CopyPreviousLinesDateProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_CopyPreviousLinesDateProperty, value)
      End Set
    End Property

    Public Property IncrementReference() As Boolean Implements ICustomerJournalTransaction.IncrementReference
      Get
        Return GetProperty(_IncrementReferenceProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IncrementReferenceProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gathers each distinct TransactionDate across the lines, because every line carries its own
    ''' date. For example, lines dated the 1st, 1st and 3rd yield two dates. Lines that are not
    ''' CustomerJournalLine are skipped.
    ''' </summary>
    Protected Overrides ReadOnly Property TransactionDatesToCheck As System.Collections.Generic.IEnumerable(Of Date)
      Get
        Dim Dates As New List(Of Date)
        For Each Line As Core.Transaction.ITransactionLine In Lines
          If TypeOf Line Is CustomerJournalLine AndAlso (Not Dates.Contains(CType(Line, CustomerJournalLine).TransactionDate)) Then
            Dates.Add(CType(Line, CustomerJournalLine).TransactionDate)
          End If
        Next
        Return Dates
      End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Removes every line whose Customer is 0. ToList materialises the query first, so removals
    ''' don't alter the sequence being walked. List-changed events are suppressed during removal,
    ''' and the previous setting is restored in Finally even if a removal throws.
    ''' </summary>
    Public Overrides Sub ClearNewLines()
      Dim RaiseEvent_Save As Boolean = Lines.RaiseListChangedEvents
      Try
        Lines.RaiseListChangedEvents = False
        Call (From Line In Lines Where Line.Customer = 0).ToList.ForEach(Function(obj) Lines.Remove(obj))
      Finally
        Lines.RaiseListChangedEvents = RaiseEvent_Save
      End Try
    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Any line with a customer but no account (Account <= 0) makes the journal invalid
        ' regardless of the base rules. Lines with Customer 0 are not checked here.
        If (From Line In Lines Where Line.Customer > 0 AndAlso Line.Account <= 0).Any Then
          Return False
        Else
          Return MyBase.IsValid
        End If
      End Get
    End Property

#End Region

#Region " Overrides "

    ''' <summary>
    ''' The base postings are added first, then each line appends its own GL postings to the same
    ''' Postings list.
    ''' </summary>
    Protected Overrides Sub AddGeneralLedgerPostings(AutoPostings As Core.Transaction.AutoPostingList, ByVal Postings As List(Of Core.Transaction.IPostGLTransactionLine))
      MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

      ' do parent lines
      For Each Line As CustomerJournalLine In Lines
        Line.AddGeneralLedgerPostings(AutoPostings, Postings)
      Next
    End Sub

    ''' <summary>
    ''' Yields one debtor posting per line, carrying base and transaction-currency amounts, the
    ''' line's offsets, and the header's Id and TransactionNumber.
    ''' </summary>
    Protected Overrides ReadOnly Property DebtorLedgerPostings As IEnumerable(Of Core.Transaction.IPostDRTransactionLine)
      Get
        Dim Postings As New List(Of Core.Transaction.IPostDRTransactionLine)
        For Each Line As CustomerJournalLine In Lines
          ' The unrealised gain is split by sign into the last two arguments. A positive value
          ' goes in the gain slot and Nothing in the loss slot. Otherwise the gain slot gets
          ' Nothing and the loss slot gets the negated value, so -25 becomes a loss of 25.
          Postings.Add(Core.Transaction.DRPosting.NewObject(Line.Customer, Line.Id, Me.Id, Me.TransactionType, Line.BaseDebit, Line.BaseCredit, Line.BaseOutstanding, Line.Debit, Line.Credit, Line.Outstanding, Line.CurrencyDetails.Id, Line.ExchangeRateIsFixed, Line.ExchangeRate, Line.Description, Me.TransactionNumber, Line.Reference, Line.TransactionDate, Line.TransactionType, Line.OffsetLines, If(Line.UnRealisedGain > 0, Line.UnRealisedGain, Nothing), If(Line.UnRealisedGain > 0, Nothing, -Line.UnRealisedGain)))
        Next
        Return Postings
      End Get
    End Property

    ''' <summary>
    ''' Only lines whose account is a bank or a credit card produce bank postings; all other lines
    ''' are skipped.
    ''' </summary>
    Protected Overrides ReadOnly Property BankPostings As IEnumerable(Of Core.Transaction.IPostBKTransactionLine)
      Get
        Dim Postings As New List(Of Core.Transaction.IPostBKTransactionLine)
        For Each Line As CustomerJournalLine In Lines
          If Line.AccountDetails.AccountType.IsBank OrElse Line.AccountDetails.AccountType.IsCreditCard Then
            Dim bankDetail As GeneralLedger.BankAccountDetailInfo = GeneralLedger.BankAccountDetailInfo.GetObject(Line.Account)
            ' Credit card accounts and base-currency banks are posted with BaseDebit/BaseCredit. A
            ' bank whose currency is not the base currency is posted with the line's
            ' transaction-currency Debit/Credit instead.
            If Line.AccountDetails.AccountType.IsCreditCard OrElse (Line.AccountDetails.AccountType.IsBank AndAlso bankDetail.Currency.IsBaseCurrency) Then
              Postings.Add(Core.Transaction.BKPosting.NewObject(Line.Account, Line.Id, Id, TransactionType, Line.BaseDebit, Line.BaseCredit, Line.Description, Line.Reference, "Journals", Line.TransactionDate, TransactionType, True))
            ElseIf Line.AccountDetails.AccountType.IsBank AndAlso Not bankDetail.Currency.IsBaseCurrency Then
              Postings.Add(Core.Transaction.BKPosting.NewObject(Line.Account, Line.Id, Id, TransactionType, Line.Debit, Line.Credit, Line.Description, Line.Reference, "Journals", Line.TransactionDate, TransactionType, True))
            End If
          End If
        Next
        Return Postings
      End Get
    End Property

    ''' <summary>
    ''' Validates with the OnUpdate rule state, then saves the journal as posted.
    ''' </summary>
    Protected Overrides Sub DoProcess()
      CheckRules(Validation.ValidationRuleState.OnUpdate)

      ' Every line is marked dirty so that UpdateChildren in DoInsertUpdate treats all of them as
      ' changed and writes them with the posted header, not only the edited ones.
      Lines.ToList.ConvertAll(Of Core.Transaction.ITransactionLine)(Function(obj) obj).ForEach(Sub(obj As Core.Transaction.ITransactionLine) If Not obj.IsDirty Then obj.MarkAsDirty())
      ' Offsets are forced to ByTransaction before the posted write.
      OffsetMethod = Enumerations.OffsetMethod.ByTransaction
      ' True makes the merge send @IsPosted as true together with BatchNo and SequenceNo, and log
      ' a Process entry.
      DoInsertUpdate(True)
    End Sub

    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)
    End Sub

    Public Overrides ReadOnly Property CanImportTransactionLines As Boolean
      Get
        ' Import is allowed on an unprocessed journal, or on a processed one only when
        ' AllowWriteAfterProcess is set. In both cases the Lines property must also be writable.
        Return ((AllowWriteAfterProcess AndAlso IsProcessed) OrElse Not IsProcessed) AndAlso CanWriteProperty("Lines")
      End Get
    End Property

    ''' <summary>
    ''' Returns an empty table with the column names and types that ImportTransactionLines reads.
    ''' Only Customer and Account are required by ValidateDataTable.
    ''' </summary>
    Public Overrides Function ImportTransactionLinesLayout() As DataTable
      Dim dt As New DataTable
      dt.Columns.Add("Customer", GetType(String))
      dt.Columns.Add("Reference", GetType(String))
      dt.Columns.Add("Description", GetType(String))
      dt.Columns.Add("Account", GetType(String))
      dt.Columns.Add("Debit", GetType(Decimal))
      dt.Columns.Add("Credit", GetType(Decimal))
      dt.Columns.Add("Project", GetType(String))
      dt.Columns.Add("AnalysisCode", GetType(String))
      dt.Columns.Add("SalesRepresentative", GetType(String))
      dt.Columns.Add("TransactionDate", GetType(Date))
      Return dt
    End Function

    ''' <summary>
    ''' First renames the alternate column names in place (AccountNumber, SalesRep, Date), then
    ''' requires Customer and Account. When both are missing, the names gather as
    ''' "Customer,Account," and the trailing comma is cut off before throwing. A table that has both
    ''' columns passes silently.
    ''' </summary>
    Private Sub ValidateDataTable(lines As DataTable)
      Dim columns As DataColumnCollection = lines.Columns
      Dim Msg As String = ""
      If columns.Contains("AccountNumber") Then
        columns("AccountNumber").ColumnName = "Account"
      End If
      If columns.Contains("SalesRep") Then
        columns("SalesRep").ColumnName = "SalesRepresentative"
      End If
      If columns.Contains("Date") Then
        columns("Date").ColumnName = "TransactionDate"
      End If

      If Not columns.Contains("Customer") Then
        Msg = String.Format("{0}{1},", Msg, "Customer")
      End If
      If Not columns.Contains("Account") Then
        Msg = String.Format("{0}{1},", Msg, "Account")
      End If

      If Not String.IsNullOrWhiteSpace(Msg) Then
        Throw New System.Exception(String.Format("Error in import file.{0} The following required column(s) could not be found : {1}", Environment.NewLine, Msg.Substring(0, Msg.Length - 1)))
      End If
    End Sub
    ''' <summary>
    ''' Does nothing when import is not allowed. Codes in the Customer, Account, Project,
    ''' AnalysisCode and SalesRepresentative columns are resolved through lookup dictionaries
    ''' fetched once, before the loop.
    ''' </summary>
    Public Overrides Sub ImportTransactionLines(transactionLines As DataTable)
      If CanImportTransactionLines Then
        ValidateDataTable(transactionLines)
        Dim CustomerDictionary As Dictionary(Of String, Integer) = CustomerLookupInfoList.GetDictionary()
        Dim accountDictionary As Dictionary(Of String, Integer) = GeneralLedger.AccountLookupInfoList.GetDictionary()
        Dim projectDictionary As Dictionary(Of String, Integer) = GeneralLedger.ProjectLookupInfoList.GetDictionary()
        Dim analysisCodeDictionary As Dictionary(Of String, Integer) = Common.AnalysisCodeLookupInfoList.GetDictionary()

        Dim salesRepDictionary As Dictionary(Of String, Integer) = SalesRepresentativeLookupInfoList.GetDictionary()

        ' Added to the caller's table. Failed rows keep their message here while successful rows
        ' are removed, so the table ends up holding only the failures.
        Dim dataColumn As New DataColumn("Error", GetType(String))
        transactionLines.Columns.Add(dataColumn)
        ' index tracks the current row's position in the table. It stays put when a successful row
        ' is removed and advances only past a failed row. For rows A (ok), B (bad), C (ok): A is
        ' removed at 0, B gets its error at 0 and index becomes 1, then C is removed at 1.
        Dim index = 0
        Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
        Try
          Lines.RaiseListChangedEvents = False
          Dim line As CustomerJournalLine = Nothing
          Using extendDr = New ExtendedSafeDataReader(transactionLines.CreateDataReader())
            Dim ianCodeStr As String
            While (extendDr.Read())
              Dim sb As New System.Text.StringBuilder()
              sb.Clear()
              Try
                Dim customerCodeStr As String = ""
                ' Parse problems are appended to sb rather than thrown; the True argument marks
                ' Customer and Account as required.
                Dim customer As Integer? = extendDr.ParseInteger("Customer", sb, CustomerDictionary, customerCodeStr, True, Nothing, "", "")

                Dim accountCodeStr As String = ""
                Dim accountCode As Integer? = extendDr.ParseInteger("Account", sb, accountDictionary, accountCodeStr, True, Nothing, "", "")
                Dim description As String = extendDr.ParseString("Description", sb, False, Nothing, "", "")
                Dim reference As String = extendDr.ParseString("Reference", sb, False, Nothing, "", "")
                Dim debit As Decimal? = extendDr.ParseDecimal("Debit", sb, False, Nothing, "", "")
                Dim credit As Decimal? = extendDr.ParseDecimal("Credit", sb, False, Nothing, "", "")

                Dim projectCodeStr As String = ""
                Dim projectCode As Integer? = extendDr.ParseInteger("Project", sb, projectDictionary, projectCodeStr, False, Nothing, "", "")

                ianCodeStr = ""
                Dim analysisCode As Integer? = extendDr.ParseInteger("AnalysisCode", sb, analysisCodeDictionary, ianCodeStr, False, Nothing, "", "")
                Dim transDate As Date? = extendDr.ParseDate("TransactionDate", sb, False, Nothing, "", "")
                Dim salesRepStr As String = ""
                Dim salesRep As Integer? = extendDr.ParseInteger("SalesRepresentative", sb, salesRepDictionary, salesRepStr, False, Nothing, "", "")

                ' A line is created only when every column parsed without a message.
                If sb.Length <= 0 Then
                  Try
                    line = Nothing
                    line = Lines.AddNew()
                    ' Each field is assigned only when CheckReadOnly returns True. CheckReadOnly
                    ' receives sb as well, so it can add its own messages.
                    If Commands.CommonCommands.CheckReadOnly(sb, "Customer", line, customer, customerCodeStr, "") Then
                      line.Customer = customer.Value
                    End If

                    If Commands.CommonCommands.CheckReadOnly(sb, "Account", line, accountCode, accountCodeStr, "") Then
                      line.Account = accountCode.Value
                    End If

                    If Commands.CommonCommands.CheckReadOnly(sb, "Reference", line, reference, "", "") Then
                      line.Reference = reference
                    End If

                    If Commands.CommonCommands.CheckReadOnly(sb, "Description", line, description, "", "") Then
                      line.Description = description
                    End If


                    If Commands.CommonCommands.CheckReadOnly(sb, "Debit", line, debit, "", "") Then
                      line.Debit = debit.Value
                    End If

                    If Commands.CommonCommands.CheckReadOnly(sb, "Credit", line, credit, "", "") Then
                      line.Credit = credit.Value
                    End If
                    If Commands.CommonCommands.CheckReadOnly(sb, "TransactionDate", line, transDate, "", "") Then
                      line.TransactionDate = transDate.Value
                    End If
                    If Commands.CommonCommands.CheckReadOnly(sb, "Project", line, projectCode, projectCodeStr, "") Then
                      line.Project = projectCode.Value
                    End If

                    If Commands.CommonCommands.CheckReadOnly(sb, "AnalysisCode", line, analysisCode, ianCodeStr, "") Then
                      line.AnalysisCode = analysisCode.Value
                    End If
                    If Commands.CommonCommands.CheckReadOnly(sb, "SalesRepresentative", line, salesRep, salesRepStr, "") Then
                      line.SalesRepresentative = salesRep.Value
                    End If

                    ' A line that picked up any message is removed again, so the journal keeps
                    ' only fully applied rows.
                    If sb.Length = 0 Then
                      transactionLines.Rows.RemoveAt(index)
                    Else
                      Lines.Remove(line)
                    End If
                  Catch ex As System.Exception
                    Lines.Remove(line)
                    sb.AppendLine(ex.Message)
                  End Try
                End If
              Catch ex As System.Exception
                sb.AppendLine(ex.Message)
              End Try
              ' Any message marks the row as failed and writes the text into its Error column.
              If sb.Length > 0 Then
                transactionLines.Rows(index)(dataColumn) = sb.ToString()
                index += 1
              End If
            End While
          End Using
        Finally
          ' Events are restored, and a single Lines change is raised after the batch, even if the
          ' loop threw.
          Lines.RaiseListChangedEvents = raiseEvents
          MyBase.PropertyHasChanged(_LinesProperty.Name)
        End Try
        ' ApplyEdit commits the imported lines at the current edit level.
        ApplyEdit()
      End If
    End Sub

    ''' <summary>
    ''' Before cloning, each line drops the offsets that were not modified, so the clone doesn't
    ''' carry them.
    ''' </summary>
    Protected Overrides Sub OnBeforeClone()
      ' removes unmodified offsets from the lines
      Lines.Cast(Of CustomerJournalLine).ToList.ForEach(Sub(obj) obj.RemoveUnmodifiedOffsets())
    End Sub

    ''' <summary>
    ''' After a save that leaves the journal clean and unposted, every line reloads its offsets.
    ''' </summary>
    Protected Overrides Sub OnAfterSave()
      If Not IsDirty AndAlso Not IsProcessed Then
        For Each Line As CustomerJournalLine In Lines
          CType(Line, Core.Transaction.ITransactionLineOffsets).ReloadOffsets()
        Next
      End If
    End Sub

#Region " Reverse "

    ''' <summary>
    ''' The Reverse() will flip the transaction line debits and crdits.
    ''' </summary>
    Public Sub Reverse()
      ' The offset method is switched to ByTransaction, and each line's offsets are unflagged for
      ' processing before its amounts flip.
      Try
        OffsetMethod = Enumerations.OffsetMethod.ByTransaction
        Lines.RaiseListChangedEvents = False
        Lines.ToList.ForEach(Sub(line As CustomerJournalLine)
                               line.OffsetLines.ToList.ForEach(Sub(offset As CustomerOffsetLine) offset.Process = False)
                               ' A line with a credit becomes a debit of the same amount, with the
                               ' credit cleared; otherwise the debit moves to the credit side. For
                               ' example, Credit 100 becomes Debit 100 and Credit 0.
                               If line.Credit <> 0 Then
                                 ' flip
                                 line.Debit = line.Credit
                                 line.Credit = Nothing
                               Else
                                 ' flip
                                 line.Credit = line.Debit
                                 line.Debit = Nothing
                               End If
                             End Sub)
      Finally
        ' Events are switched back on, and one Lines change is raised after all lines have
        ' flipped.
        Lines.RaiseListChangedEvents = True
        MyBase.PropertyHasChanged(_LinesProperty.Name)
      End Try
    End Sub

#End Region

    ''' <summary>
    ''' Makes IncrementReference read-only while CopyPreviousLinesReference is False; every other
    ''' property defers to the base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(_IncrementReferenceProperty.Name) AndAlso CopyPreviousLinesReference = False Then
        Return False
      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' Checks TransactionNumber for duplicates against [dr].[CustomerJournal], given the table,
      ' the number column and the id column to query.
      ValidationRules.AddRule(Of CustomerJournal, Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed, New Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs(CustomerJournal._TransactionNumberProperty, CustomerJournal._IdProperty.Name, CustomerJournal._IsAutomaticProperty.Name, "[dr].[CustomerJournal]", "CustomerJournalNumber", "CustomerJournalId", Nothing))
      ' IncrementReferenceAllowed runs whenever CopyPreviousLinesReference is checked.
      ValidationRules.AddRule(Of CustomerJournal)(AddressOf IncrementReferenceAllowed, _CopyPreviousLinesReferenceProperty)
    End Sub

    ''' <summary>
    ''' Never reports a broken rule, since every path returns True. Only in the ValidateObject state
    ''' does it clear IncrementReference when references are not copied. It uses LoadProperty
    ''' because CanWriteProperty blocks that property in this case.
    ''' </summary>
    Private Shared Function IncrementReferenceAllowed(ByVal target As CustomerJournal, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.RuleState <> Validation.ValidationRuleState.ValidateObject Then
        Return True
      Else
        If target.CopyPreviousLinesReference = False Then
          target.LoadProperty(_IncrementReferenceProperty, False)
        End If
      End If

      Return True
    End Function

#End Region

#Region " Constructors & Factory Methods "

    ''' <summary>
    ''' Private, so instances come only from the factory and data portal methods.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Loads the stored journal, overrides its offset method, and returns a copy made by
    ''' ObjectCloner.CloneAsNew rather than the fetched instance.
    ''' </summary>
    Public Shared Function FetchAndClone(ByVal sourceObject As Core.Transaction.ITransaction, ByVal transactionId As Integer, offsetMethod As Enumerations.OffsetMethod) As CustomerJournal
      Dim obj As CustomerJournal = GetObject(sourceObject, transactionId)
      obj.LoadProperty(_OffsetMethodProperty, offsetMethod)

      Return ObjectCloner.CloneAsNew(Of CustomerJournal)(obj)
    End Function

    Public Overloads Shared Function GetObject(sourceObject As Core.Transaction.ITransaction, ByVal transactionNumber As String) As CustomerJournal
      ' Resolves the journal number to its id with a scalar query. The interpolated parts are
      ' fixed literals, and the number is passed as the @TransactionNumber parameter.
      Dim Id As Integer? = Core.Data.ScalarCommand.Execute(Of Integer?)($"SELECT {"CustomerJournalId"} FROM {"[dr].[CustomerJournal]"}
                                                    WHERE {"CustomerJournalNumber"} = @TransactionNumber", "@TransactionNumber", transactionNumber)

      ' An unknown number raises DoesNotExistException instead of returning Nothing.
      If Id.HasValue Then
        Return GetObject(sourceObject, Id.Value)
      Else
        Throw New DoesNotExistException(GetType(CustomerJournal))
      End If
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' A new journal gets its Id from GetNextId, an empty line list, ByOffset offsets and all copy
    ''' flags off, before the base create runs.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_LinesProperty, CustomerJournalLineList.NewList)
      LoadProperty(_OffsetMethodProperty, Enumerations.OffsetMethod.ByOffset)
      LoadProperty(_CopyPreviousLinesDescriptionProperty, False)
      LoadProperty(_CopyPreviousLinesReferenceProperty, False)
      LoadProperty(_CopyPreviousLinesDateProperty, False)
      LoadProperty(_IncrementReferenceProperty, False)
      MyBase.DataPortal_Create()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomerJournal, Integer))
      ' Fetched journals start as ByOffset; the offset method is not read from the database.
      LoadProperty(_OffsetMethodProperty, Enumerations.OffsetMethod.ByOffset)
      Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[getCustomerJournal]"
          cmd.Parameters.AddWithValue("@CustomerJournalId", criteria.Value)
          Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' An empty first result set means no journal has that id.
            If Not dr.Read Then Throw New DoesNotExistException(Me.GetType())
            With dr
              LoadProperty(_IdProperty, .GetInteger("CustomerJournalId"))
              LoadProperty(_TransactionNumberProperty, .GetString("CustomerJournalNumber"))

              ' IsAutomatic comes from the current numbering setting, not from the stored row.
              If UseAutomaticNumbering Then
                LoadProperty(_IsAutomaticProperty, True)
              End If

              LoadProperty(_DescriptionProperty, .GetString("Description"))

              LoadProperty(_CopyPreviousLinesDescriptionProperty, .GetBoolean("CopyPreviousLinesDescription"))
              LoadProperty(_CopyPreviousLinesReferenceProperty, .GetBoolean("CopyPreviousLinesReference"))
              LoadProperty(_CopyPreviousLinesDateProperty, .GetBoolean("CopyPreviousLinesDate"))
              LoadProperty(_IncrementReferenceProperty, .GetBoolean("IncrementReference"))
              ' A posted journal is marked processed, which affects CanImportTransactionLines and
              ' OnAfterSave.
              If .GetBoolean("IsPosted") Then MarkProcessed()

              _CreatedBy = .GetString("CreatedBy")
              _CreationDateTime = .GetDateTime("CreatedOn")
              _LastModifiedBy = .GetString("LastModifiedBy")
              _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

              ' The second result set holds the lines, which CustomerJournalLineList.GetList reads
              ' from the same reader.
              .NextResult()
              LoadProperty(_LinesProperty, CustomerJournalLineList.GetList(dr))

              ' Rules run in the OnFetch state once both header and lines are loaded.
              CheckRules(Validation.ValidationRuleState.OnFetch)
            End With
          End Using
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Insert and update both call DoInsertUpdate(False) inside a TransactionScope, saving the
    ''' journal as unposted.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CustomerJournal, Integer))
      Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Enumerations.ApplicationLogAction.Delete)
        Using cmd As SqlCommand = cm.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[deleteCustomerJournal]"
          With cmd
            .Parameters.AddWithValue("@CustomerJournalId", criteria.Value)
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Merges the header through [dr].[mergeCustomerJournal] and then saves the children. In this
    ''' class, only DoProcess passes True.
    ''' </summary>
    Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)
      Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[mergeCustomerJournal]"
          With cmd
            ' InputOutput, so the procedure can return the stored id; a new journal replaces its
            ' provisional Id with it.
            Dim id As SqlParameter = .Parameters.AddWithValue("@CustomerJournalId", Me.Id)
            id.Direction = ParameterDirection.InputOutput

            ' The procedure returns the stored timestamp, which becomes LastModifiedDateTime.
            Dim lastModifiedOn As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
            lastModifiedOn.Direction = ParameterDirection.InputOutput

            ' A new automatic journal draws its real number here, just before it is written;
            ' existing journals keep the number they have.
            If IsAutomatic AndAlso IsNew Then
              LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetNext(Me.GetType()))
            End If

            .Parameters.AddWithValue("@CustomerJournalNumber", TransactionNumber)
            .Parameters.AddWithValue("@Description", Description)

            .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
            .Parameters.AddWithValue("@IsPosted", IsPosted)

            .Parameters.AddWithValue("@CopyPreviousLinesDescription", CopyPreviousLinesDescription)
            .Parameters.AddWithValue("@CopyPreviousLinesReference", CopyPreviousLinesReference)
            .Parameters.AddWithValue("@CopyPreviousLinesDate", CopyPreviousLinesDate)
            .Parameters.AddWithValue("@IncrementReference", IncrementReference)

            .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
            .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

            ' Batch and sequence numbers are sent only on a posted write.
            If IsPosted Then
              .Parameters.AddWithValue("@BatchNo", BatchNo)
              .Parameters.AddWithValue("@SequenceNo", SequenceNo)
            End If

            .ExecuteNonQuery()

            _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
            _LastModifiedDateTime = Convert.ToDateTime(lastModifiedOn.Value)
            ' On a first save IsNew is still True at this point, so the creation fields are copied
            ' from the modification fields.
            If IsNew Then
              LoadProperty(_IdProperty, Convert.ToInt32(id.Value))
              _CreatedBy = _LastModifiedBy
              _CreationDateTime = _LastModifiedDateTime
            End If

            If IsPosted Then
              ApplicationLog.WriteEntry(Me.Id, Me.GetType(), Enumerations.ApplicationLogAction.Process)
            Else
              ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(IsNew, Enumerations.ApplicationLogAction.Create, Enumerations.ApplicationLogAction.Update))
            End If
            ' Children are saved last, after Id has been loaded from the output parameter.
            FieldManager.UpdateChildren(Me)
          End With
        End Using
      End Using
    End Sub

#End Region

#Region " Interface Implementations "

#Region " ITransactionDocument "

    ''' <summary>
    ''' Always returns 0; the header holds no account, since accounts are set per line.
    ''' </summary>
    Private ReadOnly Property ITransactionDocument_AccountId As Integer Implements Core.Transaction.ITransactionDocument.AccountId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ITransactionDocument_SourceTransactionType As Enumerations.TransactionType Implements Core.Transaction.ITransactionDocument.SourceTransactionType
      Get
        Return TransactionType
      End Get
    End Property

    Private ReadOnly Property ITransactionDocument_TransactionId As Integer Implements Core.Transaction.ITransactionDocument.TransactionId
      Get
        Return Id
      End Get
    End Property

    Private ReadOnly Property ITransactionDocument_TransactionReference As String Implements Core.Transaction.ITransactionDocument.TransactionReference
      Get
        Return TransactionNumber
      End Get
    End Property

    Private ReadOnly Property ITransactionDocument_TransactionType As Enumerations.TransactionType Implements Core.Transaction.ITransactionDocument.TransactionType
      Get
        Return TransactionType
      End Get
    End Property

#End Region

#Region " ICloneAsNew "

    ''' <summary>
    ''' Turns a copy into a new journal. It marks the copy new, assigns a fresh Id, and resets the
    ''' number either to the automatic default text (with IsAutomatic set) or to empty, then reruns
    ''' the OnFetch rules.
    ''' </summary>
    Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
      Me.MarkNew()
      Me.LoadProperty(_IdProperty, GetNextId)
      If UseAutomaticNumbering Then
        Me.LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetDefaultText)
        Me.LoadProperty(_IsAutomaticProperty, True)
      Else
        Me.LoadProperty(_TransactionNumberProperty, String.Empty)
      End If
      CheckRules(Validation.ValidationRuleState.OnFetch)
    End Sub

#End Region

#End Region

    Public Class ImportFormat
    End Class

  End Class

End Namespace
