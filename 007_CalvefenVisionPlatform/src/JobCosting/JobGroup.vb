' JobGroup is the editable business object for a job group: a code, a description, an active flag
' and four general ledger control account ids. A new object takes its account values from the job
' costing defaults, and an existing one is loaded by id or by code. Insert and update both save
' through one merge procedure, delete uses a procedure, and each of create, change and delete
' writes an application log entry. The JobGroup flag in Defaults.JC.PostByMethod controls the four
' account properties: without it they are read-only and their rules pass. Fetch re-runs those
' rules so stored accounts that no longer pass are flagged at once.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting

    ''' <summary>
    ''' Serializable so the object can travel through the CSLA data portal; the ILockableObject
    ''' members are implemented privately at the end of the class.
    ''' </summary>
    <Serializable()>
    Public Class JobGroup
        Inherits CalvefenBusinessBase(Of JobGroup)
        Implements ILockableObject


#Region " Business Properties & Methods "

#Region " Properties"

        ''' <summary>
        ''' Id has no setter; it changes only through LoadProperty in create, fetch and save, where
        ''' the merge procedure's returned id replaces it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Code must be present and at most 25 characters; uniqueness against the stored table is a
        ''' separate rule registered in AddBusinessRules.
        ''' </summary>
        <Required()>
        <StringLength(25)>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Description must be present and at most 50 characters.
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

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Each control property holds a general ledger account id, and 0 means no account chosen,
        ''' which ValidateGeneralLedgerAccount reports as missing when job group posting is on.
        ''' </summary>
        Private Shared ReadOnly _SalesControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesControl)
        Public Property SalesControl() As Integer
            Get
                Return GetProperty(_SalesControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesControlProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only the four control account properties get the extra check: if PostByMethod lacks the
        ''' JobGroup flag they are not writable, for example CanWriteProperty("SalesControl")
        ''' returns False. Every other property, and these four when the flag is set, fall through
        ''' to the base class, so its authorization still applies.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_SalesControlProperty.Name) OrElse
                propertyName.Equals(_PurchasesControlProperty.Name) OrElse
                propertyName.Equals(_ClosingWorkInProgressControlProperty.Name) OrElse
                propertyName.Equals(_WorkInProgressControlProperty.Name) Then

                ' HasFlag tests one bit, so PostByMethod may combine JobGroup with other posting
                ' methods and the accounts stay editable.
                If Not Defaults.JC.PostByMethod.HasFlag(Core.Enumerations.JobPostByMethod.JobGroup) Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Private Shared ReadOnly _PurchasesControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchasesControl)
        Public Property PurchasesControl() As Integer
            Get
                Return GetProperty(_PurchasesControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PurchasesControlProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _ClosingWorkInProgressControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ClosingWorkInProgressControl)
        Public Property ClosingWorkInProgressControl() As Integer
            Get
                Return GetProperty(_ClosingWorkInProgressControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ClosingWorkInProgressControlProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _WorkInProgressControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.WorkInProgressControl)
        Public Property WorkInProgressControl() As Integer
            Get
                Return GetProperty(_WorkInProgressControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_WorkInProgressControlProperty, value)
            End Set
        End Property

#End Region


#End Region

#Region "Authorization"


#End Region

#Region "Validation Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Code must not already exist in the Code column of [jc].[JobGroup]; JobGroupId is
            ' passed as the key column for that check.
            ValidationRules.AddRule(
                                     AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[jc].[JobGroup]", "Code", "JobGroupId"))

            ' All four account properties share one required-and-valid rule, which reads the
            ' property named in the rule arguments, so the same method serves each of them.
            ValidationRules.AddRule(Of JobGroup)(AddressOf ValidateGeneralLedgerAccount, _SalesControlProperty)
            ValidationRules.AddRule(Of JobGroup)(AddressOf ValidateGeneralLedgerAccount, _PurchasesControlProperty)
            ValidationRules.AddRule(Of JobGroup)(AddressOf ValidateGeneralLedgerAccount, _ClosingWorkInProgressControlProperty)
            ValidationRules.AddRule(Of JobGroup)(AddressOf ValidateGeneralLedgerAccount, _WorkInProgressControlProperty)
            ' Sales, purchases and closing WIP accounts get the profit and loss warning, while the
            ' work in progress account alone gets the balance sheet warning.
            ValidationRules.AddRule(Of JobGroup)(AddressOf ValidateIsProfitAndLossAccountWarning, _SalesControlProperty)
            ValidationRules.AddRule(Of JobGroup)(AddressOf ValidateIsProfitAndLossAccountWarning, _PurchasesControlProperty)
            ValidationRules.AddRule(Of JobGroup)(AddressOf ValidateIsProfitAndLossAccountWarning, _ClosingWorkInProgressControlProperty)
            ValidationRules.AddRule(Of JobGroup)(AddressOf ValidateIsBalanceSheetAccountWarning, _WorkInProgressControlProperty)
        End Sub

        ''' <summary>
        ''' A True result means the rule passes. When posting is not by job group it passes without
        ''' looking at the value. Otherwise the property named in e is read by late binding. A value
        ''' of 0 fails with "Account is required", and any other id goes to
        ''' ValidGeneralLedgerAccount, which here also demands that the account allow automatic
        ''' postings. Example: with the flag set and PurchasesControl = 0, the result is False with
        ''' that description.
        ''' </summary>
        Private Shared Function ValidateGeneralLedgerAccount(target As JobGroup, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.Defaults.JC.PostByMethod.HasFlag(Core.Enumerations.JobPostByMethod.JobGroup) Then
                Return True
            End If

            ' CallByName returns Object, so Convert.ToInt32 turns it into the account id to
            ' compare with 0.
            If Convert.ToInt32(CallByName(target, e.PropertyName, CallType.Get)) = 0 Then
                e.Description = "Account is required"
                Return False
            End If

            Dim propertyName = e.PropertyName

            Return CommonRules.ValidGeneralLedgerAccount(target,
                                                         New CommonRules.ValidGeneralLedgerAccountArgs(propertyName) With {
                                                             .RequireAllowAutomaticPostings = True
                                                         })
        End Function

        ''' <summary>
        ''' Same posting-method gate as the required rule; when the flag is set the result comes
        ''' entirely from CommonRules.ProfitAndLossAccountWarning.
        ''' </summary>
        Private Shared Function ValidateIsProfitAndLossAccountWarning(target As JobGroup, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.Defaults.JC.PostByMethod.HasFlag(Core.Enumerations.JobPostByMethod.JobGroup) Then
                Return True
            End If
            Return CommonRules.ProfitAndLossAccountWarning(target, e)
        End Function

        ''' <summary>
        ''' Applied only to WorkInProgressControl, and skipped like the others when posting is not
        ''' by job group.
        ''' </summary>
        Private Shared Function ValidateIsBalanceSheetAccountWarning(target As JobGroup, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.Defaults.JC.PostByMethod.HasFlag(Core.Enumerations.JobPostByMethod.JobGroup) Then
                Return True
            End If
            Return CommonRules.BalanceSheetAccountWarning(target, e)
        End Function

#End Region

#Region "Factory Methods"

        Private Sub New()
            ' Make default constructor unavailable 
        End Sub

        Public Shared Function GetObject(code As String) As JobGroup
            'Look up Id based on code.

            Dim Id = Platform.Core.Data.ScalarCommand.Execute(Of Integer?)(
            String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
            "JobGroupId",
            "[jc].[JobGroup]",
            "Code"),
            "@Code", code)

            If Id.HasValue Then
                Return GetObject(Id.Value)
            Else
                Throw New Exception.DoesNotExistException(GetType(JobGroup))
            End If
        End Function


#End Region

#Region "Data Access"

#Region " Create"

        ''' <summary>
        ''' LoadProperty sets values without running per-property rules. Id comes from GetNextId, a
        ''' new group starts active, and its four accounts start from the job costing group
        ''' defaults. The base create runs only after these values are in place.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_WorkInProgressControlProperty, Defaults.JC.GroupDefaultBalanceSheetWIPAccount)
            LoadProperty(_ClosingWorkInProgressControlProperty, Defaults.JC.GroupDefaultClosingWIPAccount)
            LoadProperty(_SalesControlProperty, Defaults.JC.GroupDefaultSalesAccount)
            LoadProperty(_PurchasesControlProperty, Defaults.JC.GroupDefaultPurchasesAccount)
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Fetch "

        ''' <summary>
        ''' Loads exactly one row by JobGroupId; when the reader has no row, DoesNotExistException
        ''' is thrown instead of returning an empty object.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobGroup, Integer))

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand
                    With cmd

                        .CommandType = CommandType.Text
                        .CommandText = _
                            String.Format("SELECT * FROM {0} WHERE {1} = @JobGroupId", "[jc].[JobGroup]", "JobGroupId")
                        .Parameters.AddWithValue("@JobGroupId", criteria.Value)

                        Using dr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)

                            If dr.Read Then
                                With dr
                                    ' Column names differ from property names: IsActive feeds
                                    ' Active, SalesAccountId and PurchasesAccountId feed the sales
                                    ' and purchases controls, and ClosingWIPAccountId and
                                    ' BalanceSheetWIPAccountId feed the two WIP controls.
                                    LoadProperty(_IdProperty, .GetInteger("JobGroupId"))
                                    LoadProperty(_CodeProperty, .GetString("Code"))
                                    LoadProperty(_DescriptionProperty, .GetString("Description"))
                                    LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                    LoadProperty(_SalesControlProperty, .GetInteger("SalesAccountId"))
                                    LoadProperty(_PurchasesControlProperty, .GetInteger("PurchasesAccountId"))
                                    LoadProperty(_ClosingWorkInProgressControlProperty, .GetInteger("ClosingWIPAccountId"))
                                    LoadProperty(_WorkInProgressControlProperty, .GetInteger("BalanceSheetWIPAccountId"))
                                    ' The audit values are plain fields, not registered
                                    ' properties, so they are assigned directly.
                                    _createdBy = .GetString("CreatedBy")
                                    _creationDateTime = .GetDateTime("CreatedOn")
                                    _lastModifiedBy = .GetString("LastModifiedBy")
                                    _lastModifiedDateTime = .GetDateTime("LastModifiedOn")
                                End With
                            Else
                                Throw New Exception.DoesNotExistException(GetType(JobGroup))
                            End If
                        End Using

                    End With
                End Using
            End Using
            ' LoadProperty skipped the rules, so the four account rules are run here with the
            ' OnFetch state, letting a stored account that now fails show as broken right after
            ' loading.
            CheckRules(ValidationRuleState.OnFetch, _SalesControlProperty)
            CheckRules(ValidationRuleState.OnFetch, _PurchasesControlProperty)
            CheckRules(ValidationRuleState.OnFetch, _ClosingWorkInProgressControlProperty)
            CheckRules(ValidationRuleState.OnFetch, _WorkInProgressControlProperty)

        End Sub

#End Region

#Region "Insert"

        ''' <summary>
        ''' Insert and update both run inside a TransactionScope and share DoInsertUpdate, because
        ''' the merge procedure handles both cases.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

#End Region

#Region "Update"

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub


#End Region

#Region "Delete"

        ''' <summary>
        ''' The Delete log entry is written before [jc].[deleteJobGroup] runs, both inside the
        ''' transaction scope and while the connection manager is open.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of JobGroup, Integer))

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)

                Using cmd = cm.Connection.CreateCommand()
                    With cmd

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[jc].[deleteJobGroup]"
                        .Parameters.AddWithValue("@JobGroupId", criteria.Value)
                        .ExecuteNonQuery()

                    End With
                End Using

            End Using

        End Sub


#End Region

#Region "Do Insert / Update "
        ''' <summary>
        ''' IsNew still describes the state before saving here, because the data portal marks the
        ''' object old only after the insert method returns. That is why it can pick the creation
        ''' audit values and the log action.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Only an existing record being saved as inactive goes through
                ' CanMakeRecordInactive before the merge, and a new inactive record skips that
                ' check.
                If Not Me.IsNew AndAlso Not Me.Active Then
                    Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(JobGroup), Me.Id, True)
                End If

                Using cmd = cm.Connection.CreateCommand()
                    With cmd

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[jc].[mergeJobGroup]"

                        ' InputOutput lets the procedure return the stored id, which is read back
                        ' after execution and replaces the id from create.
                        Dim paramId = .Parameters.AddWithValue("@JobGroupId", Me.Id)
                        paramId.Direction = ParameterDirection.InputOutput

                        ' The local current time is sent, and the value the procedure returns in
                        ' this parameter becomes the last-modified time.
                        Dim paramModifiedDate = .Parameters.AddWithValue("@LastModifiedOn", Now())
                        paramModifiedDate.Direction = ParameterDirection.InputOutput

                        With .Parameters

                            .AddWithValue("@Code", Me.Code)
                            .AddWithValue("@Description", Me.Description)
                            .AddWithValue("@IsActive", Me.Active)
                            .AddWithValue("@SalesAccountId", Me.SalesControl)
                            .AddWithValue("@PurchasesAccountId", Me.PurchasesControl)
                            .AddWithValue("@ClosingWIPAccountId", Me.ClosingWorkInProgressControl)
                            .AddWithValue("@BalanceSheetWIPAccountId", Me.WorkInProgressControl)

                            .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "Vision453609U")

                        End With

                        .ExecuteNonQuery()

                        ' These reads happen after ExecuteNonQuery, when the output parameters
                        ' hold the procedure's values.
                        LoadProperty(_IdProperty, DirectCast(paramId.Value, Integer))
                        _lastModifiedDateTime = DirectCast(paramModifiedDate.Value, Date)
                        _lastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                        ' On first save the creation audit fields copy the last-modified values,
                        ' so both pairs match.
                        If IsNew Then
                            _creationDateTime = _lastModifiedDateTime
                            _createdBy = _lastModifiedBy
                        End If

                        ' The entry uses the id returned by the merge and logs Create for a new
                        ' record and Change otherwise.
                        Admin.ApplicationLog.WriteEntry(Id,
                                                        Me.GetType(),
                                                        If(IsNew, Core.Enumerations.ApplicationLogAction.Create, Core.Enumerations.ApplicationLogAction.Change))
                    End With
                End Using
            End Using

        End Sub

#End Region

#End Region


        ''' <summary>
        ''' These private explicit implementations expose Description and Id only through
        ''' ILockableObject, reusing the public properties.
        ''' </summary>
        Private ReadOnly Property ILockableObjectDescription As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property
        Private ReadOnly Property ILockableObjectId As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property
    End Class

End Namespace
