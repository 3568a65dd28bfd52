' Represents one general ledger journal line and the list that holds the lines, as CSLA child
' objects under a journal. Each line has an account, reference, description, one of debit or
' credit, project, analysis code, tax code and tax method. Validation rules check the account,
' clear the opposite amount, fill in a default description and recompute inclusive tax into both
' Tax and a cached tax breakdown. The list derives each line's number from its position and seeds
' new lines from the journal and the previous line. It marks lines dirty when positions shift, so
' numbers are saved again, and it checks whether the journal balances. Lines are fetched from a
' reader supplied by the list and saved through a merge procedure with the parent Journal. They
' expose GL views, where amounts exclude tax, plus tax and cash-tax posting views.
Imports Csla, Csla.Data, Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace GeneralLedger.Transaction

    ''' <summary>
    ''' An editable child line whose interface implementations let posting code read the same data
    ''' in different forms: raw journal values, GL amounts net of tax, per-tax-code tax postings and
    ''' cash-tax postings.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JournalLine
        Inherits CalvefenGeneralBusinessBase(Of JournalLine)
        Implements IJournalTransactionLine
        Implements IPostGLTransactionLine
        Implements ICloneAsNew
        Implements ITaxTransactionLine
        Implements ICashTaxTransactionLine

#Region " Fields "

        ''' <summary>
        ''' Values are held by the CSLA field manager. SetProperty runs the rules registered for a
        ''' property, while LoadProperty stores the value without running rules, which the fetch,
        ''' create and tax code rely on.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Account)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Reference)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Debit)
        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Credit)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.TransactionDate)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)
        ''' <summary>
        ''' Lookup data for the current account, not saved with the line; it is replaced every time
        ''' ValidateAccount runs.
        ''' </summary>
        Private Shared ReadOnly _AccountDetailsProperty As PropertyInfo(Of AccountDetailInfo) = _
                    RegisterProperty(Of AccountDetailInfo)(Function(p) p.AccountDetails)
        Private Shared ReadOnly _PresentedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Presented)
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(p) p.TaxCode)
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(p) p.Tax)
        Private Shared ReadOnly _TaxMethodProperty As PropertyInfo(Of CashbookTaxMethod) = _
           RegisterProperty(Of CashbookTaxMethod)(Function(p) p.TaxMethod)
#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' One-based position in the parent list, so the third item gives IndexOf 2 plus 1 = 3; a
        ''' line outside a JournalLineList reports 0. Because it depends on position, inserting or
        ''' removing lines renumbers others, which is why the list marks them dirty.
        ''' </summary>
        Public ReadOnly Property LineNo As Integer
            Get
                If Parent Is Nothing OrElse Not TypeOf (Parent) Is JournalLineList Then Return 0
                Return CType(Parent, JournalLineList).IndexOf(Me) + 1
            End Get
        End Property

        <Required()> _
        Public Property Account As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property

        <Required(),
        StringLength(25)> _
        Public Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        <Required, StringLength(100)> _
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The debit and credit setters round to the currency's decimal places with midpoint away
        ''' from zero, so with 2 decimals 10.005 becomes 10.01 and 10.004 becomes 10.00 before rules
        ''' see the value.
        ''' </summary>
        <PositiveRange()> _
        Public Property Debit As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_DebitProperty, Math.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        <PositiveRange()> _
        Public Property Credit As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_CreditProperty, Math.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Public Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Public Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded lazily on first read for the current Account; a later Account change is reflected
        ''' only after ValidateAccount reloads it.
        ''' </summary>
        Public ReadOnly Property AccountDetails As AccountDetailInfo
            Get
                If Not FieldManager.FieldExists(_AccountDetailsProperty) Then
                    LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(Account))
                End If

                Return GetProperty(_AccountDetailsProperty)
            End Get
        End Property

        Public Property Presented As Boolean
            Get
                Return GetProperty(_PresentedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_PresentedProperty, value)
            End Set
        End Property

        Public Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only to callers; it is set only by CalculateTax and by the fetch, both through
        ''' LoadProperty.
        ''' </summary>
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        <Required()> _
        Public Property TaxMethod As CashbookTaxMethod
            Get
                Return GetProperty(_TaxMethodProperty)
            End Get
            Set(value As CashbookTaxMethod)
                SetProperty(_TaxMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Worked cases: Debit 100 with the Default method gives Payment and with Reversal gives
        ''' Receipt; Credit 50 with Default gives Receipt.
        ''' </summary>
        Public ReadOnly Property TaxTransactionType As TransactionType
            Get
                ' Debit lines give Payment (tax on debit) for the default method. Credit or zero
                ' lines reverse this, and the Reversal method also swaps the result.
                If Debit > 0 Then
                    Return If(TaxMethod = CashbookTaxMethod.Default, TransactionType.Payment, TransactionType.Receipt)
                Else
                    Return If(TaxMethod = CashbookTaxMethod.Default, TransactionType.Receipt, TransactionType.Payment)
                End If
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Re-runs the project, analysis code and account rules once the line sits in a list,
        ''' because the required-field rules read the parent's GL defaults. Running the account
        ''' rules also reloads AccountDetails and may set a default description.
        ''' </summary>
        Friend Sub RunLineValidationRefreshRules()
            ValidationRules.CheckRules(_ProjectProperty)
            ValidationRules.CheckRules(_AnalysisCodeProperty)
            ValidationRules.CheckRules(_AccountProperty)
        End Sub

#End Region

#Region " Business and Validation Rules "

        ''' <summary>
        ''' ValidateAccount (priority 0) runs before UpdateDescription (priority 1) on Account, so
        ''' the details are loaded first. CalculateTax is attached to the tax code, debit and credit
        ''' so Tax follows every amount or code change.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                .AddRule(Of JournalLine)(AddressOf ProjectRequired, _ProjectProperty)
                .AddRule(Of JournalLine)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
                .AddRule(Of JournalLine)(AddressOf SingleValueOnly, _CreditProperty)
                .AddRule(Of JournalLine)(AddressOf SingleValueOnly, _DebitProperty)
                .AddRule(Of JournalLine)(AddressOf ValidateAccount, _AccountProperty, 0)
                .AddRule(Of JournalLine)(AddressOf UpdateDescription, _AccountProperty, 1)
                .AddRule(AddressOf Validation.CommonRules.ValidTaxCode, _TaxCodeProperty)
                .AddRule(Of JournalLine)(AddressOf CalculateTax, _TaxCodeProperty)
                .AddRule(Of JournalLine)(AddressOf CalculateTax, _DebitProperty)
                .AddRule(Of JournalLine)(AddressOf CalculateTax, _CreditProperty)
            End With
        End Sub

        ''' <summary>
        ''' Enforced only when the line has a parent whose GL defaults force a project at line
        ''' level; otherwise it passes. The parent is cast to IJournalLineList, and an Integer
        ''' compared with Nothing means zero, so project 0 fails.
        ''' </summary>
        Private Shared Function ProjectRequired(target As JournalLine, e As Csla.Validation.RuleArgs) As Boolean

            If Not target.Parent Is Nothing Then
                With CType(target.Parent, IJournalLineList).RootParent.Defaults.GL
                    If .ForceProject AndAlso .ProjectLevel = TransactionLevelMethod.ByLine Then
                        e.Description = "A project is required"
                        Return target.Project <> Nothing
                    End If
                End With
            End If

            Return True
        End Function

        ''' <summary>
        ''' Keeps only one side of the line non-zero: setting Credit 25 on a line with Debit 40 sets
        ''' Debit to 0. Assigning 0 re-runs the Debit rules, but the non-zero test stops further
        ''' clearing. The rule is skipped outside the Normal state so loading does not wipe stored
        ''' values, and it never reports an error.
        ''' </summary>
        Private Shared Function SingleValueOnly(target As JournalLine, e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.Normal Then Return True
            If e.PropertyName = _CreditProperty.Name AndAlso target.Credit <> 0 Then
                target.Debit = 0
            ElseIf e.PropertyName = _DebitProperty.Name AndAlso target.Debit <> 0 Then
                target.Credit = 0
            End If

            Return True
        End Function

        ''' <summary>
        ''' Same pattern as ProjectRequired: the analysis code is checked only when the parent's GL
        ''' defaults force it by line, and a zero code then fails.
        ''' </summary>
        Private Shared Function AnalysisCodeRequired(target As JournalLine, e As Csla.Validation.RuleArgs) As Boolean

            If Not target.Parent Is Nothing Then
                With CType(target.Parent, IJournalLineList).RootParent.Defaults.GL
                    If .ForceAnalysisCode AndAlso .AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                        e.Description = "An analysis code is required"
                        Return target.AnalysisCode <> Nothing
                    End If
                End With
            End If

            Return True
        End Function

        ''' <summary>
        ''' Fills in "Adjustment" only when Account has been changed through its setter and the
        ''' description is blank. It is skipped outside the Normal state, so lines that are loaded
        ''' or created keep their description.
        ''' </summary>
        Private Shared Function UpdateDescription(target As JournalLine, e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.Normal Then Return True
            If target.FieldManager.IsFieldDirty(_AccountProperty) _
                AndAlso String.IsNullOrWhiteSpace(target.Description) Then
                target.Description = "Adjustment"
            End If

            Return True
        End Function

        ''' <summary>
        ''' Reloads AccountDetails for the current Account on every run, so the cached details
        ''' follow account changes. Existence, then active status, then the journal flag are
        ''' checked, and only the first failing check is reported.
        ''' </summary>
        Private Shared Function ValidateAccount(target As JournalLine, e As Csla.Validation.RuleArgs) As Boolean

            target.LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(target.Account))

            If Not target.AccountDetails.IsValid Then
                e.Description = "This account does not exist"
                Return False
            End If

            If Not target.AccountDetails.IsActive Then
                e.Description = "This account is inactive"
                Return False
            End If

            If Not target.AccountDetails.AllowJournal Then
                e.Description = "This account is not flagged for journal transactions"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' A per-tax-code breakdown kept outside the field manager, so it is not tracked as a
        ''' property. Both tax posting views read it instead of the Tax property.
        ''' </summary>
        Private vTaxResult As New TaxEngine.TaxResult

        ''' <summary>
        ''' Skipped in the OnUpdate state, and it only calculates when the line has a parent with a
        ''' root transaction, so a detached line keeps its previous Tax. Debit plus Credit gives the
        ''' gross because only one side is normally non-zero; the gross is treated as tax-inclusive.
        ''' </summary>
        Private Shared Function CalculateTax(target As JournalLine, e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.OnUpdate Then Return True

            Using target.BypassPropertyChecks
                Dim list = TryCast(target.Parent, IJournalLineList)
                If target.Parent IsNot Nothing AndAlso list.RootParent IsNot Nothing Then
                    Dim vTotal = target.Debit + target.Credit
                    Dim TaxResult = TaxEngine.CalculateInclusiveTax(vTotal, target.TaxCode, UserDefaultManager.GetManager.CM.Currency.Decimals)
                    ' The tax and cash-tax postings are built from this cached result, not from
                    ' the stored Tax value. Postings follow the last time this rule or the fetch ran.
                    target.vTaxResult = TaxResult
                    target.LoadProperty(_TaxProperty, TaxResult.TotalTax)
                End If

            End Using

            Return True

        End Function

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Construction goes through the DataPortal factories only. Disabling IEditableObject stops
        ''' the CSLA begin, cancel and end edit handling on this child.
        ''' </summary>
        Private Sub New()
            MyBase.New()
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Called by the list's fetch for each row the reader is positioned on.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As JournalLine
            Return DataPortal.FetchChild(Of JournalLine)(edr)
        End Function

        Friend Shared Function NewObject() As JournalLine
            Return DataPortal.CreateChild(Of JournalLine)()
        End Function

        ''' <summary>
        ''' Sets the new line's defaults: next id, Default tax method, Presented on and today's
        ''' system date. Rules then run in the OnFetch state, so the Normal-only rules return early,
        ''' and CalculateTax does nothing until the line has a parent.
        ''' </summary>
        Protected Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_TaxMethodProperty, CashbookTaxMethod.Default)
            LoadProperty(_PresentedProperty, True)
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate) 'default to the system date
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Insert and update share the merge procedure; the parent Journal supplies the journal id
        ''' and the transaction date.
        ''' </summary>
        Protected Sub Child_Insert(parent As Journal)
            DoInsertUpdate(parent)
        End Sub

        Protected Sub Child_Update(parent As Journal)
            DoInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Loads every column with LoadProperty, so no rules fire. Tax comes from the stored
        ''' column, while the cached breakdown is recalculated from the stored debit, credit and tax
        ''' code, so later postings use the engine's current result. Presented is always set to
        ''' True, and no line number is read.
        ''' </summary>
        Protected Sub Child_Fetch(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("JournalLineId"))
            LoadProperty(_AccountProperty, edr.GetInteger("AccountId"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_DebitProperty, edr.GetDecimal("Debit"))
            LoadProperty(_CreditProperty, edr.GetDecimal("Credit"))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            vTaxResult = TaxEngine.CalculateInclusiveTax(edr.GetDecimal("Debit") + edr.GetDecimal("Credit"), edr.GetInteger("TaxCodeId"), UserDefaultManager.GetManager.CM.Currency.Decimals)
            LoadProperty(_TaxMethodProperty, edr.GetEnum(Of CashbookTaxMethod)("CashbookTaxMethodId"))
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_PresentedProperty, True)
        End Sub

#End Region

#Region " Delete Self "

        ''' <summary>
        ''' Deletes the row by Id through the platform company connection.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[deleteJournalLine]"
                    cmd.Parameters.AddWithValue("@JournalLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Save "

        ''' <summary>
        ''' The merge procedure receives Id as input and output, so for a new line the key it
        ''' returns replaces the provisional id. The line number sent is the current list position,
        ''' and the date is the parent journal's date, not the line's own TransactionDate.
        ''' </summary>
        Private Sub DoInsertUpdate(parent As Journal)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[mergeJournalLine]"
                    Dim idParam = cmd.Parameters.AddWithValue("@JournalLineId", Id) : idParam.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@JournalId", parent.Id)
                    cmd.Parameters.AddWithValue("@LineNo", LineNo)
                    cmd.Parameters.AddWithValue("@AccountId", Account)
                    cmd.Parameters.AddWithValue("@TransactionDate", parent.TransactionDate)
                    cmd.Parameters.AddWithValue("@Reference", Reference)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@Debit", Debit)
                    cmd.Parameters.AddWithValue("@Credit", Credit)
                    cmd.Parameters.AddWithValue("@TaxCodeId", TaxCode)
                    cmd.Parameters.AddWithValue("@CashbookTaxMethodId", TaxMethod)
                    cmd.Parameters.AddWithValue("@Tax", Tax)
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    cmd.Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    cmd.ExecuteNonQuery()

                    ' Only a new line takes the returned key; an existing line keeps its Id.
                    If IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                    End If
                End Using
            End Using
        End Sub

#End Region

#Region " Copy "

        ''' <summary>
        ''' Clone makes a deep copy, which gets a fresh id and is marked new so saving inserts it;
        ''' rules are re-run so required-field and account checks reflect the copy's context.
        ''' </summary>
        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy

            Dim newLine = Clone()
            newLine.LoadProperty(_IdProperty, GetNextId)
            newLine.MarkNew()
            newLine.RunLineValidationRefreshRules()
            Return newLine

        End Function

#End Region

#Region " IJournalTransactionLine "

        ''' <summary>
        ''' Marks the line dirty without raising a property change event; the list uses this to
        ''' force a resave after renumbering.
        ''' </summary>
        Private Sub ITransactionLineMarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MarkDirty(True)
        End Sub

        Private ReadOnly Property IJournalTransactionLineAccount() As Integer Implements IJournalTransactionLine.Account
            Get
                Return Account
            End Get
        End Property

        Private ReadOnly Property IJournalTransactionLineCredit() As Decimal Implements IJournalTransactionLine.Credit
            Get
                Return Credit
            End Get
        End Property

        Private ReadOnly Property IJournalTransactionLineDebit() As Decimal Implements IJournalTransactionLine.Debit
            Get
                Return Debit
            End Get
        End Property

        Private ReadOnly Property IJournalTransactionLineDescription() As String Implements IJournalTransactionLine.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property IJournalTransactionLineProject() As Integer Implements IJournalTransactionLine.Project
            Get
                Return Project
            End Get
        End Property

        Private ReadOnly Property IJournalTransactionLineReference() As String Implements IJournalTransactionLine.Reference
            Get
                Return Reference
            End Get
        End Property

        Private ReadOnly Property IJournalTransactionLineTransactionDate() As Date Implements IJournalTransactionLine.TransactionDate
            Get
                Return TransactionDate
            End Get
        End Property

        Private ReadOnly Property IJournalTransactionLineAnalysisCode() As Integer Implements IJournalTransactionLine.AnalysisCode
            Get
                Return AnalysisCode
            End Get
        End Property

        ''' <summary>
        ''' Journal lines have no extra processing step.
        ''' </summary>
        Private Sub ITransactionLineDoProcess() Implements ITransactionLine.DoProcess
            'Nothing to do
        End Sub

#End Region

#Region " Post GL Interface "

        Private ReadOnly Property PostGLLineAccount() As Integer Implements IPostGLTransactionLine.Account
            Get
                Return Account
            End Get
        End Property

        ''' <summary>
        ''' GL amounts exclude tax, which is posted separately; it is taken only from the non-zero
        ''' side. For Credit 115 with Tax 15 this gives 100, and Debit 0 stays 0.
        ''' </summary>
        Private ReadOnly Property PostGLLineCredit() As Decimal Implements IPostGLTransactionLine.Credit
            Get
                Return Credit - If(Credit > 0, Tax, 0D)
            End Get
        End Property

        Private ReadOnly Property PostGLLineDebit() As Decimal Implements IPostGLTransactionLine.Debit
            Get
                Return Debit - If(Debit > 0, Tax, 0D)
            End Get
        End Property

        Private ReadOnly Property PostGLLineDescription() As String Implements IPostGLTransactionLine.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property PostGLLineProject() As Integer Implements IPostGLTransactionLine.Project
            Get
                Return Project
            End Get
        End Property

        Private ReadOnly Property PostGLLineReference() As String Implements IPostGLTransactionLine.Reference
            Get
                Return Reference
            End Get
        End Property

        Private ReadOnly Property PostGLLineTransactionDate() As Date Implements IPostGLTransactionLine.TransactionDate
            Get
                Return TransactionDate
            End Get
        End Property

        ''' <summary>
        ''' Uses the root transaction's reference and is empty for a detached line; the parent must
        ''' be a JournalLineList.
        ''' </summary>
        Private ReadOnly Property PostGLLineExternalReference() As String Implements IPostGLTransactionLine.ExternalReference
            Get
                If Parent Is Nothing Then Return String.Empty
                Return CType(Parent, JournalLineList).RootParent.TransactionReference
            End Get
        End Property

        ''' <summary>
        ''' Always Journal, whatever the sign or tax method.
        ''' </summary>
        Private ReadOnly Property PostGLLineTransactionType() As Core.Enumerations.TransactionType Implements IPostGLTransactionLine.TransactionType
            Get
                Return Core.Enumerations.TransactionType.Journal
            End Get
        End Property

#End Region

#Region " Post Tax Interface "

        ''' <summary>
        ''' Builds one account tax posting per item in the cached breakdown, negating amounts for
        ''' credit lines. For Credit 115 with one item of tax 15 and taxable 100, the net is (115 -
        ''' 15) × -1 = -100, taxable is -100 and tax is -15. The parent must be a JournalLineList
        ''' whose root is a Journal.
        ''' </summary>
        Private ReadOnly Property TaxTransactionTaxPostings As System.Collections.Generic.IEnumerable(Of IPostTaxTransactionLine) Implements ITaxTransactionLine.TaxPostings
            Get
                Dim result As New List(Of IPostTaxTransactionLine)

                Dim journal As Journal = CType(CType(Me.Parent, JournalLineList).RootParent, Journal)

                Dim DebitNegation As Integer = If(Me.Credit > 0, -1, 1)
                For Each item In Me.vTaxResult.TaxList
                    result.Add(TaxPosting.NewAccountObject(item.TaxCodeId, Account, TransactionType.Journal, journal.Id, Me.Id, Me.LineNo,
                                                           (Debit + Credit - item.TaxAmount) * DebitNegation, DebitNegation * item.TaxableAmount, DebitNegation * item.TaxAmount, Description,
                                                           journal.TransactionNumber, Reference, TransactionDate, Me.TaxTransactionType))
                Next

                Return result
            End Get
        End Property

#End Region

#Region " Post Cash Tax Interface "

        ''' <summary>
        ''' Builds one cash posting per item in the cached breakdown, each carrying the full gross
        ''' Debit plus Credit, negated for credit lines. Debit 50 gives 50 and Credit 50 gives -50.
        ''' </summary>
        Private ReadOnly Property CashTaxTransactionTaxPostings As System.Collections.Generic.IEnumerable(Of IPostTaxTransactionLine) Implements ICashTaxTransactionLine.TaxPostings
            Get
                Dim result As New List(Of IPostTaxTransactionLine)

                Dim journal As Journal = CType(CType(Me.Parent, JournalLineList).RootParent, Journal)

                For Each item In Me.vTaxResult.TaxList
                    Dim DebitNegation As Integer = If(Me.Credit > 0, -1, 1)
                    result.Add(TaxPosting.NewCashObject(journal.Id, journal.Id, TransactionType.Journal, Me.Id, Me.LineNo,
                                                        (Debit + Credit) * DebitNegation, Description,
                                                        journal.TransactionNumber, Reference, TransactionDate, Me.TaxTransactionType))
                Next

                Return result
            End Get
        End Property

#End Region

#Region " ICloneAsNew "

        ''' <summary>
        ''' Turns this instance into a new line: marks it new, assigns a fresh id and resets the
        ''' date to the system date; the other values are kept.
        ''' </summary>
        Private Sub ICloneAsNewCloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            SetProperty(_IdProperty, GetNextId())
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The ordered collection of a journal's lines; its parent is the journal, reached through
    ''' RootParent.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JournalLineList
        Inherits CalvefenBusinessListBase(Of JournalLineList, JournalLine)
        Implements IJournalLineList

#Region " Support Functions "

        Protected Overrides Sub RemoveItem(ByVal index As System.Int32)
            MyBase.RemoveItem(index)
            Me.ToList.ForEach(Sub(obj) If obj.IsDirty = False Then CType(obj, ITransactionLine).MarkAsDirty()) 'need to reflect the change to line numbers in the database
        End Sub

        ''' <summary>
        ''' Renumbering is only flagged when list change events are on, so Child_Fetch, which turns
        ''' them off, does not mark freshly loaded lines dirty.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal index As System.Int32, ByVal item As JournalLine)
            MyBase.InsertItem(index, item)
            If RaiseListChangedEvents Then
                Me.ToList.ForEach(Sub(obj) If obj.IsDirty = False Then CType(obj, ITransactionLine).MarkAsDirty()) 'need to reflect the change to line numbers in the database
            End If
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' The previous line is read before Add so it is the last existing line, not the new one.
        ''' The line is added before defaults are applied and rules run, because both need the
        ''' parent and root journal.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object

            Dim newLine As JournalLine = JournalLine.NewObject()
            Dim previousLine As JournalLine = TryCast(RootParent.Lines.LastOrDefault, JournalLine)
            Add(newLine)

            UpdateNewLineBatchValues(newLine, previousLine)

            newLine.RunLineValidationRefreshRules()
            Return newLine
        End Function

        ''' <summary>
        ''' Values are assigned through setters, so their rules run. The date always comes from the
        ''' journal. Project and analysis code are copied only when set at header level. The
        ''' reference increment runs after the reference copy, so when both options are on the
        ''' incremented value wins.
        ''' </summary>
        Private Sub UpdateNewLineBatchValues(NewLine As JournalLine, previousLine As JournalLine)
            Dim journal As Journal = CType(RootParent, Journal)

            NewLine.TransactionDate = RootParent.TransactionDate

            If journal.Defaults.GL.ProjectLevel = TransactionLevelMethod.ByHeader Then
                NewLine.Project = journal.Project
            End If

            If journal.Defaults.GL.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                NewLine.AnalysisCode = journal.AnalysisCode
            End If

            If Not journal Is Nothing AndAlso Not previousLine Is Nothing Then

                If journal.CopyPreviousLinesDescription Then
                    NewLine.Description = previousLine.Description
                End If

                If journal.CopyPreviousLinesReference Then
                    NewLine.Reference = previousLine.Reference
                End If

                If journal.IncrementReference Then
                    NewLine.Reference = IncrementReference(previousLine.Reference)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Thin wrapper so the increment logic lives in the shared command.
        ''' </summary>
        Private Shared Function IncrementReference(Reference As String) As String
            Return CommonCommands.IncrementReferenceNumber(Reference)
        End Function

#End Region

#Region " Balance "

        ''' <summary>
        ''' Compares the summed gross credits and debits exactly, including tax, using the amounts
        ''' already rounded by the setters; an empty list counts as balanced because 0 equals 0.
        ''' </summary>
        Public Function IsBalanced() As Boolean

            Dim CreditTotal As Decimal = (From p In Me Select p.Credit).Sum
            Dim DebitTotal As Decimal = (From p In Me Select p.Debit).Sum
            Return CreditTotal = DebitTotal

        End Function
#End Region

#Region " Constructor "

        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Creates an empty child list through the data portal.
        ''' </summary>
        Friend Shared Function NewList() As JournalLineList
            Return DataPortal.CreateChild(Of JournalLineList)
        End Function

        ''' <summary>
        ''' Fetches the list from a reader whose rows are journal lines.
        ''' </summary>
        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As JournalLineList
            Return DataPortal.FetchChild(Of JournalLineList)(edr)
        End Function

        ''' <summary>
        ''' Reads every remaining row into a line. Events are off during the load so InsertItem
        ''' skips its dirty marking, and they are turned back on afterwards.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            RaiseListChangedEvents = False
            While edr.Read()
                Me.Add(JournalLine.GetObject(edr))
            End While
            RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Properties "


        ''' <summary>
        ''' The owning transaction, cast from Parent; it is Nothing while the list is detached.
        ''' </summary>
        Public ReadOnly Property RootParent As IJournalTransaction Implements IJournalLineList.RootParent
            Get
                Return CType(Parent, IJournalTransaction)
            End Get
        End Property

#End Region

    End Class

End Namespace
