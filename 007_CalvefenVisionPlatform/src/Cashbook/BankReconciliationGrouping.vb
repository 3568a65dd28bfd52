' Reads and saves, per ledger account, which grouping method bank reconciliation uses.
' BankReconciliationGroupingList runs one query that lists every account of a fixed set of account
' types, left-joined to any saved option, and builds a BankReconciliationGrouping child from each
' row. Each child exposes only its grouping method for editing. It writes itself back through a
' merge stored procedure that returns its id. Deleting a child is refused.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Cashbook

  <Serializable()> _
  Public Class BankReconciliationGrouping
    Inherits CalvefenGeneralBusinessBase(Of BankReconciliationGrouping)

    ''' <summary>
    ''' Held in a plain field rather than a registered property. It is set only by Child_Fetch and
    ''' by the merge procedure's output parameter.
    ''' </summary>
    Private _Id As Integer

    Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountId)
    Private Shared ReadOnly _GroupByIdProperty As PropertyInfo(Of BankReconciliationGroupBy) = RegisterProperty(Of BankReconciliationGroupBy)(Function(c) c.GroupById)

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property AccountId() As Integer
      Get
        Return GetProperty(_AccountIdProperty)
      End Get
    End Property

    Public Property GroupById() As BankReconciliationGroupBy
      Get
        Return GetProperty(_GroupByIdProperty)
      End Get
      Set(ByVal Value As BankReconciliationGroupBy)
        SetProperty(_GroupByIdProperty, Value)
      End Set
    End Property

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ' Tied to GroupById, so the check runs again each time the grouping method is set.
      ValidationRules.AddRule(Of BankReconciliationGrouping)(AddressOf GroupByWarning, _GroupByIdProperty)

    End Sub

    ''' <summary>
    ''' Returns False with Warning severity only for DepositsAndPayments, so the message is shown as
    ''' advice about that choice; every other method passes.
    ''' </summary>
    Private Shared Function GroupByWarning(ByVal target As BankReconciliationGrouping, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.GroupById = BankReconciliationGroupBy.DepositsAndPayments Then

        e.Description = "This option relies on the 'Group Reference' being entered on applicable deposit & payment entries in cashbook."
        e.Severity = Csla.Validation.RuleSeverity.Warning

        Return False

      Else

        Return True

      End If

    End Function

    Private Sub New()

      DisableIEditableObject = True

    End Sub

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As BankReconciliationGrouping

      Return DataPortal.FetchChild(Of BankReconciliationGrouping)(edr)

    End Function

    Protected Overrides Sub DataPortal_Create()

      ' New groupings start as Deposits. Rows loaded by the list come through Child_Fetch instead
      ' and never take this default.
      LoadProperty(_GroupByIdProperty, BankReconciliationGroupBy.Deposits)

    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      With edr

        ' For an account with no saved option, the list query turns both option columns into 0.
        ' Such a child has Id 0 and GroupById converted from 0.
        _Id = .GetInteger("BankReconciliationGroupByOptionId")
        LoadProperty(_AccountIdProperty, .GetInteger("AccountId"))
        LoadPropertyConvert(_GroupByIdProperty, .GetInteger("BankReconciliationGroupByMethodId"))

      End With

    End Sub

    Protected Shadows Sub Child_Insert()

      DoInsertUpdate()

    End Sub

    Protected Shadows Sub Child_Update()

      DoInsertUpdate()

    End Sub

    Protected Overrides Sub Child_DeleteSelf()

      Throw New System.NotSupportedException("Cannot delete bank reconciliation options")

    End Sub

    Private Sub DoInsertUpdate()

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = mgr.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cb].[mergeBankReconciliationGroupByOption]"

          ' The current Id goes in as an input-output parameter and the returned value is read
          ' back into _Id afterwards. A child fetched with Id 0 therefore ends up holding whatever
          ' id the procedure returns.
          Dim idParameter = cmd.Parameters.AddWithValue("@BankReconciliationGroupByOptionId", Id)
          idParameter.Direction = ParameterDirection.InputOutput
          With cmd.Parameters
            .AddWithValue("@AccountId", AccountId)
            .AddWithValue("@BankReconciliationGroupByMethodId", GroupById)
          End With

          cmd.ExecuteNonQuery()

          _Id = CInt(idParameter.Value)

        End Using

      End Using

    End Sub

  End Class

  <Serializable()> _
  Public Class BankReconciliationGroupingList
    Inherits CalvefenBusinessListBase(Of BankReconciliationGroupingList, BankReconciliationGrouping)

    Private Sub New()

    End Sub

    Public Shared Function GetList() As BankReconciliationGroupingList

      Return DataPortal.FetchChild(Of BankReconciliationGroupingList)()

    End Function

    Private Sub Child_Fetch()

      ' Change notifications are muted while rows are added, so listeners do not see one event per
      ' account. They are switched back on after the command and connection are closed.
      RaiseListChangedEvents = False

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = mgr.Connection().CreateCommand

          cmd.CommandType = CommandType.Text
          ' The isnull calls give 0 for both option columns when an account has no row in
          ' cb.BankReconciliationGroupByOption. Rows are limited to account type ids 7, 8, 9 and
          ' 15 and ordered by account code. Argument {7}, the expanded ledger account view, is the
          ' FROM source.
          cmd.CommandText = String.Format("SELECT isnull(bro.{0}, 0) as {0}, {1}, isnull(bro.{2}, 0) as {2}, {3} FROM {7} gle LEFT OUTER JOIN {4} bro on {1} = {5} WHERE {6} in (7,8,9,15) ORDER BY {3}", _
                                          "BankReconciliationGroupByOptionId", _
                                          "gle.AccountId", _
                                          "BankReconciliationGroupByMethodId", _
                                          "AccountCode", _
                                          "cb.BankReconciliationGroupByOption", _
                                          "bro.AccountId", _
                                          "AccountTypeId", _
                                          "[gl].[AccountExpanded]")

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

            Do While dr.Read()

              ' Each row becomes a child through FetchChild, so it is loaded as an existing child
              ' rather than a new one.
              Me.Add(BankReconciliationGrouping.GetObject(dr))

            Loop

          End Using

        End Using

      End Using

      RaiseListChangedEvents = True

    End Sub

  End Class

End Namespace
