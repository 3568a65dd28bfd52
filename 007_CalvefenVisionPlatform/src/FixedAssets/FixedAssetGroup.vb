' Provides a CSLA editable business object for a fixed asset group: a code, a description, an
' active flag and seven integer ledger account ids stored in the [fa].[FixedAssetGroup] table.
' Lookup by code first resolves the key with a scalar query and then calls GetObject with that id,
' while DataPortal_Fetch loads a whole row by key. Insert and update share DoInsertUpdate, which
' calls a merge stored procedure in a transaction scope and reads the key and modification time
' back from output parameters. Validation runs in three priority levels: duplicate and
' posting-account checks, then account-type warnings, then a database comparison that warns when a
' saved account is changed.
Imports System.Data.SqlClient
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception

Namespace FixedAssets

    ''' <summary>
    ''' The class is sealed and has only a private constructor, so instances come from the factory
    ''' and data portal methods. It is serializable so the object can cross the data portal.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class FixedAssetGroup
        Inherits CalvefenBusinessBase(Of FixedAssetGroup)
        Implements ILockableObject

#Region " Attributes "

        ''' <summary>
        ''' Each PropertyInfo registers a managed field with CSLA. Each of the seven ...Control
        ''' properties holds an account id read from and written to a column named ...AccountId, for
        ''' example AcquisitionControl maps to AcquisitionAccountId.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _AcquisitionControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AcquisitionControl)
        Private Shared ReadOnly _DisposalControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DisposalControl)
        Private Shared ReadOnly _DepreciationControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DepreciationControl)
        Private Shared ReadOnly _AccumulatedDepreciationControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccumulatedDepreciationControl)
        Private Shared ReadOnly _GainOnDisposalControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GainOnDisposalControl)
        Private Shared ReadOnly _LossOnDisposalControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LossOnDisposalControl)
        Private Shared ReadOnly _MaintenanceControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.MaintenanceControl)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Has no setter, so the key changes only through LoadProperty: in DataPortal_Create, in
        ''' DataPortal_Fetch, and after a save from the stored procedure's output parameter.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Limited to 25 characters. Uniqueness is not checked here but by the NoDuplicatesAllowed
        ''' rule registered in AddBusinessRules.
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

        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        <Required()>
        Public Property AcquisitionControl() As Integer
            Get
                Return GetProperty(_AcquisitionControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AcquisitionControlProperty, value)
            End Set
        End Property

        <Required()>
        Public Property DisposalControl() As Integer
            Get
                Return GetProperty(_DisposalControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DisposalControlProperty, value)
            End Set
        End Property

        <Required()>
        Public Property DepreciationControl() As Integer
            Get
                Return GetProperty(_DepreciationControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DepreciationControlProperty, value)
            End Set
        End Property

        <Required()>
        Public Property AccumulatedDepreciationControl() As Integer
            Get
                Return GetProperty(_AccumulatedDepreciationControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AccumulatedDepreciationControlProperty, value)
            End Set
        End Property

        <Required()>
        Public Property GainOnDisposalControl() As Integer
            Get
                Return GetProperty(_GainOnDisposalControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_GainOnDisposalControlProperty, value)
            End Set
        End Property

        <Required()>
        Public Property LossOnDisposalControl() As Integer
            Get
                Return GetProperty(_LossOnDisposalControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LossOnDisposalControlProperty, value)
            End Set
        End Property

        <Required()>
        Public Property MaintenanceControl() As Integer
            Get
                Return GetProperty(_MaintenanceControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_MaintenanceControlProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Implements ILockableObject privately, so the interface's Description and Id map onto the
        ''' public members without a second public name. Both simply return the public values.
        ''' </summary>
        Private ReadOnly Property Description1 As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property Id1 As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

#Region " Business Rules "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Registers rules at three priorities, and lower numbers run first. Under CSLA's default
        ''' short-circuiting, priority 1 and 2 rules for a property are skipped once one of its
        ''' priority 0 rules is broken. This means the database query in CheckOriginalAccount runs
        ''' only for an account that passed the cheaper checks.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With Me.ValidationRules
                ' Compares Code with the Code column of [fa].[FixedAssetGroup] and passes
                ' FixedAssetGroupId as the key column, at priority 0.
                .AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[fa].[FixedAssetGroup]", "Code", "FixedAssetGroupId", Nothing), 0)

                ' Each of the seven account properties must pass the automatic-posting account
                ' check at priority 0.
                .AddRule(AddressOf CommonRules.ValidGeneralLedgerAutomaticPostingAccount, _AcquisitionControlProperty, 0)
                .AddRule(AddressOf CommonRules.ValidGeneralLedgerAutomaticPostingAccount, _DisposalControlProperty, 0)
                .AddRule(AddressOf CommonRules.ValidGeneralLedgerAutomaticPostingAccount, _AccumulatedDepreciationControlProperty, 0)
                .AddRule(AddressOf CommonRules.ValidGeneralLedgerAutomaticPostingAccount, _DepreciationControlProperty, 0)
                .AddRule(AddressOf CommonRules.ValidGeneralLedgerAutomaticPostingAccount, _GainOnDisposalControlProperty, 0)
                .AddRule(AddressOf CommonRules.ValidGeneralLedgerAutomaticPostingAccount, _LossOnDisposalControlProperty, 0)
                .AddRule(AddressOf CommonRules.ValidGeneralLedgerAutomaticPostingAccount, _MaintenanceControlProperty, 0)
                ' Priority 1 account-type warnings. Acquisition, disposal and accumulated
                ' depreciation use the balance sheet warning, and depreciation, gain, loss and
                ' maintenance use the profit and loss warning.
                .AddRule(AddressOf CommonRules.BalanceSheetAccountWarning, _AcquisitionControlProperty, 1)
                .AddRule(AddressOf CommonRules.BalanceSheetAccountWarning, _DisposalControlProperty, 1)
                .AddRule(AddressOf CommonRules.BalanceSheetAccountWarning, _AccumulatedDepreciationControlProperty, 1)
                .AddRule(AddressOf CommonRules.ProfitAndLossAccountWarning, _DepreciationControlProperty, 1)
                .AddRule(AddressOf CommonRules.ProfitAndLossAccountWarning, _GainOnDisposalControlProperty, 1)
                .AddRule(AddressOf CommonRules.ProfitAndLossAccountWarning, _LossOnDisposalControlProperty, 1)
                .AddRule(AddressOf CommonRules.ProfitAndLossAccountWarning, _MaintenanceControlProperty, 1)
                ' Priority 2 runs the original-account comparison last, once for each of the seven
                ' account properties.
                .AddRule(Of FixedAssetGroup)(AddressOf CheckOriginalAccount, _AcquisitionControlProperty, 2)
                .AddRule(Of FixedAssetGroup)(AddressOf CheckOriginalAccount, _DisposalControlProperty, 2)
                .AddRule(Of FixedAssetGroup)(AddressOf CheckOriginalAccount, _AccumulatedDepreciationControlProperty, 2)
                .AddRule(Of FixedAssetGroup)(AddressOf CheckOriginalAccount, _DepreciationControlProperty, 2)
                .AddRule(Of FixedAssetGroup)(AddressOf CheckOriginalAccount, _GainOnDisposalControlProperty, 2)
                .AddRule(Of FixedAssetGroup)(AddressOf CheckOriginalAccount, _LossOnDisposalControlProperty, 2)
                .AddRule(Of FixedAssetGroup)(AddressOf CheckOriginalAccount, _MaintenanceControlProperty, 2)
            End With
        End Sub

        ''' <summary>
        ''' Warns when an existing group's account differs from the value stored in the database. It
        ''' always returns True, so it can never block a save: a difference only downgrades the
        ''' result to a Warning with a message. For example, a stored DisposalAccountId of 1200
        ''' edited to 1250 gives the warning, while editing it back to 1200 removes the warning on
        ''' the next check because the values match again.
        ''' </summary>
        Private Shared Function CheckOriginalAccount(target As FixedAssetGroup, e As Csla.Validation.RuleArgs) As Boolean
            ' The database comparison runs only when RuleState is PropertyHasChanged and the
            ' group already exists. In every other case the rule passes without a query.
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged OrElse target.IsNew Then
                Return True
            End If

            Dim targetId As Integer
            Dim fieldname As String
            ' Maps the property being validated to its table column and its current value. A
            ' property outside the seven accounts falls to Case Else and passes without a query.
            Select Case e.PropertyName
                Case _AcquisitionControlProperty.Name
                    fieldname = "AcquisitionAccountId"
                    targetId = target.AcquisitionControl

                Case _DisposalControlProperty.Name
                    fieldname = "DisposalAccountId"
                    targetId = target.DisposalControl

                Case _AccumulatedDepreciationControlProperty.Name
                    fieldname = "AccumulatedDepreciationAccountId"
                    targetId = target.AccumulatedDepreciationControl

                Case _DepreciationControlProperty.Name
                    fieldname = "DepreciationAccountId"
                    targetId = target.DepreciationControl

                Case _GainOnDisposalControlProperty.Name
                    fieldname = "GainOnDisposalAccountId"
                    targetId = target.GainOnDisposalControl

                Case _LossOnDisposalControlProperty.Name
                    fieldname = "LossOnDisposalAccountId"
                    targetId = target.LossOnDisposalControl

                Case _MaintenanceControlProperty.Name
                    fieldname = "MaintenanceAccountId"
                    targetId = target.MaintenanceControl

                Case Else
                    Return True
            End Select

            ' The column name comes only from the fixed literals chosen above, and the group key
            ' is sent as a parameter. The query reads the persisted value for this row, not
            ' anything held in memory.
            Dim originalId = ScalarCommand.Execute(Of Integer)(
                                  String.Format("SELECT {0} FROM {1} WHERE {2} = @GroupId",
                                                fieldname, "[fa].[FixedAssetGroup]", "FixedAssetGroupId"),
                                  "@GroupId", target.Id)

            If originalId <> targetId Then
                ' Setting Severity to Warning is what makes a True return still show a message
                ' without marking the object invalid.
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "This account has been changed.  Adjustment postings may be required"
            End If

            Return True
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so callers must use the factory and data portal, which set up the object's
        ''' state.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Resolves a code to its key and then loads by that key, costing two database round trips.
        ''' The scalar is read as Integer? so that an unknown code returns Nothing and becomes a
        ''' DoesNotExistException instead of a zero key.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal code As String) As FixedAssetGroup
            Dim dataId = ScalarCommand.Execute(Of Integer?)(
                                             String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                    "FixedAssetGroupId", "[fa].[FixedAssetGroup]", "Code"), "@Code", code)

            If dataId IsNot Nothing Then
                Return GetObject(dataId.Value)
            Else
                Throw New DoesNotExistException(GetType(FixedAssetGroup))
            End If

        End Function

        ''' <summary>
        ''' A new group gets the key returned by GetNextId and starts active. LoadProperty sets
        ''' these values without the authorization and rule processing that SetProperty triggers,
        ''' and the base create then runs.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)

            MyBase.DataPortal_Create()
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads one group by key from [fa].[FixedAssetGroup]. If no row matches, it throws
        ''' DoesNotExistException instead of returning an empty object.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAssetGroup, Integer))

            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = context.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @FixedAssetGroupId", "[fa].[FixedAssetGroup]", "FixedAssetGroupId")
                    command.Parameters.AddWithValue("@FixedAssetGroupId", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        With dr

                            If Not .Read Then
                                Throw New DoesNotExistException(GetType(FixedAssetGroup))
                            End If

                            ' Columns are read by name, so the order of columns in SELECT * does
                            ' not matter. The ...AccountId columns load into the matching
                            ' ...Control properties.
                            LoadProperty(_IdProperty, .GetInteger("FixedAssetGroupId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_AcquisitionControlProperty, .GetInteger("AcquisitionAccountId"))
                            LoadProperty(_DisposalControlProperty, .GetInteger("DisposalAccountId"))
                            LoadProperty(_AccumulatedDepreciationControlProperty, .GetInteger("AccumulatedDepreciationAccountId"))
                            LoadProperty(_DepreciationControlProperty, .GetInteger("DepreciationAccountId"))
                            LoadProperty(_GainOnDisposalControlProperty, .GetInteger("GainOnDisposalAccountId"))
                            LoadProperty(_LossOnDisposalControlProperty, .GetInteger("LossOnDisposalAccountId"))
                            LoadProperty(_MaintenanceControlProperty, .GetInteger("MaintenanceAccountId"))

                            ' The audit values go into plain fields rather than managed
                            ' properties, so loading them does not affect rules or dirty tracking.
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                        End With
                    End Using
                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Insert and update both run the same merge procedure, which receives the current key.
        ''' Each runs inside a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Writes the application log entry for the key before the delete procedure runs, all
        ''' within a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of FixedAssetGroup, Integer))
            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using command = context.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[fa].[deleteFixedAssetGroup]"
                    With command
                        .Parameters.AddWithValue("@FixedAssetGroupId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Sends every property to [fa].[mergeFixedAssetGroup] and then copies the stored key,
        ''' modification time and user back into the object. It also sets the creation audit fields
        ''' when the object is new.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Only an existing group being saved as inactive is passed to
                ' InactiveDeleteRule.CanMakeRecordInactive with its key. New groups and active
                ' groups skip this call.
                If Not Me.IsNew AndAlso Not Me.Active Then
                    Dim blnRes As Boolean = InactiveDeleteRule.CanMakeRecordInactive(GetType(FixedAssetGroup), Me.Id, True)
                End If

                Using command = context.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[fa].[mergeFixedAssetGroup]"
                    With command
                        ' The key and @LastModifiedOn are InputOutput parameters. The procedure
                        ' receives the current key and the local time and returns the key and time
                        ' it actually stored, which are read back after execution.
                        Dim pId = .Parameters.AddWithValue("@FixedAssetGroupId", Id)
                        pId.Direction = ParameterDirection.InputOutput
                        Dim prLastChanged = .Parameters.AddWithValue("@LastModifiedOn", Now)
                        prLastChanged.Direction = ParameterDirection.InputOutput
                        With .Parameters
                            .AddWithValue("@Code", Code)
                            .AddWithValue("@Description", Description)
                            .AddWithValue("@IsActive", Active)
                            .AddWithValue("@AcquisitionAccountId", AcquisitionControl)
                            .AddWithValue("@DisposalAccountId", DisposalControl)
                            .AddWithValue("@AccumulatedDepreciationAccountId", AccumulatedDepreciationControl)
                            .AddWithValue("@DepreciationAccountId", DepreciationControl)
                            .AddWithValue("@GainOnDisposalAccountId", GainOnDisposalControl)
                            .AddWithValue("@LossOnDisposalAccountId", LossOnDisposalControl)
                            .AddWithValue("@MaintenanceAccountId", MaintenanceControl)
                            ' The same principal user name is sent to the procedure and later
                            ' copied into _LastModifiedBy, so the object's audit user matches the
                            ' one passed in.
                            .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        End With
                        .ExecuteNonQuery()
                        ' Replaces the key with the procedure's output, so a new group keeps
                        ' whatever key the procedure assigned or kept.
                        LoadProperty(_IdProperty, DirectCast(pId.Value, Integer))
                        _LastModifiedDateTime = DirectCast(prLastChanged.Value, DateTime)
                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        ' IsNew is still true here for a new group because nothing in this method
                        ' marks it old. The creation audit fields are then copied from the values
                        ' just returned.
                        If Me.IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If
                    End With
                    ' The log action is Create for a new group and Update otherwise, again chosen
                    ' by IsNew before the object is marked old.
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                End Using

            End Using
        End Sub

#End Region

    End Class

End Namespace
