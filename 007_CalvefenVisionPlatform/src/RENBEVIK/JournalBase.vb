' Base for journals built during a transaction import: it holds header fields and a list of
' JournalLine, checks the date and number rules, and on save turns itself into a general ledger
' journal. Child_Create loads the fields once, after which the properties are read-only, and the
' GetInvalid methods read broken rules and lines so the lists can report them. Child_Insert and
' Child_Update both go through OnInsertUpdate. It processes a new ledger journal and stores it on
' the parent import so the next journal starts from it. Deletion is refused.
Imports Csla
Imports Csla.Serialization
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation

Namespace RENBEVIK
  <Serializable()> _
  Public MustInherit Class JournalBase(Of T As JournalBase(Of T))
    Inherits CalvefenGeneralBusinessBase(Of T)

#Region " Properties and Methods "

    ''' <summary>
    ''' Supplied by each derived journal and used only to notify the import after an update; it may
    ''' be Nothing.
    ''' </summary>
    Protected MustOverride ReadOnly Property RootParent As TransactionImport

    Private Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <StringLength(50)> _
    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Private Shared _StoreNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StoreNo)
    Public ReadOnly Property StoreNo() As String
      Get
        Return GetProperty(_StoreNoProperty)
      End Get
    End Property

    Private Shared _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
    <StringLength(25)> _
    Public ReadOnly Property TransactionNumber() As String
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
    End Property

    Private Shared _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate() As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property

    Private Shared _LinesProperty As PropertyInfo(Of List(Of JournalLine)) = RegisterProperty(Of List(Of JournalLine))(Function(c) c.Lines)
    Public ReadOnly Property Lines() As List(Of JournalLine)
      Get
        Return ReadProperty(_LinesProperty)
      End Get
    End Property

#End Region

#Region " Safe Data Methods "

    Public Function GetInvalidDate() As String
      ' Checks for any broken rule on the date property and returns the month name and four-digit
      ' year in the current culture, so all journals dated in the same month give the same text.
      If BrokenRulesCollection.Any(Function(obj) obj.Property = _TransactionDateProperty.Name) Then
        Return $"{TransactionDate:MMMM} {TransactionDate:yyyy}"
      Else
        Return ""
      End If
    End Function
    Public Function GetInvalidJournalNumber() As String
      ' Returns the number itself when any rule on it is broken; otherwise it returns an empty
      ' string, which callers filter out.
      If BrokenRulesCollection.Any(Function(obj) obj.Property = _TransactionNumberProperty.Name) Then
        Return TransactionNumber
      Else
        Return ""
      End If
    End Function
    Public Function GetInvalidAccounts() As IEnumerable(Of String)
      ' Relies on each line returning an empty string when its account is valid; Distinct drops
      ' repeats within this journal.
      Return Lines.Where(Function(obj) obj.GetInvalidAccount <> "").Select(Function(obj) obj.GetInvalidAccount).Distinct
    End Function

    Public Function GetInvalidTaxCodes() As IEnumerable(Of String)
      Return Lines.Where(Function(obj) obj.GetInvalidTaxCode <> "").Select(Function(obj) obj.GetInvalidTaxCode).Distinct
    End Function

#End Region

#Region " Business Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(Of T)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
      ValidationRules.AddRule(Of T)(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty)
      ' The duplicate rule is given the journal table and its number and id columns, together with
      ' the transaction number property it guards.
      ValidationRules.AddRule(Of T, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[gl].[Journal]", "JournalNumber", "JournalId"))
    End Sub

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Turning off IEditableObject keeps data binding from beginning, cancelling or committing
    ''' edits on these objects.
    ''' </summary>
    Protected Sub New()
      ' require use of factory methods
      DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    Protected Sub Child_Create(StoreNo As String, TransactionDate As Date, TransactionNumber As String, Description As String)
      ' Lines is loaded first so GetInvalidAccounts, GetInvalidTaxCodes and OnInsertUpdate always
      ' have a list to enumerate, even an empty one.
      LoadProperty(_LinesProperty, New List(Of JournalLine))
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_StoreNoProperty, StoreNo)
      LoadProperty(_TransactionDateProperty, TransactionDate)
      LoadProperty(_TransactionNumberProperty, TransactionNumber)
      LoadProperty(_DescriptionProperty, Description)
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Insert(ByVal parent As TransactionImport)
      OnInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As TransactionImport)
      OnInsertUpdate(parent)
    End Sub
    Private Sub Child_Delete(ByVal criteria As SingleCriteria(Of T, Integer))
      ' Imported journals can only be inserted or updated; a delete request always throws.
      Throw New InvalidOperationException("Not allowed to delete records")
    End Sub

    Protected Overrides Sub Child_OnDataPortalInvokeComplete(e As DataPortalEventArgs)
      ' Only updates notify the import; inserts do not, and the null-conditional call skips the
      ' notice when there is no parent.
      If e.Operation = DataPortalOperations.Update Then
        RootParent?.OnChildRecordSaved(Me)
      End If
    End Sub

    Private Sub OnInsertUpdate(ByVal parent As TransactionImport)
      ' Each new journal is built from the last one the parent processed, so every save depends on
      ' the previous one having been written back to LastProcessedTransaction.
      Dim Transaction As GeneralLedger.Transaction.Journal = GeneralLedger.Transaction.Journal.NewObject(parent.LastProcessedTransaction, True, False)
      With Transaction
        If .IsAutomatic Then .IsAutomatic = False
        .TransactionNumber = TransactionNumber
        .TransactionDate = TransactionDate
        .Description = Description
        ' At header level the default analysis code is set once on the journal, and only if it is
        ' valid and active; when the level is by line, the same default goes on each line instead.
        If .Defaults.GL.AnalysisCodeLevel = Core.Enumerations.TransactionLevelMethod.ByHeader AndAlso
            parent.Defaults.DefaultAnalysisCode.IsValid AndAlso
            parent.Defaults.DefaultAnalysisCode.AccountActive Then
          .AnalysisCode = parent.Defaults.DefaultAnalysisCode.Id
        End If
        If .Defaults.GL.ProjectLevel = Core.Enumerations.TransactionLevelMethod.ByHeader AndAlso
            parent.Defaults.DefaultProject.IsValid AndAlso
            parent.Defaults.DefaultProject.Active Then
          .Project = parent.Defaults.DefaultProject.Id
        End If

        For Each line As JournalLine In Lines
          With .Lines.AddNew
            .Account = line.Account.Id
            .Reference = line.Reference
            .Description = line.Description
            .Debit = line.Debit
            .Credit = line.Credit
            .Presented = False
            ' Tax is optional per line, and a line without it leaves the ledger line's tax code
            ' unset.
            If line.Tax IsNot Nothing Then
              .TaxCode = line.Tax.Id
            End If
            If Transaction.Defaults.GL.AnalysisCodeLevel = Core.Enumerations.TransactionLevelMethod.ByLine AndAlso
                parent.Defaults.DefaultAnalysisCode.IsValid AndAlso
                parent.Defaults.DefaultAnalysisCode.AccountActive Then
              .AnalysisCode = parent.Defaults.DefaultAnalysisCode.Id
            End If
            If Transaction.Defaults.GL.ProjectLevel = Core.Enumerations.TransactionLevelMethod.ByLine AndAlso
                parent.Defaults.DefaultProject.IsValid AndAlso
                parent.Defaults.DefaultProject.Active Then
              .Project = parent.Defaults.DefaultProject.Id
            End If
          End With
        Next
      End With
      ' Process returns the processed journal, which replaces the local one and becomes the
      ' parent's starting point for the next journal.
      Transaction = Transaction.Process
      parent.LastProcessedTransaction = Transaction
    End Sub

#End Region

  End Class
End Namespace
