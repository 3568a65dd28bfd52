' Holds a service group as an editable record: a unique code, a description, an active flag and
' four ledger account ids. Business rules make each account non-zero and valid for automatic
' postings, and add warnings when an account is not the expected profit-and-loss or balance sheet
' type. Create sets the next id and marks the group active. Fetch reads one row by id and then
' re-runs the account rules. Insert and update both go through one merge stored procedure inside a
' transaction scope, which returns the id and the modification time. Delete writes a log entry and
' then calls a delete procedure.
Imports Csla
Imports Csla.Core
Imports Csla.Rules
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Admin

Namespace Service
<Serializable>
Public Class ServiceGroup
    Inherits CalvefenBusinessBase(Of ServiceGroup)
    Implements ILockableObject

#Region " Business Methods "

#Region " Properties & Methods "

#Region " Properties "

    ''' <summary>
    ''' Has no setter, so it changes only through LoadProperty in create, in fetch and after the
    ''' merge procedure returns.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' The length limit matches the width passed to the merge procedure, and uniqueness is enforced
    ''' by the duplicate rule in AddBusinessRules.
    ''' </summary>
    <Required, StringLength(25)>
    Public Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <Required, StringLength(50)>
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SalesControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesControl)
    <Required()>
    Public Property SalesControl() As Integer
        Get
            Return GetProperty(_SalesControlProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SalesControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PurchasesControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchasesControl)
    <Required()>
    Public Property PurchasesControl() As Integer
        Get
            Return GetProperty(_PurchasesControlProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PurchasesControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _WorkInProgressControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.WorkInProgressControl)
    <Required()>
    Public Property WorkInProgressControl() As Integer
        Get
            Return GetProperty(_WorkInProgressControlProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_WorkInProgressControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ClosingWorkInProgressControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ClosingWorkInProgressControl)
    <Required()>
    Public Property ClosingWorkInProgressControl() As Integer
        Get
            Return GetProperty(_ClosingWorkInProgressControlProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ClosingWorkInProgressControlProperty, value)
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Adds nothing to the base check, so every property follows the base write rules.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ' Gives the duplicate check the table, the code column and the key column, so that codes
        ' are compared against the stored ServiceGroup rows.
        ValidationRules.AddRule(AddressOf Validation.CommonRules.NoDuplicatesAllowed,
                                New Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[sv].[ServiceGroup]", "Code", "ServiceGroupId"))

        '   if type is not none then must select
        '   account
        ValidationRules.AddRule(Of ServiceGroup)(AddressOf ValidateGeneralLedgerAccount, _SalesControlProperty)

        ' Each of the four account properties gets the same required-and-valid rule, because the
        ' rule reads its value by property name.
        ValidationRules.AddRule(Of ServiceGroup)(AddressOf ValidateGeneralLedgerAccount, _PurchasesControlProperty)

        ValidationRules.AddRule(Of ServiceGroup)(AddressOf ValidateGeneralLedgerAccount, _ClosingWorkInProgressControlProperty)

        ValidationRules.AddRule(Of ServiceGroup)(AddressOf ValidateGeneralLedgerAccount, _WorkInProgressControlProperty)

        '   Friendly warning messages
        '   P&l
        ValidationRules.AddRule(Of ServiceGroup)(AddressOf ValidateIsProfitAndLossAccountWarning, _SalesControlProperty)
        ValidationRules.AddRule(Of ServiceGroup)(AddressOf ValidateIsProfitAndLossAccountWarning, _PurchasesControlProperty)
        ' Sales, purchases and closing WIP accounts get the profit-and-loss warning, while
        ' WorkInProgressControl gets only the balance sheet warning below.
        ValidationRules.AddRule(Of ServiceGroup)(AddressOf ValidateIsProfitAndLossAccountWarning, _ClosingWorkInProgressControlProperty)

        '   Balance Sheet
        ValidationRules.AddRule(Of ServiceGroup)(AddressOf ValidateIsBalanceSheetAccountWarning, _WorkInProgressControlProperty)

    End Sub

    ''' <summary>
    ''' Reads the property named in the rule arguments by late binding, so one method serves all
    ''' four Integer account properties. A value of 0 means no account was chosen and fails with
    ''' "Account is required" before any lookup. For example, SalesControl = 0 fails at once, while
    ''' any non-zero id goes on to the shared ledger check, which also requires that the account
    ''' allows automatic postings.
    ''' </summary>
    Private Shared Function ValidateGeneralLedgerAccount(target As ServiceGroup, e As RuleArgs) As Boolean

        If System.Convert.ToInt32(CallByName(target, e.PropertyName, CallType.Get)) = 0 Then
            e.Description = "Account is required"
            Return False
        End If

        Return Validation.CommonRules.ValidGeneralLedgerAccount(target, New Validation.CommonRules.ValidGeneralLedgerAccountArgs(e.PropertyName) With {.RequireAllowAutomaticPostings = True})
    End Function

    ''' <summary>
    ''' Thin wrapper that adapts the shared warning rule to the typed rule signature used by
    ''' AddRule(Of ServiceGroup).
    ''' </summary>
    Private Shared Function ValidateIsProfitAndLossAccountWarning(target As ServiceGroup, e As RuleArgs) As Boolean
        Return Validation.CommonRules.ProfitAndLossAccountWarning(target, e)
    End Function

    Private Shared Function ValidateIsBalanceSheetAccountWarning(target As ServiceGroup, e As RuleArgs) As Boolean
        Return Validation.CommonRules.BalanceSheetAccountWarning(target, e)
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
        'Require Factory Methods'
    End Sub

    ''' <summary>
    ''' Finds the id with a parameterised scalar query on Code and then loads the group through the
    ''' id-based GetObject, so it takes two database round trips. When no row matches, it throws
    ''' DoesNotExistException rather than returning Nothing.
    ''' </summary>
    Public Overloads Shared Function GetObject(ByVal code As String) As ServiceGroup

        Dim id = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "ServiceGroupId", "[sv].[ServiceGroup]", "Code"), "@Code", code)
        If (id.HasValue) Then
            Return GetObject(id.Value)
        Else
            Throw New Core.Exception.DoesNotExistException(GetType(ServiceGroup))
        End If

    End Function

    Protected Overrides Sub DataPortal_Create()

        ' The id is set before the save, and DoInsertUpdate sends it to the merge procedure as an
        ' input-output parameter.
        LoadProperty(_IdProperty, GetNextId())
        ' New groups start active.
        LoadProperty(_ActiveProperty, True)

        MyBase.DataPortal_Create()

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceGroup, Integer))

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ServiceGroupId", "[sv].[ServiceGroup]", "ServiceGroupId")
                cmd.Parameters.AddWithValue("@ServiceGroupId", criteria.Value)
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())

                    ' A missing id is reported as DoesNotExistException rather than as an empty
                    ' object.
                    If Not edr.Read() Then
                        Throw New Core.Exception.DoesNotExistException(GetType(ServiceGroup))
                    End If

                    With edr
                        LoadProperty(_IdProperty, .GetInteger("ServiceGroupId"))
                        LoadProperty(_CodeProperty, .GetString("Code"))
                        LoadProperty(_DescriptionProperty, .GetString("Description"))
                        LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                        LoadProperty(_SalesControlProperty, .GetInteger("SalesAccountId"))
                        LoadProperty(_PurchasesControlProperty, .GetInteger("PurchasesAccountId"))
                        ' Column names differ from property names: ClosingWIPAccountId fills
                        ' ClosingWorkInProgressControl and BalanceSheetWIPAccountId fills
                        ' WorkInProgressControl, matching the parameters used in DoInsertUpdate.
                        LoadProperty(_ClosingWorkInProgressControlProperty, .GetInteger("ClosingWIPAccountId"))
                        LoadProperty(_WorkInProgressControlProperty, .GetInteger("BalanceSheetWIPAccountId"))

                        ' Audit values go straight into the base fields, not through registered
                        ' properties, so loading them does not run rules.
                        _CreatedBy = .GetString("CreatedBy")
                        _CreationDateTime = .GetDateTime("CreatedOn")
                        _LastModifiedBy = .GetString("LastModifiedBy")
                        _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                    End With

                End Using
            End Using
        End Using

        ' Re-checks only the four account rules, in the fetch state, so account errors and
        ' warnings appear on a record just loaded.
        CheckRules(ValidationRuleState.OnFetch, _SalesControlProperty)
        CheckRules(ValidationRuleState.OnFetch, _PurchasesControlProperty)
        CheckRules(ValidationRuleState.OnFetch, _ClosingWorkInProgressControlProperty)
        CheckRules(ValidationRuleState.OnFetch, _WorkInProgressControlProperty)

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
        ' Insert and update share one merge procedure, so both run the same checks and the same
        ' writes in a transaction scope.
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ServiceGroup, Integer))

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' The delete log entry is written before the procedure runs, inside the same
            ' transactional method.
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[deleteServiceGroup]"
                cmd.Parameters.AddWithValue("@ServiceGroupId", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    Private Sub DoInsertUpdate()

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' The inactive check runs only for saved records, so a new group saved as inactive
            ' skips it.
            If (Not IsNew) Then

                'If this is not a newly created item and item is being inactivated
                'we need to add validation as this wouldn't be trigger by business rule.
                If (Not Me.Active) Then
                    ' Runs before any command is built, so whatever this check does on failure
                    ' happens before the merge procedure is called.
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(ServiceGroup), Me.Id, True)
                End If
            End If

            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[mergeServiceGroup]"
                ' Sends the current id and reads back the id the procedure sets, which is then
                ' loaded into Id after the call.
                Dim pId = cmd.Parameters.AddWithValue("@ServiceGroupId", Id)
                pId.Direction = ParameterDirection.InputOutput
                ' Starts with the local time, which the procedure's output replaces and which then
                ' becomes _LastModifiedDateTime.
                Dim pLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                pLastModifiedOn.Direction = ParameterDirection.InputOutput

                With cmd.Parameters
                    .AddWithValue("@Code", Me.Code)
                    .AddWithValue("@Description", Me.Description)
                    .AddWithValue("@IsActive", Me.Active)
                    .AddWithValue("@SalesAccountId", Me.SalesControl)
                    .AddWithValue("@PurchasesAccountId", Me.PurchasesControl)
                    .AddWithValue("@ClosingWIPAccountId", Me.ClosingWorkInProgressControl)
                    .AddWithValue("@BalanceSheetWIPAccountId", Me.WorkInProgressControl)

                    .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)
                    .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                End With
                cmd.ExecuteNonQuery()

                ' The returned id and time replace the values held in memory, so the object
                ' matches the stored row.
                LoadProperty(_IdProperty, DirectCast(pId.Value, Integer))
                _LastModifiedDateTime = DirectCast(pLastModifiedOn.Value, DateTime)
                _LastModifiedBy = Security.Principal.CurrentPrincipal().UserName

                ' IsNew is never cleared in this method, so on an insert the creation audit fields
                ' copy the modification values just returned.
                If (IsNew) Then
                    _CreationDateTime = Me._LastModifiedDateTime
                    _CreatedBy = Me._LastModifiedBy
                End If

                ' Uses the same IsNew test to log the save as Add for a new group and as Edit for
                ' an existing one.
                ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))

            End Using
        End Using

    End Sub

#End Region

#End Region

#Region " ILockableObject Interface "

    ''' <summary>
    ''' Exposes Description and Id through the ILockableObject interface by returning the class's
    ''' own properties.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
        Get
            Return Me.Description
        End Get
    End Property
    Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
        Get
            Return Me.Id
        End Get
    End Property

#End Region

End Class
End Namespace
