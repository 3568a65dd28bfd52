' Represents one editable line of a standing journal, holding an account, reference, description,
' a debit or credit amount, a project, an analysis code and notes; it is loaded from a data reader
' row and saved through stored procedures. The validation rules reach the owning journal through
' the parent list's RootParent to read its GL defaults, and they pass without checking once that
' journal is processed. The line number is not stored on the object but taken from the line's
' position in the parent list when it is saved. Private members implement the journal transaction
' line interfaces, so shared transaction code can read the line's values, copy it as a new line or
' mark it dirty.
Option Explicit On
Option Strict On

Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace GeneralLedger.Transaction

<Serializable()>
Public NotInheritable Class StandingJournalLine
    Inherits CalvefenGeneralBusinessBase(Of StandingJournalLine)
    Implements IJournalTransactionLine
    Implements Core.ICloneAsNew

#Region " Properties "

    ''' <summary>
    ''' The id is read-only from outside; it is set from GetNextId for new or copied lines, from the
    ''' reader on fetch, and from the merge procedure's output after an insert.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' The line id
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' The line number
    ''' </summary>
    Public ReadOnly Property LineNo() As Integer
        Get
            ' LineNo is derived, not stored: the third line in a StandingJournalLineList returns
            ' 3, and a line with no parent list returns 0. DoInsertUpdate sends this value as
            ' @LineNo, so the saved order follows list position.
            If TypeOf (Parent) Is StandingJournalLineList Then
                Return CType(Parent, StandingJournalLineList).IndexOf(Me) + 1
            Else
                Return 0
            End If
        End Get
    End Property

    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)
    ''' <summary>
    ''' The associated general ledger account
    ''' </summary>
    <Required()>
    Public Property Account() As Integer
        Get
            Return GetProperty(_AccountProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_AccountProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    ''' <summary>
    ''' The entered reference for this line
    ''' </summary>
    <Required()>
    <StringLength(25)>
    Public Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ReferenceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' The description of this line 
    ''' </summary>
    <Required()>
    <StringLength(50)>
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Debit and Credit each carry the SingleValueOnly rule, so a line keeps at most one nonzero
    ''' amount.
    ''' </summary>
    Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
    ''' <summary>
    ''' The debit value of this line
    ''' </summary>
    <PositiveRange>
    Public Property Debit() As Decimal
        Get
            Return GetProperty(_DebitProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_DebitProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
    ''' <summary>
    ''' The credit value of this line
    ''' </summary>
    <PositiveRange>
    Public Property Credit() As Decimal
        Get
            Return GetProperty(_CreditProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_CreditProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
    ''' <summary>
    ''' The associated project information
    ''' </summary>
    Public Property Project() As Integer
        Get
            Return GetProperty(_ProjectProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ProjectProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
    ''' <summary>
    ''' An associated analysis code
    ''' </summary>    
    Public Property AnalysisCode() As Integer
        Get
            Return GetProperty(_AnalysisCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_AnalysisCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    ''' <summary>
    ''' Notes for this line
    ''' </summary>
    Public Property Notes() As String Implements ITransactionLine.Notes
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Loads additional information about the selected account
    ''' </summary>
    Public ReadOnly Property AccountDetails() As AccountDetailInfo
        Get
            ' Details are loaded on first read and kept in the field manager; ValidateAccount
            ' reloads them each time the account rules run, so the cached details follow the
            ' current account.
            If FieldManager.FieldExists(_AccountDetailsProperty) = False Then
                LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(Me.Account))
            End If
            Return GetProperty(_AccountDetailsProperty)
        End Get
    End Property
    Private Shared ReadOnly _AccountDetailsProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.AccountDetails)

#End Region

#Region " Methods "

    ''' <summary>
    ''' Re-runs the rules that depend on the owning journal's defaults or on the account, for use
    ''' after a line has been added to a list or copied, when parent or values changed after the
    ''' setters last ran them.
    ''' </summary>
    Friend Sub RunLineValidationRefreshRules()
        ValidationRules.CheckRules(_ProjectProperty)
        ValidationRules.CheckRules(_AnalysisCodeProperty)
        ValidationRules.CheckRules(_AccountProperty)
    End Sub

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' The project and analysis-code rules apply only when the journal defaults require them per
    ''' line; the account rules get priorities 0 and 1 so ValidateAccount runs before
    ''' UpdateDescription.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(Of StandingJournalLine)(AddressOf ProjectRequired, _ProjectProperty)
        ValidationRules.AddRule(Of StandingJournalLine)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)

        ValidationRules.AddRule(Of StandingJournalLine)(AddressOf SingleValueOnly, _CreditProperty)
        ValidationRules.AddRule(Of StandingJournalLine)(AddressOf SingleValueOnly, _DebitProperty)

        ValidationRules.AddRule(Of StandingJournalLine)(AddressOf ValidateAccount, DirectCast(_AccountProperty, IPropertyInfo), 0)
        ValidationRules.AddRule(Of StandingJournalLine)(AddressOf UpdateDescription, DirectCast(_AccountProperty, IPropertyInfo), 1)
    End Sub

    Private Shared Function ProjectRequired(ByVal target As StandingJournalLine, ByVal e As RuleArgs) As Boolean

        ' Each rule with this guard passes without checking once the owning journal reports
        ' IsProcessed. The casts require Parent to implement IJournalLineList and its RootParent
        ' to implement IProcessable.
        If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IJournalLineList).RootParent, IProcessable).IsProcessed Then
            Return True 'skip it
        Else
            If target.Parent IsNot Nothing Then
                Dim Defaults As DefaultInfo = CType(target.Parent, IJournalLineList).RootParent.Defaults.GL
                ' A project is demanded only when the GL defaults both force it and set it at line
                ' level; at header level the list copies the header project into each new line
                ' instead. A value of 0 counts as no project.
                If Defaults.ForceProject AndAlso Defaults.ProjectLevel = Enumerations.TransactionLevelMethod.ByLine Then
                    e.Description = "A project is required"
                    Return target.Project <> 0
                End If
            End If
            Return True
        End If

    End Function

    Private Shared Function SingleValueOnly(ByVal target As StandingJournalLine, ByVal e As RuleArgs) As Boolean

        If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IJournalLineList).RootParent, IProcessable).IsProcessed Then
            Return True 'skip it
        Else
            ' Entering a nonzero amount on one side clears the other: setting Credit to 100 on a
            ' line with Debit 50 makes Debit 0. That setter re-runs this rule for Debit, but Debit
            ' is now 0 so neither branch fires and the chain stops. The rule never fails; it only
            ' adjusts values.
            If e.PropertyName = _CreditProperty.Name AndAlso Not target.Credit = 0 Then
                target.Debit = 0
            ElseIf e.PropertyName = _DebitProperty.Name AndAlso Not target.Debit = 0 Then
                target.Credit = 0
            End If
            Return True
        End If

    End Function

    Private Shared Function AnalysisCodeRequired(ByVal target As StandingJournalLine, ByVal e As RuleArgs) As Boolean

        If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IJournalLineList).RootParent, IProcessable).IsProcessed Then
            Return True 'skip it
        Else
            If target.Parent IsNot Nothing Then
                Dim Defaults As DefaultInfo = CType(target.Parent, IJournalLineList).RootParent.Defaults.GL
                ' Same pattern as the project rule: an analysis code of 0 fails only when the
                ' defaults force analysis codes at line level.
                If Defaults.ForceAnalysisCode AndAlso Defaults.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.ByLine Then
                    e.Description = "An analysis code is required"
                    Return target.AnalysisCode <> 0
                End If
            End If
        End If

        'No analysis code needed here
        Return True

    End Function

    Private Shared Function UpdateDescription(ByVal target As StandingJournalLine, ByVal e As RuleArgs) As Boolean

        Return True

    End Function

    Private Shared Function ValidateAccount(ByVal target As StandingJournalLine, ByVal e As RuleArgs) As Boolean

        ' Fresh details are fetched for the current account id every time, replacing any cached
        ' AccountDetails; the checks run in order, so a missing account reports only that it does
        ' not exist.
        target.LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(target.Account))

        If target.AccountDetails.IsValid = False Then
            e.Description = "This account does not exist"
            Return False
        ElseIf Not target.AccountDetails.IsActive Then
            e.Description = "This account is inactive"
            Return False
        ElseIf Not target.AccountDetails.AllowJournal Then
            e.Description = "This account is not flagged for journal transactions"
            Return False
        Else
            Return True
        End If

    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
        MyBase.DisableIEditableObject = True
    End Sub

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As StandingJournalLine
        ' GetObject is called by the list's Child_Fetch for each reader row, and NewObject by the
        ' list's AddNewCore.
        Return DataPortal.FetchChild(Of StandingJournalLine)(edr)
    End Function

    Friend Shared Function NewObject() As StandingJournalLine
        Return DataPortal.CreateChild(Of StandingJournalLine)()
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Prepares a new StandingJournalLine 
    ''' </summary>
    Protected Sub Child_Create()

        'Setup the immediate defaults
        LoadProperty(_IdProperty, GetNextId())

        CheckRules(ValidationRuleState.OnFetch)

    End Sub

    ''' <summary>
    ''' Inserts a new line to the database
    ''' </summary>
    Protected Overloads Sub Child_Insert(ByVal parent As StandingJournal)
        ' Insert and update both go through the same merge procedure; they differ only in whether
        ' an id is taken back afterwards.
        DoInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Updates an existing line
    ''' </summary>
    Protected Overloads Sub Child_Update(ByVal parent As StandingJournal)
        DoInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Loads a <see cref="StandingJournalLine" /> child object from the database
    ''' </summary>
    ''' <param name="edr">The current <see cref="ExtendedSafeDataReader" /> data row</param>    
    Protected Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            ' LineNo is not read here because it comes from list position, and the list adds lines
            ' in reader order.
            LoadProperty(_IdProperty, .GetInteger("StandingJournalLineId"))
            LoadProperty(_AccountProperty, .GetInteger("AccountId"))
            LoadProperty(_ReferenceProperty, .GetString("Reference"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_DebitProperty, .GetDecimal("Debit"))
            LoadProperty(_CreditProperty, .GetDecimal("Credit"))
            LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
            LoadProperty(_NotesProperty, .GetString("Notes"))
        End With
    End Sub

    ''' <summary>
    ''' Removes this line from the database
    ''' </summary>    
    Protected Overrides Sub Child_DeleteSelf()
        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[gl].[deleteStandingJournalLine]"
                    ' The row is deleted by its id alone.
                    .Parameters.AddWithValue("@StandingJournalLineId", Id)

                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts or Updates the <see cref="StandingJournalLine"/> values in the data asset.
    ''' </summary>    
    Private Sub DoInsertUpdate(ByVal parent As StandingJournal)

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[gl].[mergeStandingJournalLine]"

                    ' The id travels both ways: an existing line sends its id, and for a new line
                    ' the value the procedure writes back is loaded once the command has run.
                    With .Parameters.AddWithValue("@StandingJournalLineId", Id)
                        .Direction = ParameterDirection.InputOutput
                    End With

                    ' The journal id comes from the parent handed over by the data portal, so the
                    ' journal must already have its id when its lines are saved.
                    .Parameters.AddWithValue("@StandingJournalId", parent.Id)
                    .Parameters.AddWithValue("@LineNo", LineNo)
                    .Parameters.AddWithValue("@AccountId", Account)
                    .Parameters.AddWithValue("@Reference", Reference)
                    .Parameters.AddWithValue("@Description", Description)
                    .Parameters.AddWithValue("@Debit", Debit)
                    .Parameters.AddWithValue("@Credit", Credit)
                    .Parameters.AddWithValue("@ProjectId", Project)
                    .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                    .Parameters.AddWithValue("@Notes", Notes)

                    .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    .ExecuteNonQuery()

                    ' Only new lines take the returned id; existing lines keep the id they already
                    ' had.
                    If IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@StandingJournalLineId").Value))

                End With
            End Using
        End Using

    End Sub

#End Region

    Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
        ' The copy gets a fresh local id, is marked new so its next save inserts a separate row,
        ' and has its journal-dependent rules re-run; CloneAsNew assigns a further new id itself.
        Dim line As StandingJournalLine = MyBase.Clone()
        line.LoadProperty(_IdProperty, GetNextId())
        CType(line, ICloneAsNew).CloneAsNew()
        line.RunLineValidationRefreshRules()
        Return line
    End Function

    ''' <summary>
    ''' The list calls this on every clean line after an insert or removal, so lines whose LineNo
    ''' shifted are saved again.
    ''' </summary>
    Private Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
        MarkDirty(True)
    End Sub

    ''' <summary>
    ''' These private members implement IJournalTransactionLine by returning the public properties,
    ''' so the interface adds no extra public surface.
    ''' </summary>
    Private ReadOnly Property AccountId As Integer Implements IJournalTransactionLine.Account
        Get
            Return Account
        End Get
    End Property

    Private ReadOnly Property CreditValue As Decimal Implements IJournalTransactionLine.Credit
        Get
            Return Credit
        End Get
    End Property

    Private ReadOnly Property DebitValue As Decimal Implements IJournalTransactionLine.Debit
        Get
            Return Debit
        End Get
    End Property

    Private ReadOnly Property DescriptionValue As String Implements IJournalTransactionLine.Description
        Get
            Return Description
        End Get
    End Property

    Private ReadOnly Property ProjectId As Integer Implements IJournalTransactionLine.Project
        Get
            Return Project
        End Get
    End Property

    Private ReadOnly Property ReferenceValue As String Implements IJournalTransactionLine.Reference
        Get
            Return Reference
        End Get
    End Property

    Private ReadOnly Property ParentTransactionDate As Date Implements IJournalTransactionLine.TransactionDate
        Get
            ' A detached line reports Date.MinValue; otherwise the date is read from the journal
            ' reached through the parent list.
            If Me.Parent Is Nothing Then
                Return Date.MinValue
            Else
                Dim Transaction = DirectCast(Parent, StandingJournalLineList).RootParent
                Return Transaction.TransactionDate
            End If
        End Get
    End Property

    Private ReadOnly Property AnalysisCodeId As Integer Implements IJournalTransactionLine.AnalysisCode
        Get
            Return AnalysisCode
        End Get
    End Property

    Private Sub DoProcess() Implements ITransactionLine.DoProcess
        'No action required
    End Sub

    ''' <summary>
    ''' Marking the object new makes the next save run Child_Insert, so the merge procedure returns
    ''' a new database id; a new local id is also assigned.
    ''' </summary>
    Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
        MyBase.MarkNew()
        LoadProperty(_IdProperty, GetNextId)
    End Sub

End Class

End Namespace
