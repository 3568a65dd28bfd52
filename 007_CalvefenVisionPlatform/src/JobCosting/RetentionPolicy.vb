' Defines an editable job-costing retention policy: a unique code, a description, an active flag,
' a retention rate, and a ceiling whose meaning depends on the ceiling type. Properties are
' registered with Csla and go through GetProperty and SetProperty, while the validation rules tie
' the ceiling to its type, keep codes unique, and warn when turning off the variable ceiling would
' affect stored jobs or job templates. Instances come only from the factory and data portal
' methods. Create sets the defaults, fetch loads one row and rechecks the rules, and insert and
' update share one merge procedure inside a transaction scope.
Imports Csla
Imports Csla.Data
Imports Csla.Validation

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Client
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Authorisation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting

    ''' <summary>
    '''     This class represents a <see cref="JobCosting.RetentionPolicy" /> and all of the
    '''     <see cref="JobCosting.RetentionPolicy" /> details.
    ''' </summary>
    <Serializable()>
    Public Class RetentionPolicy

        Inherits CalvefenBusinessBase(Of RetentionPolicy)
        Implements ILockableObject

#Region " Properties & FieldData "

        ''' <summary>
        ''' Id has no setter. Create, fetch and the merge procedure's output parameter are the only
        ''' places that load it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return Me.GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Code)
        <StringLength(25)>
        <Required()>
        Public Property Code As String
            Get
                Return Me.GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                Me.SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Description)
        <StringLength(50)>
        <Required()>
        Public Property Description As String
            Get
                Return Me.GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                Me.SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active As Boolean
            Get
                Return Me.GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                Me.SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CeilingTypeProperty As PropertyInfo(Of CeilingType) = _
            RegisterProperty(Of CeilingType)(Function(c) c.CeilingType)
        Public Property CeilingType As CeilingType
            Get
                Return Me.GetProperty(_CeilingTypeProperty)
            End Get
            Set(value As CeilingType)
                Me.SetProperty(_CeilingTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The last fetched or saved ceiling. ValidateIsVariableCeiling sends this value to the
        ''' database, not the edited Ceiling, so jobs are compared against what is actually stored.
        ''' </summary>
        Private Shared ReadOnly _OriginalCeilingProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.OriginalCeiling)
        ''' <summary>
        ''' This property is read-only and private, and is set only by the fetch and the save.
        ''' </summary>
        Private ReadOnly Property OriginalCeiling As Decimal
            Get
                Return Me.GetProperty(_OriginalCeilingProperty)
            End Get
        End Property

        ''' <summary>
        ''' How Ceiling is read depends on CeilingType. It is a 0 to 100 percentage for Percentage,
        ''' a non-negative amount for Value, and forced to 0 for None.
        ''' </summary>
        Private Shared ReadOnly _CeilingProperty As PropertyInfo(Of Decimal) =
            RegisterProperty(Of Decimal)(Function(c) c.Ceiling)
        <PositiveRange>
        Public Property Ceiling As Decimal
            Get
                Return Me.GetProperty(_CeilingProperty)
            End Get
            Set(value As Decimal)
                Me.SetProperty(_CeilingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The field name has no Property suffix, but this is the registered property info that the
        ''' rules, fetch and LoadProperty use.
        ''' </summary>
        Private Shared ReadOnly _IsVariableCeiling As PropertyInfo(Of Boolean) =
            RegisterProperty(Of Boolean)(Function(c) c.IsVariableCeiling)
        Public Property IsVariableCeiling As Boolean
            Get
                Return Me.GetProperty(_IsVariableCeiling)
            End Get
            Set(value As Boolean)
                Me.SetProperty(_IsVariableCeiling, value)
            End Set
        End Property

        Private Shared ReadOnly _RetentionRateProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.RetentionRate)
        <Range(0, 100)>
        Public Property RetentionRate As Decimal
            Get
                Return Me.GetProperty(_RetentionRateProperty)
            End Get
            Set(value As Decimal)
                Me.SetProperty(_RetentionRateProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules & Authorisation Rules "

        ''' <summary>
        ''' Refuses writes to Ceiling while CeilingType is None, so a policy without a ceiling
        ''' cannot be given one through the setter. Other properties fall through to the base
        ''' authorisation check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_CeilingProperty.Name) AndAlso
                Me.CeilingType = Enumerations.CeilingType.None Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' All four rules are registered at the same priority, 5. The duplicate check rejects a
        ''' Code already used by another row of the retention policy table, matched on Code and
        ''' excluding this RetentionPolicyId.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf Validation.CommonRules.NoDuplicatesAllowed,
                                    New Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty,
                                                                             "[jc].[RetentionPolicy]",
                                                                             "Code",
                                                                             "RetentionPolicyId",
                                                                             Nothing), 5)

            ValidationRules.AddRule(Of RetentionPolicy)(AddressOf ValidateCeiling, _CeilingProperty, 5)

            ValidationRules.AddRule(Of RetentionPolicy)(AddressOf CeilingTypePercentageInfo,
                                                        _CeilingTypeProperty, 5)

            ValidationRules.AddRule(Of RetentionPolicy)(AddressOf ValidateIsVariableCeiling, _IsVariableCeiling, 5)


            ' Changing CeilingType reruns the Ceiling rules. This lets ValidateCeiling zero the
            ' ceiling or re-test its range against the new type.
            ValidationRules.AddDependentProperty(_CeilingTypeProperty, _CeilingProperty)

        End Sub

        ''' <summary>
        ''' Checks Ceiling against the current CeilingType. For example, a Ceiling of 150 fails
        ''' under Percentage but passes under Value, and -5 fails under both.
        ''' </summary>
        Private Shared Function ValidateCeiling(target As RetentionPolicy, e As RuleArgs) As Boolean
            Select Case target.CeilingType
                Case Enumerations.CeilingType.None
                    ' BypassPropertyChecks is needed because CanWriteProperty refuses Ceiling
                    ' writes when the type is None. Without it the reset to 0 would be blocked.
                    Using target.BypassPropertyChecks
                        target.Ceiling = 0
                    End Using
                Case Enumerations.CeilingType.Percentage
                    If (target.Ceiling < 0 OrElse target.Ceiling > 100) Then
                        e.Description = "Ceiling must be a percentage between 0 and 100 inclusive."
                        e.Severity = RuleSeverity.Error
                        Return False
                    End If
                Case Enumerations.CeilingType.Value
                    If (target.Ceiling < 0) Then
                        e.Description = "Ceiling must be positive."
                        e.Severity = RuleSeverity.Error
                        Return False
                    End If
            End Select

            Return True
        End Function

        ''' <summary>
        ''' Returns False only to attach a message. Its severity is Information, so in Csla it shows
        ''' as a note about cost-plus jobs without making the object invalid.
        ''' </summary>
        Private Shared Function CeilingTypePercentageInfo(target As RetentionPolicy, e As RuleArgs) As Boolean
            If target.CeilingType = Enumerations.CeilingType.Percentage Then
                e.Description = String.Format(
                    "This retention policy will not be usable on {0} jobs.",
                    JobInvoicingMethod.CostPlus.ToString.ToFieldName())
                e.Severity = RuleSeverity.Information
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Warns, without blocking the save, when switching off the variable ceiling would leave
        ''' jobs or job templates with a ceiling different from the stored one.
        ''' </summary>
        Private Shared Function ValidateIsVariableCeiling(target As RetentionPolicy, e As RuleArgs) As Boolean

            ' A new policy has no row yet, so no job or template can reference it and the database
            ' is not queried.
            If target.IsNew Then Return True

            Dim Parameters As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
            Parameters.Add("@RetentionPolicyId", target.Id)
            ' The stored ceiling is the baseline. For example, if the policy was saved with 10 and
            ' a job holds 12, unticking IsVariableCeiling raises the warning even if the edited
            ' Ceiling is now 12.
            Parameters.Add("@Ceiling", target.OriginalCeiling)

            If Not target.IsVariableCeiling Then

                ' Both queries share one parameter dictionary. OrElse skips the template query
                ' once a job matches.
                If ScalarCommand.RecordExists("SELECT 1 FROM jc.Job WHERE RetentionPolicyId = @RetentionPolicyId AND [Ceiling] <> @Ceiling", Parameters) OrElse
                    ScalarCommand.RecordExists("SELECT 1 FROM jc.JobTemplate WHERE RetentionPolicyId = @RetentionPolicyId AND [Ceiling] <> @Ceiling", Parameters) Then
                    e.Severity = RuleSeverity.Warning
                    e.Description = "Turning off variable ceiling will effect jobs and/ or job templates with this retention policy and custom ceilings."
                    Return False
                End If
            End If

            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances are made only by the data portal through create and fetch.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        '''     Gets a <see cref="JobCosting.RetentionPolicy" /> based on its <em>Code</em>.
        ''' </summary>
        ''' <param name="code">The code of the retention policy.</param>
        ''' <returns>The requested <see cref="JobCosting.RetentionPolicy" /> object.</returns>
        Public Shared Function GetObject(code As String) As RetentionPolicy
            ' Resolves the code to its RetentionPolicyId first, then loads the full object by id
            ' through the generic base GetObject.
            Dim Id = ScalarCommand.Execute(Of Nullable(Of Integer))(
                String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "RetentionPolicyId", "[jc].[RetentionPolicy]", "Code"),
                "@Code", code)
            ' A code with no matching row yields no value and ends in DoesNotExistException
            ' instead of returning Nothing.
            If Id.HasValue Then
                Return CalvefenGeneralBusinessBase(Of RetentionPolicy).GetObject(Id.Value)
            Else
                Throw New DoesNotExistException(GetType(RetentionPolicy))
            End If

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The Id from GetNextId is sent to the merge procedure, which returns the stored id on
        ''' insert.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            ' Starting with CeilingType None means Ceiling cannot be written until another ceiling
            ' type is chosen.
            LoadProperty(_CeilingTypeProperty, Enumerations.CeilingType.None)

            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of RetentionPolicy, Integer))

            Using connectionManager = GetCompanyManager(ConnectionType.Platform)
                Using Command = connectionManager.Connection.CreateCommand
                    Command.CommandType = CommandType.Text
                    Command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @RetentionId", "[jc].[RetentionPolicy]", "RetentionPolicyId")
                    Command.Parameters.AddWithValue("@RetentionId", criteria.Value)

                    Using SafeDataReader = New ExtendedSafeDataReader(Command.ExecuteReader)
                        ' A missing row is reported as DoesNotExistException, not as an empty
                        ' object.
                        If SafeDataReader.Read Then
                            With SafeDataReader
                                LoadProperty(_IdProperty, .GetInteger("RetentionPolicyId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_CeilingTypeProperty, .GetEnum(Of CeilingType)("CeilingTypeId"))
                                LoadProperty(_CeilingProperty, .GetDecimal("Ceiling"))
                                ' Ceiling is loaded twice so that OriginalCeiling starts equal to
                                ' it and records the stored baseline before any edit.
                                LoadProperty(_OriginalCeilingProperty, .GetDecimal("Ceiling"))
                                LoadProperty(_RetentionRateProperty, .GetDecimal("RetentionRate"))
                                LoadProperty(_IsVariableCeiling, .GetBoolean("IsVariableCeiling"))

                                ' The audit fields are set directly rather than through registered
                                ' properties, so they do not mark the object dirty.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            End With

                            ' Rules are rechecked after loading so broken rules match the fetched
                            ' values. For example, a None-type row has its Ceiling reset to 0
                            ' here.
                            ValidationRules.CheckRules()
                        Else
                            Throw New DoesNotExistException(GetType(RetentionPolicy))
                        End If
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Insert and update both run the same merge procedure inside a transaction scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of RetentionPolicy, Integer))
            Using ConnectionManager = GetCompanyManager(ConnectionType.Platform)
                ' The delete is logged before the stored procedure runs.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
                Using command = ConnectionManager.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[jc].[deleteRetentionPolicy]"
                    command.Parameters.AddWithValue("@RetentionPolicyId", criteria.Value)

                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves through one merge procedure for both new and existing records, then copies the
        ''' returned id and timestamp back onto the object.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using ConnectionManager = GetCompanyManager(ConnectionType.Platform)
                ' The inactive check applies only to existing records saved as inactive. New
                ' records skip it.
                If Not IsNew Then
                    If Not Active Then
                        'checking if the record can be made inactive. 
                        InactiveDeleteRule.CanMakeRecordInactive(GetType(RetentionPolicy), Id, True)
                    End If
                End If
                Using command = ConnectionManager.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[jc].[mergeRetentionPolicy]"
                    With command.Parameters
                        ' InputOutput sends the current Id and reads back the id the procedure
                        ' stores, which is then loaded into the object.
                        Dim Identity = .AddWithValue("@RetentionPolicyId", Id)
                        Identity.Direction = ParameterDirection.InputOutput

                        ' The local time is sent in, and the value the procedure returns becomes
                        ' the object's last-modified time.
                        Dim LastModified = .AddWithValue("@LastModifiedOn", Now)
                        LastModified.Direction = ParameterDirection.InputOutput

                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@IsActive", Active)
                        ' The CeilingType enum is passed as the parameter value for the
                        ' CeilingTypeId column that fetch reads back with GetEnum.
                        .AddWithValue("@CeilingTypeId", CeilingType)
                        .AddWithValue("@Ceiling", Ceiling)
                        .AddWithValue("@RetentionRate", RetentionRate)
                        .AddWithValue("@IsVariableCeiling", IsVariableCeiling)

                        ' Standard Parameters
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        .AddWithValue("@ApplicationKey", "Vision453609U")

                        ' Run the query
                        command.ExecuteNonQuery()

                        ' Set properties accordingly
                        LoadProperty(_IdProperty, CInt(Identity.Value))
                        ' After a successful save, the saved Ceiling becomes the new baseline for
                        ' the variable-ceiling rule.
                        LoadProperty(_OriginalCeilingProperty, Ceiling)
                        _LastModifiedDateTime = CDate(LastModified.Value)
                        _LastModifiedBy = Principal.CurrentPrincipal().UserName
                        ' IsNew still reflects the state before this save, so the creation audit
                        ' fields are filled only on insert, and the log below records Insert or
                        ' Update accordingly.
                        If IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If
                        ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region " Methods "
        ''' <summary>
        ''' Explicit private implementations expose Description and Id to ILockableObject without
        ''' adding public members.
        ''' </summary>
        Private ReadOnly Property LockableDescription As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

    End Class

End Namespace
