' Keeps one bank statement reconciliation for a bank account as a CSLA business object. Fetching
' by account loads the account's open (unprocessed) reconciliation, or builds a new one whose
' balances, reference and dates carry on from the latest processed one; saving goes through a
' merge stored procedure and then the child lines. Ticking a detail line's TempPresented flag
' raises a child change that reruns the balance rule, which totals the reconciled and unreconciled
' amounts and then rechecks that the statement closing balance matches. The fields
' ignoreRecalculation, hasBeenReconciledPreviously and previousReconciliationEndDate are set
' during fetch and read by the rules, and once Processed is set CanWriteProperty refuses every
' write.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Security

Namespace Cashbook.Transaction
    ''' <summary>
    ''' Most transaction interface members below return fixed values; the working parts are the
    ''' balances, the statement lines and the processing hooks.
    ''' </summary>
    <Serializable()>
    Public Class BankReconciliation
        Inherits CalvefenBusinessBase(Of BankReconciliation)
        Implements IBankReconciliationTransaction
        Implements ILockableObject, ITransactionDocument, Common.IDocumentStoreList

#Region " Declarations "

#Region " Fields "

        ''' <summary>
        ''' True for the whole of DataPortal_Fetch so that rules fired while fields and lines load
        ''' do not total half-loaded data; RecalculateHeaderValues exits at once while it is True.
        ''' </summary>
        Private ignoreRecalculation As Boolean = False

        ''' <summary>
        ''' Set to True only in DataPortal_Fetch, when a processed reconciliation exists for the
        ''' account; it locks the opening balance in CanWriteProperty and turns on the start-date
        ''' continuity check in ValidStartDate.
        ''' </summary>
        Private hasBeenReconciledPreviously As Boolean = False
        ''' <summary>
        ''' End date of the latest processed reconciliation for the account; filled in during fetch
        ''' and read again from the database by ValidStartDate when rules run in the update state.
        ''' </summary>
        Private previousReconciliationEndDate As Date

#Region " Field Declares "

#Region " Transaction Properties "

        ''' <summary>
        ''' Managed property registrations; values put in with LoadProperty skip authorization and
        ''' rules, while SetProperty goes through CanWriteProperty and runs the rules attached to
        ''' the property.
        ''' </summary>
        Private Shared ReadOnly _BankReconciliationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankReconciliationId)

        Private Shared ReadOnly _BankAccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankAccountId)

        Private Shared ReadOnly _BankStatementReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankStatementReference)

        Private Shared ReadOnly _BankOpeningBalanceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BankOpeningBalance)

        ''' <summary>
        ''' The four debit and credit totals are never typed by users; RecalculateHeaderValues
        ''' writes them from the detail lines.
        ''' </summary>
        Private Shared ReadOnly _UnreconciledDebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnreconciledDebits)

        Private Shared ReadOnly _UnreconciledCreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnreconciledCredits)

        Private Shared ReadOnly _ReconciledDebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ReconciledDebits)

        Private Shared ReadOnly _ReconciledCreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ReconciledCredits)

        Private Shared ReadOnly _ReconciledBalanceAtBankProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ReconciledBalanceAtBank)

        Private Shared ReadOnly _BankStatementClosingBalanceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BankStatementClosingBalance)

        Private Shared ReadOnly _ProcessedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Processed)

        ''' <summary>
        ''' The balance rule is attached to this property, so announcing a change on Lines triggers
        ''' a full recalculation of the totals.
        ''' </summary>
        Protected Shared ReadOnly _LinesProperty As PropertyInfo(Of BankReconciliationLineList) = RegisterProperty(Of BankReconciliationLineList)(Function(c) c.Lines)

        Private Shared ReadOnly _BankAccountDetailsProperty As PropertyInfo(Of BankAccountDetailInfo) = RegisterProperty(Of BankAccountDetailInfo)(Function(c) c.BankAccountDetails)

        Protected Shared ReadOnly _BankStatementStartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.BankStatementStartDate)

        Protected Shared ReadOnly _BankStatementEndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.BankStatementEndDate)

#End Region

#Region " Document Properties "

        ''' <summary>
        ''' Attached documents are listed and checked by Id, which returns the bank account id
        ''' rather than the reconciliation id.
        ''' </summary>
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of Common.DocumentStoreList) = RegisterProperty(Of Common.DocumentStoreList)(Function(c As BankReconciliation) c.Documents)
        Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As BankReconciliation) c.DocumentsExist)

#End Region

#End Region

#End Region

#End Region

#Region " Properties "

        ''' <summary>
        ''' Returns BankAccountId, not BankReconciliationId; Documents, DocumentsExist and the
        ''' BankAccountDetails cache check all key on this value.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_BankAccountIdProperty)
            End Get
        End Property

        ''' <value>Gets and sets the int value of BankReconciliationId</value>
        ''' <returns>Returns the value of the BankReconciliationId</returns>
        Public Property BankReconciliationId As Integer
            Get
                Return GetProperty(_BankReconciliationIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_BankReconciliationIdProperty, value)
            End Set
        End Property

        ''' <value>Gets and sets the int value of BankAccountId</value>
        ''' <returns>Returns the value of the BankAccountId</returns>
        Public Property BankAccountId As Integer
            Get
                Return GetProperty(_BankAccountIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_BankAccountIdProperty, value)
            End Set
        End Property

        ''' <value>Gets and sets the string value of BankStatementReference</value>
        ''' <returns>Returns the value of the BankStatementReference</returns>
        <Validation.Required(), Validation.StringLength(25)>
        Public Property BankStatementReference As String
            Get
                Return GetProperty(_BankStatementReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_BankStatementReferenceProperty, value)
            End Set
        End Property

        ''' <value>Gets and sets the decimal value of BankOpeningBalance</value>
        ''' <returns>Returns the value of the BankOpeningBalance</returns>
        Public Property BankOpeningBalance As Decimal
            Get
                Return GetProperty(_BankOpeningBalanceProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_BankOpeningBalanceProperty, value)
            End Set
        End Property

        ''' <returns>Returns the value of the UnreconciledDebits</returns>
        Public ReadOnly Property UnreconciledDebits As Decimal
            Get
                Return GetProperty(_UnreconciledDebitProperty)
            End Get
        End Property

        ''' <returns>Returns the value of the UnreconciledCredits</returns>
        Public ReadOnly Property UnreconciledCredits As Decimal
            Get
                Return GetProperty(_UnreconciledCreditProperty)
            End Get
        End Property

        ''' <returns>Returns the value of the ReconciledDebits</returns>
        Public ReadOnly Property ReconciledDebits As Decimal
            Get
                Return GetProperty(_ReconciledDebitProperty)
            End Get
        End Property

        ''' <returns>Returns the value of the ReconciledCredits</returns>
        Public ReadOnly Property ReconciledCredits As Decimal
            Get
                Return GetProperty(_ReconciledCreditProperty)
            End Get
        End Property

        ''' <returns>Returns the value of the ReconciledBalanceAtBank</returns>
        Public ReadOnly Property ReconciledBalanceAtBank As Decimal
            Get
                ' Worked out on every read from the stored totals. Example: opening 1,000.00 plus
                ' reconciled credits 250.00 minus reconciled debits 100.00 gives 1,150.00.
                Return BankOpeningBalance + ReconciledCredits - ReconciledDebits
            End Get
        End Property

        ''' <value>Gets and sets the decimal value of BankStatementClosingBalance</value>
        ''' <returns>Returns the value of the BankStatementClosingBalance</returns>
        Public Property BankStatementClosingBalance As Decimal
            Get
                Return GetProperty(_BankStatementClosingBalanceProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_BankStatementClosingBalanceProperty, value)
            End Set
        End Property

        ''' <returns>Returns the value of the DifferenceReconciledVsClosing</returns>
        Public ReadOnly Property DifferenceReconciledVsClosing As Decimal
            Get
                ' Zero means the statement agrees with the reconciled lines, which
                ' ValidateDifference requires. Example: closing 1,200.00 against a reconciled
                ' balance of 1,150.00 gives 50.00 and breaks the rule.
                Return BankStatementClosingBalance - ReconciledBalanceAtBank
            End Get
        End Property

        ''' <returns>Returns the value of the Processed</returns>
        Public ReadOnly Property Processed As Boolean
            Get
                Return GetProperty(_ProcessedProperty)
            End Get
        End Property

        ''' <summary>
        ''' On first read the list is loaded for the whole account with no date filter; GetLines
        ''' later replaces it with a date-limited list.
        ''' </summary>
        Public ReadOnly Property Lines As BankReconciliationLineList
            Get
                If Not FieldManager.FieldExists(_LinesProperty) Then
                    LoadProperty(_LinesProperty, BankReconciliationLineList.GetList(Me.BankAccountId))

                End If
                Return ReadProperty(_LinesProperty)
            End Get
        End Property

        Public ReadOnly Property BankAccountDetails As BankAccountDetailInfo
            Get
                ' Reloads when nothing is cached, when the field was never loaded, or when the
                ' cached details carry an Id other than Me.Id (the bank account id), so changing
                ' BankAccountId gives fresh details on the next read.
                If ReadProperty(_BankAccountDetailsProperty) Is Nothing OrElse
                        Not FieldManager.FieldExists(_BankAccountDetailsProperty) OrElse
                        ReadProperty(_BankAccountDetailsProperty).Id <> Me.Id Then
                    LoadProperty(_BankAccountDetailsProperty, BankAccountDetailInfo.GetObject(Me.BankAccountId))
                End If
                Return GetProperty(_BankAccountDetailsProperty)
            End Get
        End Property

        Public Property BankStatementStartDate As Date
            Get
                Return GetProperty(_BankStatementStartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_BankStatementStartDateProperty, value)
            End Set
        End Property
        Public Property BankStatementEndDate As Date
            Get
                Return GetProperty(_BankStatementEndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_BankStatementEndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only a broken rule on BankAccountId makes this False; broken date or difference rules
        ''' stay in BrokenRulesCollection but leave IsValid True, and IsProcessable is built on this
        ''' value.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                If (Me.BrokenRulesCollection.GetFirstBrokenRule(_BankAccountIdProperty.Name) IsNot Nothing) Then
                    Return False
                End If
                Return True
            End Get
        End Property

#Region " Document Properties "

        Public ReadOnly Property Documents As Common.DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, Common.DocumentStoreList.GetList(Me.Id, Me.GetType))

                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentsExist As Boolean Implements IDocumentStoreList.DocumentsExist
            Get
                ' If the full document list is already loaded the answer comes from it; otherwise
                ' a separate existence query runs once and its answer is cached in its own field.
                If FieldManager.FieldExists(_DocumentsProperty) Then
                    Return Me.Documents.Any
                End If

                If Not FieldManager.FieldExists(_DocumentsExistProperty) Then
                    LoadProperty(_DocumentsExistProperty, Common.DocumentStoreList.Exists(Me.Id, Me.GetType))

                End If
                Return ReadProperty(_DocumentsExistProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Methods "

        ''' <summary>
        ''' Builds the next statement reference by adding one to the run of digits at the end of the
        ''' previous one. The loop scans back for the last non-digit; baseTextStartposition stays 0
        ''' both when that character is at index 0 and when none exists, and IsNumeric tells the two
        ''' apart. Examples: "123" gives "124", "STMT" gives "STMT1", "" gives "1", "ABC12" gives
        ''' "ABC13", "A5" gives "A6", and "ABC009" gives "ABC10" because the parsed number drops
        ''' leading zeros.
        ''' </summary>
        Private Function IncrementBankStatementReference(ByVal Text As String) As String
            Dim baseTextStartposition As Integer = 0
            Dim I As Integer
            'Check for  numeric data
            For I = Text.Length - 1 To 0 Step -1
                Dim Letter As String = Text.Substring(I, 1)
                ' Compares the character as a one-letter string, so only '0' to '9' count as
                ' digits; signs, spaces and separators end the numeric tail.
                If Letter < "0" OrElse Letter > "9" Then
                    baseTextStartposition = I
                    Exit For
                End If
            Next

            ' All-digit text is parsed as a whole number; a value beyond Int64 range makes
            ' Convert.ToInt64 throw an overflow exception.
            If baseTextStartposition = 0 And IsNumeric(Text) Then
                Return (Convert.ToInt64(Text) + 1).ToString
            ElseIf Text.Length = 0 OrElse baseTextStartposition = Text.Length - 1 Then
                'No numeric and the string is empty OR
                'Last character is not numeric add a one
                Return Text & "1"
            Else
                'Separate string into numeric and alpha elements and increment 
                Dim NumericLength As Decimal

                ' The digits after the last non-digit are parsed as Decimal, so long runs fit.
                ' All-digit text goes through Int64 instead.
                NumericLength = Decimal.Parse(Text.Substring(baseTextStartposition + 1)) + 1D 'increment numeric component

                Return Text.Substring(0, baseTextStartposition + 1) & NumericLength.ToString 'return combined string
            End If
        End Function

        Private Sub DoCheckRulesWithLocking() Implements ITransaction.DoCheckRulesWithLocking
            ' Do Nothing, no locking for Bank Rec (and is private interface)
        End Sub

        ''' <summary>
        ''' Runs the reset stored procedure for this bank account first, so that everything loaded
        ''' afterwards is read after that database change: header defaults from the latest processed
        ''' reconciliation, then the rules, then every line with no date filter.
        ''' </summary>
        Public Sub ClearAllTempPresented()
            Core.Data.ScalarCommand.ExecuteNonQuery("[cb].[resetBankReconciliationState]", "@BankAccountId", Me.BankAccountId, True)
            GetDefaultsForNewBR(Me.BankAccountId)
            ' The fetch rule state leaves out the update-only database reads in
            ' BalanceValueChanged and ValidStartDate.
            Me.CheckRules(Validation.ValidationRuleState.OnFetch)
            GetLines()
        End Sub
        ''' <summary>
        ''' Replaces the line list for the given range, with either bound left as Nothing when not
        ''' supplied, then announces the change, which fires BalanceValueChanged on Lines and so
        ''' recalculates the totals.
        ''' </summary>
        Public Sub GetLines(Optional StartDate? As Date = Nothing, Optional EndDate? As Date = Nothing)
            LoadProperty(_LinesProperty, BankReconciliationLineList.GetList(Me.BankAccountId, StartDate, EndDate))
            PropertyHasChanged(_LinesProperty.Name)
        End Sub

        ''' <summary>
        ''' Empties the cached details so the next read of BankAccountDetails fetches them again.
        ''' </summary>
        Public Sub ClearBankAccountDetails()
            LoadProperty(_BankAccountDetailsProperty, Nothing)
        End Sub


        ''' <summary>
        ''' A processed reconciliation refuses writes to every property. Otherwise the opening
        ''' balance can be typed only while the account has no processed reconciliation; after that
        ''' it comes from the previous closing balance.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Processed Then Return False
            If propertyName.Equals(_BankOpeningBalanceProperty.Name) Then Return Not hasBeenReconciledPreviously
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region " Validation Rules "

        ''' <summary>
        ''' BalanceValueChanged is attached to both the opening balance and the line list because
        ''' either one changes the reconciled balance; ValidateDifference sits on the closing
        ''' balance and is also rechecked at the end of every recalculation.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of BankReconciliation)(AddressOf BalanceValueChanged, _BankOpeningBalanceProperty)
            ValidationRules.AddRule(Of BankReconciliation)(AddressOf BalanceValueChanged, _LinesProperty)
            ValidationRules.AddRule(Of BankReconciliation)(AddressOf ValidateDifference, _BankStatementClosingBalanceProperty)

            ValidationRules.AddRule(Of BankReconciliation)(AddressOf ValidStartDate, _BankStatementStartDateProperty)
            ValidationRules.AddRule(Of BankReconciliation)(AddressOf CheckDateRange, _BankStatementEndDateProperty)
            ' Changing the start date also reruns CheckDateRange on the end date, so the range
            ' message stays current whichever date moves.
            ValidationRules.AddDependentProperty(_BankStatementStartDateProperty, _BankStatementEndDateProperty)

        End Sub

        Private Shared Function BalanceValueChanged(ByVal target As BankReconciliation, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' On update, when a processed reconciliation exists, the opening balance is reloaded
            ' from the latest processed closing balance, replacing any typed value. The rule
            ' always returns True; it exists to trigger recalculation.
            If target.RuleState = Validation.ValidationRuleState.OnUpdate AndAlso
                    [Core].Data.ScalarCommand.RecordExists("SELECT BankReconciliationId FROM [cb].[BankReconciliation] WHERE BankAccountId = @BankAccountId AND Processed = 1", "@BankAccountId", target.BankAccountId) Then
                target.LoadProperty(_BankOpeningBalanceProperty, [Core].Data.ScalarCommand.Execute(Of Decimal)("SELECT TOP (1) ClosingBalance FROM [cb].[BankReconciliation] WHERE BankAccountId = @BankAccountId AND Processed = 1 ORDER BY BankReconciliationId DESC", "@BankAccountId", target.BankAccountId))
            End If
            target.RecalculateHeaderValues()
            Return True
        End Function

        ''' <summary>
        ''' Equal start and end dates pass; only a start later than the end fails.
        ''' </summary>
        Private Shared Function CheckDateRange(ByVal target As BankReconciliation, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.BankStatementStartDate > target.BankStatementEndDate Then
                e.Description = "Bank Statement end date cannot be before start date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' In the update state the previous end date is read again from the database, but
        ''' hasBeenReconciledPreviously is not, so the continuity check applies only if fetch found
        ''' a processed reconciliation.
        ''' </summary>
        Private Shared Function ValidStartDate(ByVal target As BankReconciliation, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState = Validation.ValidationRuleState.OnUpdate Then
                Dim previousId As Integer = [Core].Data.ScalarCommand.Execute(Of Integer)("SELECT TOP (1) BankReconciliationId FROM [cb].[BankReconciliation] WHERE BankAccountId = @BankAccountId AND Processed = 1 ORDER BY BankReconciliationId DESC", "@BankAccountId", target.BankAccountId)
                If previousId > 0 Then
                    target.previousReconciliationEndDate = [Core].Data.ScalarCommand.Execute(Of Date)("SELECT TOP (1) BankStatementEndDate FROM [cb].[BankReconciliation] WHERE BankAccountId = @BankAccountId AND Processed = 1 ORDER BY BankReconciliationId DESC", "@BankAccountId", target.BankAccountId)
                End If
            End If
            ' Example: previous end date 31 March; a start of 31 March or 1 April passes, while 30
            ' March or 2 April fails.
            If target.hasBeenReconciledPreviously AndAlso target.BankStatementStartDate <> target.previousReconciliationEndDate AndAlso target.BankStatementStartDate <> target.previousReconciliationEndDate.AddDays(1) Then
                e.Description = $"The start date must be the same date as the previous bank statement end date ({target.previousReconciliationEndDate}) or the day after that"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Rechecked after each recalculation. Example: closing 1,150.00 with opening 1,000.00,
        ''' reconciled credits 250.00 and reconciled debits 100.00 gives a difference of 0 and
        ''' passes.
        ''' </summary>
        Private Shared Function ValidateDifference(ByVal target As BankReconciliation, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.DifferenceReconciledVsClosing <> 0 Then
                e.Description = "Difference between the closing balance and reconciled balance must be zero to process"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Fetch criteria: Id is the bank account id, not a reconciliation id, and the optional
        ''' dates limit which lines are loaded.
        ''' </summary>
        <Serializable()>
        Private Class Criteria
            Private _Id As Integer
            Public ReadOnly Property Id() As Integer
                Get
                    Return _Id
                End Get
            End Property

            Private _StartDate As Date?
            Public ReadOnly Property StartDate() As Date?
                Get
                    Return _StartDate
                End Get
            End Property

            Private _EndDate As Date?
            Public ReadOnly Property EndDate() As Date?
                Get
                    Return _EndDate
                End Get
            End Property

            Public Sub New(ByVal pId As Integer, ByVal pStartDate As Date?, ByVal pEndDate As Date?)
                _Id = pId
                _StartDate = pStartDate
                _EndDate = pEndDate
            End Sub
        End Class


#End Region

#Region " Constructors "

        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region "Factory Methods"


        ''' <returns>A populated instance of BankReconciliation</returns>
        Public Shared Function GetObject(ByVal BankId As Integer, Optional StartDate? As Date = Nothing, Optional EndDate? As Date = Nothing) As BankReconciliation
            ' BankId selects the account; the fetch returns its open reconciliation or a new one
            ' carried on from the last processed one.
            Return Csla.DataPortal.Fetch(Of BankReconciliation)(New Criteria(BankId, StartDate, EndDate))
        End Function

        Public Shared Sub GetObjectAsync(callbackHandler As EventHandler(Of DataPortalResult(Of BankReconciliation)), BankId As Integer, Optional StartDate? As Date = Nothing, Optional EndDate? As Date = Nothing)
            ' Asynchronous form of GetObject; the result arrives through callbackHandler.
            DataPortal.BeginFetch(Of BankReconciliation)(New Criteria(BankId, StartDate, EndDate), callbackHandler)
        End Sub

        Public Shared Function NewObject() As BankReconciliation
            ' Gives a blank reconciliation with BankAccountId 0; the defaults taken from earlier
            ' reconciliations are applied only on the fetch path.
            Return DataPortal.Create(Of BankReconciliation)
        End Function

        ''' <summary>
        ''' Also called from DataPortal_Fetch when the account has no open reconciliation, after
        ''' which the fetch sets the account id and applies defaults. Both statement dates start at
        ''' the system date, so the date range rule passes until one of them changes.
        ''' </summary>
        Protected Overloads Sub DataPortal_Create()
            LoadProperty(_BankReconciliationIdProperty, GetNextId())
            LoadProperty(_BankAccountIdProperty, 0)
            LoadProperty(_BankStatementReferenceProperty, "")
            LoadProperty(_BankStatementStartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_BankStatementEndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_BankOpeningBalanceProperty, 0D)
            LoadProperty(_ReconciledBalanceAtBankProperty, 0D)
            LoadProperty(_BankStatementClosingBalanceProperty, 0D)
            LoadProperty(_ProcessedProperty, False)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Carries values forward from the latest processed reconciliation for the account: its
        ''' closing balance becomes the opening balance, the closing balance goes back to zero, the
        ''' reference is incremented and the period starts the day after the old end date. With no
        ''' processed reconciliation nothing changes. Example: old end 30 June with system date 15
        ''' June gives a start of 1 July, and the end date is raised from 15 June to 1 July so the
        ''' range stays valid.
        ''' </summary>
        Private Sub GetDefaultsForNewBR(ByVal bankId As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT TOP (1) ClosingBalance,BankStatementReference,BankStatementStartDate,BankStatementEndDate FROM [cb].[BankReconciliation] WHERE BankAccountId = @BankAccountId AND Processed = 1 ORDER BY BankReconciliationId DESC"
                    cmd.Parameters.AddWithValue("@BankAccountId", bankId)
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            LoadProperty(_BankOpeningBalanceProperty, dr.GetDecimal("ClosingBalance"))
                            LoadProperty(_BankStatementClosingBalanceProperty, 0D)
                            LoadProperty(_BankStatementReferenceProperty, IncrementBankStatementReference(dr.GetString("BankStatementReference")))
                            LoadProperty(_BankStatementStartDateProperty, dr.GetDateTime("BankStatementEndDate").AddDays(1))
                            LoadProperty(_BankStatementEndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
                            If Me.BankStatementEndDate < Me.BankStatementStartDate Then
                                LoadProperty(_BankStatementEndDateProperty, Me.BankStatementStartDate)
                            End If
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' ignoreRecalculation is set before loading and cleared in Finally, so neither loading nor
        ''' the rule check totals partial data; the single RecalculateHeaderValues call in Finally
        ''' then does the totals once, even when loading throws.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            ignoreRecalculation = True
            Try

                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using cmd = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.Text
                        ' Only the first unprocessed row read for the account is used.
                        cmd.CommandText = "SELECT * FROM [cb].[BankReconciliation] WHERE BankAccountId = @BankAccountId AND Processed = 0"
                        cmd.Parameters.AddWithValue("@BankAccountId", criteria.Id)
                        Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                            ' No open reconciliation: start a new one for this account and carry
                            ' values forward from history. Lines load before the defaults, so they
                            ' follow the criteria dates, not the carried-forward ones.
                            If Not dr.Read Then
                                DataPortal_Create()
                                LoadProperty(_BankAccountIdProperty, criteria.Id)
                                LoadProperty(_LinesProperty, BankReconciliationLineList.GetList(criteria.Id, criteria.StartDate, criteria.EndDate))
                                GetDefaultsForNewBR(criteria.Id)
                            Else
                                With dr
                                    LoadProperty(_BankReconciliationIdProperty, .GetInteger("BankReconciliationId"))
                                    LoadProperty(_BankAccountIdProperty, .GetInteger("BankAccountId"))
                                    LoadProperty(_BankStatementReferenceProperty, .GetString("BankStatementReference"))
                                    LoadProperty(_BankOpeningBalanceProperty, .GetDecimal("OpeningBalance"))
                                    LoadProperty(_BankStatementClosingBalanceProperty, .GetDecimal("ClosingBalance"))
                                    LoadProperty(_BankStatementStartDateProperty, .GetDateTime("BankStatementStartDate"))
                                    LoadProperty(_BankStatementEndDateProperty, .GetDateTime("BankStatementEndDate"))
                                    LoadProperty(_ProcessedProperty, .GetBoolean("Processed"))
                                    LoadProperty(_LinesProperty, BankReconciliationLineList.GetList(criteria.Id, criteria.StartDate, criteria.EndDate))
                                    ' Audit values are read straight from the row into plain
                                    ' fields rather than managed properties.
                                    _CreatedBy = .GetString("CreatedBy")
                                    _CreationDateTime = .GetDateTime("CreatedOn")
                                    _LastModifiedBy = .GetString("LastModifiedBy")
                                    _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                                End With
                            End If
                        End Using

                        ' Reuses the command and its @BankAccountId parameter to find the latest
                        ' processed reconciliation; this is the only place
                        ' hasBeenReconciledPreviously becomes True.
                        cmd.CommandText = "SELECT TOP (1) * FROM [cb].[BankReconciliation] WHERE BankAccountId = @BankAccountId AND Processed = 1  ORDER BY BankReconciliationId DESC"
                        Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                            If dr.Read Then
                                hasBeenReconciledPreviously = True
                                previousReconciliationEndDate = dr.GetDateTime("BankStatementEndDate")
                            End If
                        End Using

                    End Using

                End Using
                ' The rules run while recalculation is still suppressed, so the
                ' RecalculateHeaderValues call inside BalanceValueChanged returns at once here.
                ValidationRules.CheckRules()
            Finally
                ignoreRecalculation = False
                RecalculateHeaderValues()
            End Try

        End Sub

        ''' <summary>
        ''' Runs inside a transaction scope so the header merge and the child updates commit or roll
        ''' back together.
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
        ''' Saves the header through the merge procedure, then the children, then writes an
        ''' application log entry. Process is False for ordinary insert and update and True only
        ''' from DoProcess, in which case the row is stored as processed and the flag is passed to
        ''' the child updates.
        ''' </summary>
        Private Sub DoInsertUpdate(Process As Boolean)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[mergeBankReconciliation]"
                    With cmd.Parameters
                        ' InputOutput so the procedure can return the stored id; a value differing
                        ' from the one sent marks a newly created row.
                        Dim idParam = New SqlParameter("@BankReconciliationId", Me.BankReconciliationId) With {.Direction = ParameterDirection.InputOutput}
                        .Add(idParam)
                        .AddWithValue("@BankAccountId", Me.BankAccountId)
                        .AddWithValue("@BankStatementReference", Me.BankStatementReference)
                        .AddWithValue("@OpeningBalance", Me.BankOpeningBalance)
                        .AddWithValue("@ClosingBalance", Me.BankStatementClosingBalance)
                        .AddWithValue("@BankStatementStartDate", Me.BankStatementStartDate)
                        .AddWithValue("@BankStatementEndDate", Me.BankStatementEndDate)
                        ' The stored flag comes from the argument, not from the Processed
                        ' property.
                        .AddWithValue("@Processed", Process)

                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        ' Also InputOutput: the value read back after the call, not the
                        ' DateTime.Now sent, becomes the last-modified time.
                        Dim lastModifiedDate = .AddWithValue("@LastModifiedOn", DateTime.Now)
                        lastModifiedDate.Direction = ParameterDirection.InputOutput

                        .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                        cmd.ExecuteNonQuery()

                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        _LastModifiedDateTime = Convert.ToDateTime(lastModifiedDate.Value)

                        ' A changed id means a row was created, so the creation audit values are
                        ' taken from this save.
                        If Me.BankReconciliationId <> Convert.ToInt32(idParam.Value) Then
                            LoadProperty(_BankReconciliationIdProperty, Convert.ToInt32(idParam.Value))
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If
                    End With

                    ' Children are saved after the header id has been read back.
                    FieldManager.UpdateChildren(Me, Process)

                    If Process Then
                        ApplicationLog.WriteEntry(Me.BankReconciliationId, Me.GetType, ApplicationLogAction.Process)
                    Else
                        ' IsNew picks Insert or Update for the log entry.
                        ApplicationLog.WriteEntry(Me.BankReconciliationId, Me.GetType, If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                    End If
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region " ICalvefenCoreObject Impementation "


        Public ReadOnly Property Description As String Implements ILockableObject.Description
            Get
                ' Labels the lock with the bank account name; reading it may fetch
                ' BankAccountDetails.
                Return BankAccountDetails.AccountName
            End Get
        End Property

        ''' <summary>
        ''' The lockable identity is the bank account id, not the reconciliation id.
        ''' </summary>
        Private ReadOnly Property Id1 As Integer Implements ILockableObject.Id
            Get
                Return Me.BankAccountId
            End Get
        End Property
#End Region

#Region " Private Attributes "

        ''' <summary>
        ''' A change to TempPresented on any child is announced again as a change to Lines, which
        ''' fires BalanceValueChanged and recalculates the totals; other child changes only pass
        ''' through to the base handler.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            If e.PropertyChangedArgs IsNot Nothing AndAlso e.PropertyChangedArgs.PropertyName.Equals("TempPresented", StringComparison.CurrentCultureIgnoreCase) Then
                PropertyHasChanged(_LinesProperty.Name)
            End If


            MyBase.OnChildChanged(e)
        End Sub


        ''' <summary>
        ''' Rebuilds the four totals from every detail line of every statement line, then rechecks
        ''' the closing balance rule.
        ''' </summary>
        Private Sub RecalculateHeaderValues()
            If ignoreRecalculation Then
                ' If we are in the middle of something then dont go trying to calc whilst adding lines...
                Exit Sub
            End If

            Dim UnreconciledDebitTotal As Decimal = 0
            Dim UnreconciledCreditTotal As Decimal = 0
            Dim ReconciledDebitTotal As Decimal = 0
            Dim ReconciledCreditTotal As Decimal = 0
            If Lines IsNot Nothing Then
                Dim PresentedDetailLines As New List(Of BankReconciliationDetailLine)
                Dim NotPresentedDetailLines As New List(Of BankReconciliationDetailLine)

                ' PresentedDetailLines collects the detail lines with TempPresented False and
                ' NotPresentedDetailLines those with TempPresented True.
                Lines.ToList.ForEach(Sub(o) PresentedDetailLines.AddRange(From dt In o.DetailLines Where dt.TempPresented = False))
                Lines.ToList.ForEach(Sub(o) NotPresentedDetailLines.AddRange(From dt In o.DetailLines Where dt.TempPresented = True))

                ' UnreconciledDebitTotal sums Credit and UnreconciledCreditTotal sums Debit; the
                ' SetProperty calls below store each into the opposite property, so
                ' UnreconciledDebits ends up as the Debit total and UnreconciledCredits as the
                ' Credit total.
                UnreconciledDebitTotal = (From dl In PresentedDetailLines Select dl.Credit).Sum
                UnreconciledCreditTotal = (From dl In PresentedDetailLines Select dl.Debit).Sum

                ' Reconciled totals are net movements: amounts on TempPresented lines not yet
                ' Presented are added, and amounts on Presented lines whose TempPresented flag is
                ' cleared are taken off. Example: a newly ticked line with credit 200.00 and an
                ' unticked, already presented line with credit 50.00 give ReconciledCredits of
                ' 150.00.
                ReconciledCreditTotal = (From dl In NotPresentedDetailLines Select If(Not dl.Presented, dl.Credit, 0D)).Sum +
                                        (From dl In PresentedDetailLines Select If(dl.Presented, -dl.Credit, 0D)).Sum
                ReconciledDebitTotal = (From dl In NotPresentedDetailLines Select If(Not dl.Presented, dl.Debit, 0D)).Sum +
                                       (From dl In PresentedDetailLines Select If(dl.Presented, -dl.Debit, 0D)).Sum

                PresentedDetailLines = Nothing
                NotPresentedDetailLines = Nothing
            End If

            SetProperty(_UnreconciledDebitProperty, UnreconciledCreditTotal)
            SetProperty(_UnreconciledCreditProperty, UnreconciledDebitTotal)
            SetProperty(_ReconciledDebitProperty, ReconciledDebitTotal)
            SetProperty(_ReconciledCreditProperty, ReconciledCreditTotal)

            ' The totals feed DifferenceReconciledVsClosing, so the difference rule is rechecked
            ' after each recalculation.
            CheckRules(_BankStatementClosingBalanceProperty)

        End Sub
#End Region

#Region " Transaction Members"

        ''' <summary>
        ''' Does nothing; the reconciliation has no transaction lines of its own to clear.
        ''' </summary>
        Public Sub ClearNewLines() Implements ITransaction.ClearNewLines

        End Sub

        Private ReadOnly Property TransactionReference As String Implements ITransaction.TransactionReference
            Get
                Return BankStatementReference
            End Get
        End Property

        ''' <summary>
        ''' Every ledger posting collection in this region is Nothing and the batch number is 0.
        ''' </summary>
        Private ReadOnly Property BankPostings As IEnumerable(Of IPostBKTransactionLine) = Nothing Implements ITransaction.BankPostings

        Private ReadOnly Property BatchNo As Integer = 0 Implements ITransaction.BatchNo

        Private ReadOnly Property CreditorLedgerPostings As IEnumerable(Of IPostCRTransactionLine) = Nothing Implements ITransaction.CreditorLedgerPostings

        Private ReadOnly Property DebtorLedgerPostings As IEnumerable(Of IPostDRTransactionLine) = Nothing Implements ITransaction.DebtorLedgerPostings

        Private ReadOnly Property JobLedgerPostings As IEnumerable(Of IPostJCTransactionLine) = Nothing Implements ITransaction.JobLedgerPostings

        Private ReadOnly Property FixedAssetLedgerPostings As IEnumerable(Of IPostFATransactionLine) = Nothing Implements ITransaction.FixedAssetLedgerPostings

        Private ReadOnly Property ServiceLedgerPostings As IEnumerable(Of IPostSVTransactionLine) = Nothing Implements ITransaction.ServiceLedgerPostings

        Private ReadOnly Property IBankReconciliationTransaction_Defaults As Calvefen.Vision.Platform.Common.DefaultManager = Nothing Implements ITransaction.Defaults

        Private ReadOnly Property GeneralLedgerPostings As IEnumerable(Of IPostGLTransactionLine) = Nothing Implements ITransaction.GeneralLedgerPostings

        ''' <summary>
        ''' Nothing converts to 0 for an Integer result.
        ''' </summary>
        Private Function GetBatchNo() As Integer Implements ITransaction.GetBatchNo
            Return Nothing
        End Function

        Private ReadOnly Property IsProcessed1 As Boolean Implements IProcessable.IsProcessed
            Get
                Return Processed
            End Get
        End Property

        Private ReadOnly Property AllowWriteAfterProcess As Boolean = False Implements ITransaction.AllowWriteAfterProcess

        ''' <summary>
        ''' The interface's line list is empty; the statement lines are reached only through Lines.
        ''' </summary>
        Private ReadOnly Property IBankReconciliationTransaction_Lines As IEnumerable(Of ITransactionLine) = New List(Of ITransactionLine) Implements ITransaction.Lines

        Private ReadOnly Property SequenceNo As Integer = 0 Implements ITransaction.SequenceNo

        Private ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date) = New List(Of Date) Implements ITransaction.TransactionDatesToCheck

        Private ReadOnly Property TransactionId As Integer Implements ITransaction.TransactionId
            Get
                Return Me.BankReconciliationId
            End Get
        End Property

        ''' <summary>
        ''' Also returned by the document members SourceTransactionType and TransactionType1.
        ''' </summary>
        Private ReadOnly Property TransactionType As TransactionType = Core.Enumerations.TransactionType.BankReconciliation Implements ITransaction.TransactionType

        Private ReadOnly Property AllowsTracking As Boolean = False Implements ITransaction.AllowsTracking

        Public ReadOnly Property BaseCurrencyDetails As CurrencyDetailInfo Implements ITransaction.BaseCurrencyDetails
            Get
                ' The currency comes from the current user defaults, not from the bank account.
                Return Common.UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property

        <DefaultValue(False)>
        Private Property AutoGeneratedTransaction As Boolean Implements ITransaction.AutoGeneratedTransaction

        ''' <summary>
        ''' Both import flags are False, in line with the import members below, each of which throws
        ''' NotSupportedException.
        ''' </summary>
        Private ReadOnly Property CanImportTransactions As Boolean = False Implements ITransaction.CanImportTransaction

        Private ReadOnly Property CanImportTransaction As Boolean = False Implements ITransaction.CanImportTransactionLines

        Private Sub IBankReconciliationTransaction_ImportTransaction(transaction As DataSet) Implements ITransaction.ImportTransaction
            Throw New NotSupportedException
        End Sub

        Private Sub IBankReconciliationTransaction_ImportTransactionLines(transactionLines As DataTable) Implements ITransaction.ImportTransactionLines
            Throw New NotSupportedException
        End Sub

        Private Function IBankReconciliationTransaction_ImportTransactionLayout() As DataSet Implements ITransaction.ImportTransactionLayout
            Throw New NotSupportedException
        End Function

        Private Function IBankReconciliationTransaction_ImportTransactionLinesLayout() As DataTable Implements ITransaction.ImportTransactionLinesLayout
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Always reads False; any assigned value is discarded.
        ''' </summary>
        Private Property IsAutomatic As Boolean Implements ITransaction.IsAutomatic
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Private ReadOnly Property UseAutomaticNumbering As Boolean = False Implements ITransaction.UseAutomaticNumbering

        Private Property TransactionNumber As String Implements ITransaction.TransactionNumber

        Private ReadOnly Property IBankReconciliationTransaction_RuleState As Validation.ValidationRuleState Implements ITransaction.RuleState
            Get
                Return RuleState
            End Get
        End Property

        ''' <summary>
        ''' Forwards to the base CheckRules for one property in a given rule state; that state
        ''' decides whether the update-only branches in BalanceValueChanged and ValidStartDate run.
        ''' </summary>
        Private Sub IBankReconciliationTransaction_CheckRules(state As Validation.ValidationRuleState, propertyInfo As Csla.Core.IPropertyInfo) Implements ITransaction.CheckRules
            CheckRules(state, propertyInfo)
        End Sub

        ''' <summary>
        ''' Loads the value without authorization or rules, as LoadProperty does.
        ''' </summary>
        Private Sub IBankReconciliationTransaction_LoadPropertyData(propertyInfo As Csla.Core.IPropertyInfo, newValue As Object) Implements ITransaction.LoadPropertyData
            LoadProperty(propertyInfo, newValue)
        End Sub

        ''' <summary>
        ''' Processes a clone rather than this instance: the engine receives the clone, and the
        ''' Processed flag is set on the object it returns, which CanWriteProperty then treats as
        ''' read-only.
        ''' </summary>
        Private Function IBankReconciliationTransaction_Process() As ITransaction Implements ITransaction.Process
            Dim txn As BankReconciliation = ProcessingEngine.Execute(Me.Clone)
            txn.LoadProperty(_ProcessedProperty, True)
            Return txn
        End Function

        Private Sub IBankReconciliationTransaction_DoProcess() Implements ITransaction.DoProcess
            ' The only path in this class that saves with Processed set to True.
            DoInsertUpdate(True)
        End Sub

        Private Sub IBankReconciliationTransaction_DoAfterProcess() Implements ITransaction.DoAfterProcess

        End Sub

        Public Function CanCreateTransactionFrom(transactionType As TransactionType) As Boolean Implements ITransaction.CanCreateTransactionFrom
            Return False
        End Function

        Private ReadOnly Property IsProcessable As Boolean Implements IProcessable.IsProcessable
            Get
                ' Processable while IsValid holds, which looks only at BankAccountId rules, and
                ' the reconciliation is not yet processed.
                Return Me.IsValid AndAlso Not Me.Processed
            End Get
        End Property

#End Region

#Region " Document Members "

        Private ReadOnly Property AccountId As Integer Implements ITransactionDocument.AccountId
            Get
                ' Nothing gives 0 for an Integer, so no single account is reported.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceTransactionType As TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property


        Private ReadOnly Property TransactionId1 As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Me.BankReconciliationId
            End Get
        End Property

        Private ReadOnly Property TransactionReference1 As String Implements ITransactionDocument.TransactionReference
            Get
                Return Me.BankStatementReference
            End Get
        End Property

        Private ReadOnly Property TransactionType1 As TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

#End Region

    End Class

End Namespace
