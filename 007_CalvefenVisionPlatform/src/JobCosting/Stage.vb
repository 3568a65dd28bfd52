Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Exception
Imports Csla

Namespace JobCosting

    ''' <summary>
    ''' Editable CSLA object for one job-costing stage, holding a code, a description, an active
    ''' flag and four general ledger control account ids. It loads by Id through DataPortal_Fetch,
    ''' or by code through GetObject(code), which first resolves the Id. Both inserts and updates go
    ''' through the same merge stored procedure. The ILockableObject members pass through to
    ''' Description and Id.
    ''' </summary>
    <Serializable()> _
    Public Class Stage
        Inherits CalvefenBusinessBase(Of Stage)
        Implements ILockableObject

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Each PropertyInfo backs one public property through GetProperty, SetProperty and
        ''' LoadProperty. The lambda gives the registered name, which CanWriteProperty and the rule
        ''' handlers compare against.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _SalesControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesControl)
        Private Shared ReadOnly _PurchasesControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchasesControl)
        Private Shared ReadOnly _ClosingWorkInProgressControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ClosingWorkInProgressControl)
        Private Shared ReadOnly _WorkInProgressControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.WorkInProgressControl)

        ''' <summary>
        ''' Has no setter, so the value comes only from LoadProperty: in DataPortal_Create, in the
        ''' fetch, and from the merge procedure's output after a save.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Besides these attributes, the duplicate check in AddBusinessRules rejects a code already
        ''' used by another row in the Stage table.
        ''' </summary>
        <Required(), StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Required, and limited to 50 characters.
        ''' </summary>
        <Required(), StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property


        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds a general ledger account id, where 0 means no account is chosen;
        ''' ValidateGeneralLedgerAccount rejects 0 only while posting by stage is on.
        ''' </summary>
        Public Property SalesControl() As Integer
            Get
                Return GetProperty(_SalesControlProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SalesControlProperty, value)
            End Set
        End Property

        Public Property PurchasesControl() As Integer
            Get
                Return GetProperty(_PurchasesControlProperty)
            End Get
            Set(value As Integer)
                SetProperty(_PurchasesControlProperty, value)
            End Set
        End Property

        Public Property ClosingWorkInProgressControl() As Integer
            Get
                Return GetProperty(_ClosingWorkInProgressControlProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ClosingWorkInProgressControlProperty, value)
            End Set
        End Property

        Public Property WorkInProgressControl() As Integer
            Get
                Return GetProperty(_WorkInProgressControlProperty)
            End Get
            Set(value As Integer)
                SetProperty(_WorkInProgressControlProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Makes the four control account properties read-only unless the PostByMethod flags
        ''' include Stage. HasFlag still matches when Stage is combined with other methods. For
        ''' example, with Stage not set, CanWriteProperty("SalesControl") returns False whatever the
        ''' base would allow. Every other property goes straight to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_SalesControlProperty.Name) OrElse propertyName.Equals(_PurchasesControlProperty.Name) OrElse propertyName.Equals(_ClosingWorkInProgressControlProperty.Name) OrElse propertyName.Equals(_WorkInProgressControlProperty.Name) Then
                If Not Defaults.JC.PostByMethod.HasFlag(JobPostByMethod.Stage) Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' The base rules are added first. The duplicate check compares Code against the Code
        ''' column of [jc].[Stage], keyed by StageId, and the trailing 5 is passed as the CSLA rule
        ''' priority.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)( _
                AddressOf NoDuplicatesAllowed, _
                New NoDuplicatesAllowedArgs(_CodeProperty, "[jc].[Stage]", _
                                            "Code", "StageId", Nothing), 5)

            ' One handler serves all four account properties; it finds which one it is checking
            ' from e.PropertyName.
            ValidationRules.AddRule(AddressOf ValidateGeneralLedgerAccount, _SalesControlProperty)
            ValidationRules.AddRule(AddressOf ValidateGeneralLedgerAccount, _PurchasesControlProperty)
            ValidationRules.AddRule(AddressOf ValidateGeneralLedgerAccount, _ClosingWorkInProgressControlProperty)
            ValidationRules.AddRule(AddressOf ValidateGeneralLedgerAccount, _WorkInProgressControlProperty)


            ' The sales, purchases and closing WIP accounts get the profit and loss check. The
            ' work in progress account gets the balance sheet check instead.
            ValidationRules.AddRule(AddressOf ValidateIsProfitAndLossAccountWarning, _SalesControlProperty)
            ValidationRules.AddRule(AddressOf ValidateIsProfitAndLossAccountWarning, _PurchasesControlProperty)
            ValidationRules.AddRule(AddressOf ValidateIsProfitAndLossAccountWarning, _ClosingWorkInProgressControlProperty)
            ValidationRules.AddRule(AddressOf ValidateIsBalanceSheetAccountWarning, _WorkInProgressControlProperty)
        End Sub

        ''' <summary>
        ''' Returns True, meaning no broken rule, when posting by stage is off. Otherwise it reads
        ''' the property by name through late-bound CallByName, so the same handler works for all
        ''' four properties. A value of 0 fails with "Account is required"; for example,
        ''' SalesControl = 0 while posting by stage is on gives that message. Any other id goes to
        ''' ValidGeneralLedgerAccount, which also requires the account to allow automatic postings.
        ''' </summary>
        Private Shared Function ValidateGeneralLedgerAccount(target As Stage, e As Csla.Validation.RuleArgs) As Boolean

            If Not target.Defaults.JC.PostByMethod.HasFlag(JobPostByMethod.Stage) Then Return True

            If (CInt(CallByName(target, e.PropertyName, CallType.Get)) = 0) Then
                e.Description = "Account is required"
                Return False
            End If

            Return ValidGeneralLedgerAccount(target, New ValidGeneralLedgerAccountArgs(e.PropertyName) With {.RequireAllowAutomaticPostings = True})
        End Function

        ''' <summary>
        ''' Uses the same Stage flag gate as the required check, so account-type warnings appear
        ''' only when posting by stage.
        ''' </summary>
        Private Shared Function ValidateIsProfitAndLossAccountWarning(target As Stage, e As Csla.Validation.RuleArgs) As Boolean

            If Not target.Defaults.JC.PostByMethod.HasFlag(JobPostByMethod.Stage) Then Return True

            Return ProfitAndLossAccountWarning(target, e)
        End Function

        ''' <summary>
        ''' Same gate, but checks the work in progress account against balance sheet rules.
        ''' </summary>
        Private Shared Function ValidateIsBalanceSheetAccountWarning(target As Stage, e As Csla.Validation.RuleArgs) As Boolean

            If Not target.Defaults.JC.PostByMethod.HasFlag(JobPostByMethod.Stage) Then Return True

            Return BalanceSheetAccountWarning(target, e)
        End Function

#End Region

#Region " Factory Methods "


        ''' <summary>
        ''' Being private, this constructor leaves the data portal and the factory methods as the
        ''' only way to create an instance.
        ''' </summary>
        Private Sub New()
            'Must be private constructor
        End Sub

        ''' <summary>
        ''' Looks up StageId for the given code with a parameterised scalar query, then loads the
        ''' full object through the inherited GetObject(Integer), which takes a second round trip.
        ''' If no row matches, the nullable result has no value and DoesNotExistException is thrown.
        ''' </summary>
        Public Shared Overloads Function GetObject(code As String) As Stage
            Dim id? As Integer = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & "                                                    WHERE {2} = @Code", _
                                                                    "StageId", _
                                                                    "[jc].[Stage]", _
                                                                    "Code"), "@Code", code)

            If id.HasValue Then
                Return GetObject(id.Value)
            Else
                Throw New DoesNotExistException(GetType(Stage))
            End If
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A new stage gets the next Id and starts active, with its four accounts seeded from the
        ''' company's job-costing stage defaults. The base create runs after these values are
        ''' loaded.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ActiveProperty, True)

            LoadProperty(_WorkInProgressControlProperty, Defaults.JC.StageDefaultBalanceSheetWIPAccount)
            LoadProperty(_ClosingWorkInProgressControlProperty, Defaults.JC.StageDefaultClosingWIPAccount)
            LoadProperty(_SalesControlProperty, Defaults.JC.StageDefaultSalesAccount)
            LoadProperty(_PurchasesControlProperty, Defaults.JC.StageDefaultPurchasesAccount)

            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads exactly one row by StageId and throws DoesNotExistException when none is found.
        ''' The audit fields are set directly rather than through registered properties.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of Stage, Integer))

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @JobStageId", _
                                                        "[jc].[Stage]", _
                                                        "StageId")
                    command.Parameters.AddWithValue("@JobStageId", criteria.Value)

                    ' All reads below go through this ExtendedSafeDataReader wrapper around the
                    ' raw reader.
                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        If dr.Read Then
                            With dr
                                LoadProperty(_IdProperty, .GetInteger("StageId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_SalesControlProperty, .GetInteger("SalesAccountId"))
                                LoadProperty(_PurchasesControlProperty, .GetInteger("PurchasesAccountId"))
                                LoadProperty(_ClosingWorkInProgressControlProperty, .GetInteger("ClosingWIPAccountId"))
                                LoadProperty(_WorkInProgressControlProperty, .GetInteger("BalanceSheetWIPAccountId"))

                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With
                        Else
                            Throw New DoesNotExistException(GetType(Stage))
                        End If
                    End Using
                End Using
            End Using

            ' Runs the account rules again once loading is done, so a stored stage whose accounts
            ' now fail the checks shows broken rules as soon as it is opened.
            CheckRules(ValidationRuleState.OnFetch, _SalesControlProperty)
            CheckRules(ValidationRuleState.OnFetch, _PurchasesControlProperty)
            CheckRules(ValidationRuleState.OnFetch, _ClosingWorkInProgressControlProperty)
            CheckRules(ValidationRuleState.OnFetch, _WorkInProgressControlProperty)

        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, because the merge procedure handles both; each
        ''' runs inside a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' The application log entry is written before the delete procedure runs, inside the same
        ''' transactional method.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of Stage, Integer))

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)

                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[jc].[deleteStage]"

                    command.Parameters.AddWithValue("@StageId", criteria.Value)

                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves through [jc].[mergeStage]. StageId and LastModifiedOn are input-output parameters,
        ''' so the Id and timestamp stored by the database are read back afterwards. IsNew is still
        ''' True here, because the data portal marks the object old only after DataPortal_Insert
        ''' returns, and that drives the creation fields and the log action.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                ' Only an existing record being switched to inactive is checked; a new record
                ' saved as inactive skips CanMakeRecordInactive.
                If Not IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(Stage), Id, True)
                End If

                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[jc].[mergeStage]"

                    ' For a new record this sends the Id from GetNextId, and the procedure's
                    ' returned value replaces it.
                    Dim stageIdParam = command.Parameters.AddWithValue("@StageId", Id)
                    stageIdParam.Direction = ParameterDirection.InputOutput

                    ' Now is sent as a starting value; the value read back after execution is the
                    ' one kept as _LastModifiedDateTime.
                    Dim lastModifiedDateParam = command.Parameters.AddWithValue("@LastModifiedOn", Now)
                    lastModifiedDateParam.Direction = ParameterDirection.InputOutput
                    With command.Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@IsActive", Active)
                        .AddWithValue("@SalesAccountId", SalesControl)
                        .AddWithValue("@PurchasesAccountId", PurchasesControl)
                        .AddWithValue("@ClosingWIPAccountId", ClosingWorkInProgressControl)
                        .AddWithValue("@BalanceSheetWIPAccountId", WorkInProgressControl)
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    End With

                    command.ExecuteNonQuery()

                    ' Reloads Id from the output parameter, so the object matches the row the
                    ' merge wrote.
                    LoadProperty(_IdProperty, CInt(stageIdParam.Value))
                    _LastModifiedDateTime = CDate(lastModifiedDateParam.Value)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' Logs Create or Update depending on IsNew, which still reflects the state
                    ' from before the save.
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Core.Enumerations.ApplicationLogAction.Create, Core.Enumerations.ApplicationLogAction.Update))

                End Using
            End Using
        End Sub

#End Region

#Region " ILockableObject Implementation "
        ''' <summary>
        ''' Private explicit implementations keep the ILockableObject members off the class's public
        ''' surface; they return the public Description and Id.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property
#End Region
    End Class

End Namespace
