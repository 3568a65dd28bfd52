' Models a cashbook template: a code, description, bank account, active flag and a child list of
' template lines, read and written through stored procedures. Codes can be numbered automatically.
' When the type is set up for it, a default text stands in Code until the first save, when
' DoInsertUpdate draws the real number, and CanWriteProperty locks Code while IsAutomatic is on.
' Fetching reads a header result set and then a lines result set, and unless read-object mode is
' requested, reruns rules on the lines and the template. Saving merges the header, then updates
' the lines and writes an application log entry.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Cashbook.Transaction
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Security.Principal

Namespace Cashbook

  <Serializable()> _
  Public NotInheritable Class CashbookTemplate
    Inherits CalvefenBusinessBase(Of CashbookTemplate)
    Implements ICashbook, ILockableObject, IAutoNoOverride

#Region "Business Properties"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Code)
    ''' <summary>
    ''' Returns the cashbook description
    ''' </summary>
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
    ''' <summary>
    ''' Returns the bank account.
    ''' </summary>
    Private Shared ReadOnly _BankAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.BankAccount)
    Private Shared ReadOnly _LinesProperty As PropertyInfo(Of CashbookTemplateLineList) = RegisterProperty(Of CashbookTemplateLineList)(Function(p) p.Lines)
    Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.IsActive)
    ''' <summary>
    ''' Cached details of the bank account. The getter loads it on first read, and ValidBankAccount
    ''' reloads it every time that rule runs, so it follows changes to BankAccount.
    ''' </summary>
    Private Shared ReadOnly _BankAccountDetailsProperty As PropertyInfo(Of BankAccountDetailInfo) = RegisterProperty(Of BankAccountDetailInfo)(Function(p) p.BankAccountDetails)

    Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.IsAutomatic)

    Public Overrides ReadOnly Property Id() As Integer Implements Transaction.ICashbook.Id
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    <Required()> _
    <StringLength(25)> _
    Public Property Code() As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_CodeProperty, Value)
      End Set
    End Property

    Public Property Description() As String Implements Transaction.ICashbook.Description
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_DescriptionProperty, Value)
      End Set
    End Property

    Public Property BankAccount() As Integer Implements Transaction.ICashbook.BankAccount
      Get
        Return GetProperty(_BankAccountProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(_BankAccountProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' The field holds a CashbookTemplateLineList exposed through ICashbookLineList. Code that
    ''' needs list members casts it back, as DataPortal_Create and the fetch do.
    ''' </summary>
    Public ReadOnly Property Lines() As ICashbookLineList Implements ICashbook.Lines
      Get
        Return GetProperty(_LinesProperty)
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the cashbook template active status.
    ''' </summary>
    Public Property IsActive() As Boolean
      Get
        Return GetProperty(_IsActiveProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_IsActiveProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Gets the bank account detail info object
    ''' </summary>
    Public ReadOnly Property BankAccountDetails() As BankAccountDetailInfo Implements Transaction.ICashbook.BankAccountDetails
      Get
        If Not FieldManager.FieldExists(_BankAccountDetailsProperty) Then
          LoadProperty(_BankAccountDetailsProperty, BankAccountDetailInfo.GetObject(Me.BankAccount))
        End If
        Return GetProperty(_BankAccountDetailsProperty)
      End Get
    End Property

    ''' <summary>
    ''' Answered per type by TransactionAutoNumber, not stored on the instance; the fetch copies
    ''' this value into IsAutomatic.
    ''' </summary>
    Private ReadOnly Property UseAutomaticNumbering() As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
      Get
        Return TransactionAutoNumber.UseAutoGenerator(Me.GetType)
      End Get
    End Property

    Public Property IsAutomatic() As Boolean Implements IAutoNoOverride.IsAutomatic
      Get
        Return GetProperty(_IsAutomaticProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_IsAutomaticProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Code is read-only while IsAutomatic is True, and IsAutomatic itself is read-only when the
    ''' type does not use automatic numbering; otherwise the base class decides. For example, with
    ''' numbering enabled and IsAutomatic True, a user must untick IsAutomatic before typing a code.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      If propertyName.Equals("Code") AndAlso Me.IsAutomatic Then
        Return False
      ElseIf propertyName.Equals("IsAutomatic") AndAlso Not CType(Me, IAutoNoOverride).UseAutomaticNumbering Then
        Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#Region "Business Rules"

    ''' <summary>
    ''' Add validation rules
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ' Flags a Code already used by another row of [cb].[CashbookTemplate], matching on the Code
      ' column and excluding this template by CashbookTemplateId. Priority 5 runs it after rules
      ' added with the default priority.
      ValidationRules.AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed, _
                                                                     New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty,
                                                                                                     "[cb].[CashbookTemplate]",
                                                                                                     "Code",
                                                                                                     "CashbookTemplateId",
                                                                                                     Nothing), 5)

      ValidationRules.AddRule(Of CashbookTemplate)(AddressOf ValidBankAccount, _BankAccountProperty)

      ValidationRules.AddRule(Of CashbookTemplate)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)

    End Sub

    Private Shared Function IsAutomaticUpdated(ByVal target As CashbookTemplate, _
                                          ByVal e As Csla.Validation.RuleArgs) As Boolean


      ' Does its work only when RuleState is NoChange. In any other state the rule passes without
      ' touching Code.
      If target.RuleState <> Validation.ValidationRuleState.NoChange Then
        Return True
      End If

      ' Only new templates are adjusted; existing templates keep their saved code.
      If target.IsNew Then

        ' Ticking IsAutomatic puts the default text into Code. Unticking clears Code only when it
        ' still holds that default text, so a code the user typed is kept.
        If target.IsAutomatic Then

          target.LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)

        ElseIf target.Code.Equals(TransactionAutoNumber.GetDefaultText) Then

          target.LoadProperty(_CodeProperty, String.Empty)

        End If

        ' LoadProperty does not run rules, so the Code rules, such as the duplicate check, are run
        ' here explicitly against the new value.
        target.CheckRules(ValidationRuleState.PropertyHasChanged, _CodeProperty)

      End If

      ' Never reports a broken rule; its only effect is the change to Code.
      Return True

    End Function

    Private Shared Function ValidBankAccount(ByVal target As CashbookTemplate, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' Reloaded before the checks so that BankAccountDetails matches the current BankAccount,
      ' even when the account is 0.
      target.LoadProperty(_BankAccountDetailsProperty, BankAccountDetailInfo.GetObject(target.BankAccount))

      ' An account of 0 or below counts as none chosen and passes. With BankAccount 12 whose
      ' details are valid but inactive, the first check passes and the rule fails with "Bank
      ' Account is not active".
      If target.BankAccount > 0 Then

        If Not target.BankAccountDetails.IsValid Then

          e.Description = "Bank Account is not valid"

          Return False

        End If

        If Not target.BankAccountDetails.Active Then

          e.Description = "Bank Account is not active"

          Return False

        End If

      End If

      Return True

    End Function

#End Region

#Region "Factory Methods"

    Private Sub New()

    End Sub

    Public Overloads Shared Function GetObject(ByVal code As String) As CashbookTemplate

      ' Looks up the id for the code in one scalar query, then loads through the integer GetObject
      ' overload. When no row matches, the result has no value and DoesNotExistException is
      ' thrown.
      Dim id = Core.Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", "CashbookTemplateId", _
                                                                         "[cb].[CashbookTemplate]", "Code"), "@Code", code)

      If id.HasValue Then

        Return GetObject(id.Value)

      Else

        Throw New Core.Exception.DoesNotExistException(GetType(CashbookTemplate))

      End If

    End Function

    Protected Overrides Sub DataPortal_Create()

      ' The id comes from GetNextId before any save. DoInsertUpdate later replaces it with the
      ' value returned by the merge procedure.
      LoadProperty(_IdProperty, GetNextId())

      LoadProperty(_LinesProperty, CashbookTemplateLineList.NewList())

      LoadProperty(_IsActiveProperty, True)

      ' These are lines which inherit from TransactionLines, TransactionLines holds the logic to calculate the orginal currency value
      CType(Lines, CashbookTemplateLineList).ToList.ForEach(Sub(obj)
                                                              CType(obj, ICashbookLine).UpdateParentProperties()
                                                            End Sub)

      ' When the type uses automatic numbering, a new template starts with the default code text
      ' and IsAutomatic on. Otherwise both are left at their defaults.
      If CType(Me, IAutoNoOverride).UseAutomaticNumbering Then

        LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)
        LoadProperty(_IsAutomaticProperty, True)

      End If

      MyBase.DataPortal_Create()

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CashbookTemplate, Integer))

      ' Id-based fetches are routed through the ReadObjectViewCriteria overload, so both share one
      ' query path.
      DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As ReadObjectViewCriteria)

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = mgr.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cb].[getCashbookTemplate]"

          cmd.Parameters.AddWithValue("@CashbookTemplateId", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

            If dr.Read() Then

              LoadProperty(_IdProperty, dr.GetInteger("CashbookTemplateId"))
              LoadProperty(_CodeProperty, dr.GetString("Code"))
              LoadProperty(_DescriptionProperty, dr.GetString("Description"))
              LoadProperty(_BankAccountProperty, dr.GetInteger("BankAccountId"))
              LoadProperty(_IsActiveProperty, dr.GetBoolean("IsActive"))

              ' IsAutomatic is not read from the database. Every fetched template takes the type's
              ' current numbering setting, which also locks Code through CanWriteProperty when
              ' that setting is on.
              LoadProperty(_IsAutomaticProperty, CType(Me, IAutoNoOverride).UseAutomaticNumbering)

              _CreatedBy = dr.GetString("CreatedBy")
              _CreationDateTime = dr.GetDateTime("CreatedOn")
              _LastModifiedBy = dr.GetString("LastModifiedBy")
              _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

              ' The procedure returns the header first and the lines second. NextResult moves the
              ' reader to the lines before the list reads them.
              dr.NextResult()
              LoadProperty(_LinesProperty, CashbookTemplateLineList.GetList(dr))

              ' In read-object mode, rule checks and parent updates are skipped. Otherwise the
              ' lines are checked first, then each line updates the parent, and only then are the
              ' template's own rules checked.
              If Not criteria.ReadObjectMode Then

                CType(Lines, CashbookTemplateLineList).ToList.ForEach(Sub(obj)
                                                                        obj.CheckRules(ValidationRuleState.OnFetch)
                                                                      End Sub)

                CType(Lines, CashbookTemplateLineList).ToList.ForEach(Sub(obj)
                                                                        CType(obj, ICashbookLine).UpdateParentProperties()
                                                                      End Sub)

                CheckRules(ValidationRuleState.OnFetch)

              End If

            Else

              ' No header row means there is no template with that id.
              Throw New Core.Exception.DoesNotExistException(GetType(CashbookTemplate))

            End If

          End Using

        End Using

      End Using

    End Sub

#End Region

#Region "Save/ Delete"

    ''' <summary>
    ''' Insert and update share DoInsertUpdate inside a TransactionScope. The header merge, the
    ''' child updates and the log entry all run within that one scope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()

      DoInsertUpdate()

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()

      DoInsertUpdate()

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CashbookTemplate, Integer))

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' The delete is logged before the procedure runs; both happen inside the same transaction
        ' scope.
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

        Using cmd = mgr.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cb].[deleteCashbookTemplate]"

          cmd.Parameters.AddWithValue("@CashbookTemplateId", criteria.Value)

          cmd.ExecuteNonQuery()

        End Using

      End Using

    End Sub

    Private Sub DoInsertUpdate()

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = mgr.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cb].[mergeCashbookTemplate]"

          ' Id and LastModifiedOn are input-output parameters: the current values go in, and the
          ' values the procedure returns are read back after execution.
          Dim idParameter = cmd.Parameters.AddWithValue("@CashbookTemplateId", Me.Id)
          idParameter.Direction = ParameterDirection.InputOutput
          Dim lastModifiedOnParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now())
          lastModifiedOnParameter.Direction = ParameterDirection.InputOutput

          ' generate the code if on
          If Me.IsAutomatic AndAlso Me.IsNew Then
            ' The real number is drawn from TransactionAutoNumber only at the first save of an
            ' automatic template, replacing the default text set at creation. Saved templates keep
            ' their code.
            LoadProperty(_CodeProperty, TransactionAutoNumber.GetNext(Me.GetType))
          End If

          cmd.Parameters.AddWithValue("@Code", Me.Code)
          cmd.Parameters.AddWithValue("@Description", Me.Description)
          cmd.Parameters.AddWithValue("@BankAccountId", Me.BankAccount)
          cmd.Parameters.AddWithValue("@IsActive", Me.IsActive)
          cmd.Parameters.AddWithValue("@LastModifiedBy", CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

          cmd.ExecuteNonQuery()

          ' Reads back the merged id and timestamp. The modifier is set locally to the same user
          ' name that was sent.
          LoadProperty(_IdProperty, CInt(idParameter.Value))
          _LastModifiedDateTime = CDate(lastModifiedOnParameter.Value)
          _LastModifiedBy = CurrentPrincipal.UserName

          ' IsNew still holds during an insert here, so creation stamps are copied from the
          ' modification stamps only on the first save.
          If Me.IsNew Then
            _CreationDateTime = _LastModifiedDateTime
            _CreatedBy = _LastModifiedBy
          End If

          ' Children are updated only after the parent id has been loaded from the output
          ' parameter.
          FieldManager.UpdateChildren(Me)

          ' Logged as Add on a first save and as Update otherwise, chosen by the same IsNew test.
          ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, Enumerations.ApplicationLogAction.Add, Enumerations.ApplicationLogAction.Update))

        End Using

      End Using

    End Sub

#End Region

#Region "ILockableObject Implementation"

    ''' <summary>
    ''' The lock description is the template's own Description, and the lock id is its Id.
    ''' </summary>
    Private ReadOnly Property LockDescription() As String Implements ILockableObject.Description
      Get
        Return Me.Description
      End Get
    End Property

    Private ReadOnly Property LockId() As Integer Implements ILockableObject.Id
      Get
        Return Me.Id
      End Get
    End Property

#End Region

  End Class

End Namespace
