' Defines an editable labour rate record, plus two read-only row types and their lists, all backed
' by the [cm].[LabourRate] table. LabourRate loads one row by id, or by code after resolving the
' code to an id. It saves through one merge stored procedure for both insert and update, then
' reads back the stored id and modification time. Before an existing rate is saved with JobActive
' or ServiceActive newly switched off, a nested command looks for references and refuses the save
' if any remain. The info and lookup lists read every row, or only rows modified since a given
' time, building one child per reader row.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Admin

Namespace JobCosting

#Region " Business Object "

    ''' <summary>
    ''' Editable labour rate that holds a code, a description, two activity flags, a calculation
    ''' method, and cost and charge rates with flags for whether each rate is variable. The class
    ''' can only be built through its factory and data portal methods, because the constructor is
    ''' private.
    ''' </summary>
    <Serializable()> Public NotInheritable Class LabourRate
        Inherits CalvefenBusinessBase(Of LabourRate)

#Region " Business Properties "

        ''' <summary>
        '''     Maintains metadata about <see cref="Id"/> property.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the <see cref="LabourRate"/> identifier
        ''' </summary>
        ''' <value>An <see cref="System.Int32"/> containing the identifier for the <see cref="LabourRate"/></value>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        '''     Maintains metadata about <see cref="Code"/> property.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Gets or sets the <see cref="LabourRate"/> Code
        ''' </summary>
        ''' <value>A <see cref="System.String"/> containing the Code for the <see cref="LabourRate"/></value>
        <Required(), StringLength(25)> _
        Public Property Code() As String
            Get
                ' Code is the lookup key used by GetObject(code) and by the duplicate rule in
                ' AddBusinessRules, so its value must be unique across [cm].[LabourRate].
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                ' SetProperty records the change, so the NoDuplicatesAllowed rule bound to
                ' _CodeProperty can check the new code against the table.
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        ''' <summary>
        '''     Maintains metadata about <see cref="Description"/> property.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets or sets the <see cref="LabourRate"/> Description
        ''' </summary>
        ''' <value>A <see cref="System.String"/> containing the Description for the <see cref="LabourRate"/></value>
        <Required(), StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        '''     Maintains metadata about <see cref="JobActive"/> property.
        ''' </summary>
        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.JobActive)
        ''' <summary>
        ''' Gets or sets the <see cref="LabourRate"/> JobActive
        ''' </summary>
        ''' <value>A <see cref="System.Boolean"/> containing the JobActive for the <see cref="LabourRate"/></value>
        Public Property JobActive() As Boolean
            Get
                Return GetProperty(_JobActiveProperty)
            End Get
            Set(value As Boolean)
                ' Going through SetProperty marks this field dirty, and CheckInactiveReferences
                ' relies on that to tell a switch to inactive made in this edit from a value that
                ' was already stored.
                SetProperty(_JobActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        '''     Maintains metadata about <see cref="ServiceActive"/> property.
        ''' </summary>
        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ServiceActive)
        ''' <summary>
        ''' Gets or sets the <see cref="LabourRate"/> ServiceActive
        ''' </summary>
        ''' <value>A <see cref="System.Boolean"/> containing the ServiceActive for the <see cref="LabourRate"/></value>
        Public Property ServiceActive() As Boolean
            Get
                Return GetProperty(_ServiceActiveProperty)
            End Get
            Set(value As Boolean)
                ' Dirty tracking here works the same way as for JobActive: only a change made
                ' before the save triggers the reference check for service use.
                SetProperty(_ServiceActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        '''     Maintains metadata about <see cref="CalculationMethod"/> property.
        ''' </summary>
        Private Shared ReadOnly _CalculationMethodProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.CalculationMethod)
        ''' <summary>
        ''' Gets or sets the <see cref="LabourRate"/> CalculationMethod
        ''' </summary>
        ''' <value>A <see cref="System.String"/> containing the CalculationMethod for the <see cref="LabourRate"/></value>
        <StringLength(20)> _
        Public Property CalculationMethod() As String
            Get
                Return GetProperty(_CalculationMethodProperty)
            End Get
            Set(value As String)
                SetProperty(_CalculationMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        '''     Maintains metadata about <see cref="CostRate"/> property.
        ''' </summary>
        Private Shared ReadOnly _CostRateProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.CostRate)
        ''' <summary>
        ''' Gets or sets the <see cref="LabourRate"/> CostRate
        ''' </summary>
        ''' <value>A <see cref="System.Decimal"/> containing the CostRate for the <see cref="LabourRate"/></value>
        <Range(0, Decimal.MaxValue)> _
        Public Property CostRate() As Decimal
            Get
                Return GetProperty(_CostRateProperty)
            End Get
            Set(value As Decimal)
                ' The cost and charge rates are stored as given; whether they are fixed or
                ' variable is kept separately in the two IsVariable flags and sent unchanged to
                ' the merge procedure.
                SetProperty(_CostRateProperty, value)
            End Set
        End Property

        ''' <summary>
        '''     Maintains metadata about <see cref="CostRateIsVariable"/> property.
        ''' </summary>
        Private Shared ReadOnly _CostRateIsVariableProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.CostRateIsVariable)
        ''' <summary>
        ''' Gets or sets the <see cref="LabourRate"/> CostRateIsVariable
        ''' </summary>
        ''' <value>A <see cref="System.Boolean"/> containing the CostRateIsVariable for the <see cref="LabourRate"/></value>
        Public Property CostRateIsVariable() As Boolean
            Get
                Return GetProperty(_CostRateIsVariableProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_CostRateIsVariableProperty, value)
            End Set
        End Property

        ''' <summary>
        '''     Maintains metadata about <see cref="ChargeRate"/> property.
        ''' </summary>
        Private Shared ReadOnly _ChargeRateProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.ChargeRate)
        ''' <summary>
        ''' Gets or sets the <see cref="LabourRate"/> ChargeRate
        ''' </summary>
        ''' <value>A <see cref="System.Decimal"/> containing the ChargeRate for the <see cref="LabourRate"/></value>
        <Range(0, Decimal.MaxValue)> _
        Public Property ChargeRate() As Decimal
            Get
                Return GetProperty(_ChargeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ChargeRateProperty, value)
            End Set
        End Property

        ''' <summary>
        '''     Maintains metadata about <see cref="ChargeRateIsVariable"/> property.
        ''' </summary>
        Private Shared ReadOnly _ChargeRateIsVariableProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ChargeRateIsVariable)
        ''' <summary>
        ''' Gets or sets the <see cref="LabourRate"/> ChargeRateIsVariable
        ''' </summary>
        ''' <value>A <see cref="System.Boolean"/> containing the ChargeRateIsVariable for the <see cref="LabourRate"/></value>
        Public Property ChargeRateIsVariable() As Boolean
            Get
                Return GetProperty(_ChargeRateIsVariableProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ChargeRateIsVariableProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules "
        ''' <summary>
        ''' Add validation rules to this object
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first, so any rules the base class defines stay in force
            ' alongside the duplicate check.
            MyBase.AddBusinessRules()
            ' Rejects a Code that already exists in [cm].[LabourRate]; the args name the table,
            ' the Code column and the LabourRateId key column, and the final 1 is the rule
            ' priority.
            ValidationRules.AddRule(Of LabourRate, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[LabourRate]", "Code", "LabourRateId", Nothing), 1)

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Prevents a default instance of the <see cref="LabourRate"/> class from being created.
        ''' </summary>
        Private Sub New()
            ' Restricted zone (factory methods)
        End Sub

        ''' <summary>
        ''' Resolves a code to its id with a scalar query and then hands off to the id-based
        ''' overload, so both lookups end with the same fully loaded object.
        ''' </summary>
        Public Shared Overloads Function GetObject(ByVal code As String) As LabourRate
            Dim id As Integer? = ScalarCommand.Execute(Of Integer?)("SELECT LabourRateId FROM [cm].[LabourRate]
                                                    WHERE Code = @code", "@code", code)
            ' The nullable result has no value when no row matches the code, and that case throws
            ' DoesNotExistException instead of returning Nothing.
            If id.HasValue Then
                Return GetObject(id.Value)
            Else
                Throw New Exception.DoesNotExistException(GetType(LabourRate))
            End If
        End Function

        Protected Overrides Sub DataPortal_Create()
            ' The id set here is only provisional. DoInsertUpdate replaces it with the value the
            ' merge procedure returns through its InputOutput @LabourRateId parameter.
            LoadProperty(_IdProperty, GetNextId)
            ' A new rate starts inactive for both jobs and service until the caller switches it
            ' on.
            LoadProperty(_JobActiveProperty, False)
            LoadProperty(_ServiceActiveProperty, False)
            ' The base create runs last, after the provisional id and both flags are in place.
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads one row by LabourRateId, and throws DoesNotExistException when no row matches.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LabourRate, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [cm].[LabourRate] WHERE LabourRateId = @LabourRateId"
                    cmd.Parameters.AddWithValue("@LabourRateId", criteria.Value)
                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then
                            Throw New Exception.DoesNotExistException(Me.GetType())
                        Else
                            With dr
                                ' LoadProperty sets values without marking fields dirty, so a
                                ' freshly fetched rate does not look changed, and
                                ' CheckInactiveReferences skips it unless the caller edits a flag.
                                LoadProperty(_IdProperty, .GetInteger("LabourRateId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                                LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                                LoadProperty(_CalculationMethodProperty, .GetString("CalculationMethod"))
                                LoadProperty(_CostRateProperty, .GetDecimal("CostRate"))
                                LoadProperty(_CostRateIsVariableProperty, .GetBoolean("CostRateIsVariable"))
                                LoadProperty(_ChargeRateProperty, .GetDecimal("ChargeRate"))
                                LoadProperty(_ChargeRateIsVariableProperty, .GetBoolean("ChargeRateIsVariable"))
                                ' The audit values go straight into base-class fields instead of
                                ' registered properties, so they bypass the property rules and
                                ' dirty tracking.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert, update and delete each run inside a TransactionScope. An exception from the
        ''' reference check or from the procedure call ends the scope without committing it.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update share one path because the merge procedure decides between adding
            ' and changing a row.
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of LabourRate, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The log entry is written before the delete procedure runs, using the id from the
                ' criteria.
                Call ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[deleteLabourRate]"
                    cmd.Parameters.AddWithValue("@LabourRateId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' New records have nothing referencing them yet, so only existing records need the
                ' inactive-reference check before saving.
                If Not IsNew Then
                    CheckInactiveReferences()
                End If
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[mergeLabourRate]"
                    With cmd
                        ' The id is InputOutput, so the procedure receives the current id and can
                        ' return the stored one. Its value is read back after ExecuteNonQuery.
                        .Parameters.AddWithValue("@LabourRateId", Id).Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@Code", Code)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@JobActive", JobActive)
                        .Parameters.AddWithValue("@ServiceActive", ServiceActive)
                        .Parameters.AddWithValue("@CalculationMethod", CalculationMethod)
                        .Parameters.AddWithValue("@CostRate", CostRate)
                        .Parameters.AddWithValue("@CostRateIsVariable", CostRateIsVariable)
                        .Parameters.AddWithValue("@ChargeRate", ChargeRate)
                        .Parameters.AddWithValue("@ChargeRateIsVariable", ChargeRateIsVariable)
                        ' The current principal's user name is sent as the modifier and is also
                        ' copied locally below, so the object and the row name the same user.
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        ' A local time is sent, but the parameter is InputOutput, so the object
                        ' keeps whatever time the procedure returns, not the one it sent.
                        .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now).Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
                        .ExecuteNonQuery()
                        LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@LabourRateId").Value))
                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        ' The returned time is applied to the object, keeping its
                        ' LastModifiedDateTime consistent with the value the procedure reports.
                        _LastModifiedDateTime = Convert.ToDateTime(.Parameters("@LastModifiedOn").Value)
                        ' IsNew is checked after the merge, so a new record gets its creation
                        ' audit fields stamped with the same user and time as its first
                        ' modification.
                        If IsNew Then
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If
                    End With
                    ' The log records an Add or an Update under the final id, which for a new
                    ' record is the one returned by the merge.
                    Call ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Update))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Throws HasReferencesException when a flag switched off in this edit still has
        ''' references. Both flags are passed to the command as "check" switches set to the negation
        ''' of their current values. For example, if JobActive was edited from True to False while
        ''' ServiceActive stays True, the command runs with CheckJob True and CheckService False.
        ''' </summary>
        Private Sub CheckInactiveReferences()
            ' The check runs only if at least one flag is both dirty and now False. Turning a flag
            ' on, or saving with unchanged flags, skips the query entirely.
            If (FieldManager.IsFieldDirty(_JobActiveProperty) AndAlso JobActive = False) OrElse _
                (FieldManager.IsFieldDirty(_ServiceActiveProperty) AndAlso ServiceActive = False) Then
                Dim result As New HasReferencesCommand(Id, Not JobActive, Not ServiceActive)
                ' DataPortal.Execute returns the executed command, so result is reassigned to read
                ' the Results that DataPortal_Execute filled in.
                result = DataPortal.Execute(result)
                If result.HasReferences Then
                    ' The message is built from the collected reference records, naming the object
                    ' as "Labour Rate" and the blocked state as "inactive".
                    Throw New HasReferencesException(InactiveDeleteRule.FormatErrorMessage("Labour Rate", "inactive", result.Results))
                End If
            End If
        End Sub

#End Region

#Region " Commands "

        ''' <summary>
        ''' Serializable command that queries references to one labour rate. The caller builds it
        ''' with the id and the two check switches, runs it through the data portal, and reads
        ''' Results from the returned instance.
        ''' </summary>
        <Serializable>
        Private Class HasReferencesCommand
            Inherits CommandBase

            Private _Id As Integer
            Private _checkJob As Boolean
            Private _checkService As Boolean
            ''' <summary>
            ''' The list is created with the command and filled only by DataPortal_Execute, so it is
            ''' empty until the command has run.
            ''' </summary>
            Private _results As New List(Of InactiveDeleteRule.ReferenceRecord)

            Public ReadOnly Property Results() As List(Of InactiveDeleteRule.ReferenceRecord)
                Get
                    Return _results
                End Get
            End Property

            Public ReadOnly Property HasReferences() As Boolean
                Get
                    ' True as soon as the reference query returned at least one row.
                    Return _results.Count >= 1
                End Get
            End Property

            Sub New(ByVal Id As Integer, ByVal CheckJob As Boolean, ByVal CheckService As Boolean)
                _Id = Id
                _checkJob = CheckJob
                _checkService = CheckService
            End Sub

            ''' <summary>
            ''' Passes the id and both switches to the table-valued function
            ''' [jc].[LabourRateReference] and adds one ReferenceRecord per returned row, built from
            ''' its ObjectType and PropertyType columns.
            ''' </summary>
            Protected Overrides Sub DataPortal_Execute()
                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd = cm.Connection.CreateCommand
                        With cmd
                            .CommandType = CommandType.Text
                            .CommandText = "SELECT * 
                               FROM [jc].[LabourRateReference](@LabourRateId, 
                                                                                    @CheckJob,
                                                                                    @CheckService)"
                            .Parameters.AddWithValue("@LabourRateId", _Id)
                            .Parameters.AddWithValue("@CheckJob", _checkJob)
                            .Parameters.AddWithValue("@CheckService", _checkService)
                            Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(.ExecuteReader)
                                Do While dr.Read
                                    Results.Add(New InactiveDeleteRule.ReferenceRecord(dr.GetString("ObjectType"), dr.GetString("PropertyType")))
                                Loop
                            End Using
                        End With
                    End Using
                End Using
            End Sub
        End Class

#End Region

    End Class

#End Region

#Region " Read Only - Info "

    ''' <summary>
    ''' Read-only projection of a labour rate holding only the id, code, description and both
    ''' activity flags. It is built one row at a time by LabourRateInfoList.
    ''' </summary>
    <Serializable()> Public NotInheritable Class LabourRateInfo
        Inherits CalvefenReadOnlyBase(Of LabourRateInfo)

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property
        Private _Code As String
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property
        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property
        Private _JobActive As Boolean
        Public ReadOnly Property JobActive() As Boolean
            Get
                Return _JobActive
            End Get
        End Property
        Private _ServiceActive As Boolean
        Public ReadOnly Property ServiceActive() As Boolean
            Get
                Return _ServiceActive
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The caller must already have the reader on the row to copy. FetchChild runs Child_Fetch
        ''' against that row and does not advance the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LabourRateInfo
            Return DataPortal.FetchChild(Of LabourRateInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies the current row's five columns into the backing fields; the rate, method and
        ''' audit columns in the row are ignored.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("LabourRateId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _JobActive = .GetBoolean("JobActive")
                _ServiceActive = .GetBoolean("ServiceActive")
            End With

        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Read-only list of LabourRateInfo children that can be loaded in full or limited to rows
    ''' changed since a given time.
    ''' </summary>
    <Serializable()> Public NotInheritable Class LabourRateInfoList
        Inherits CalvefenReadOnlyListBase(Of LabourRateInfoList, LabourRateInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Restricted factory methods
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            ' The parameterless fetch passes a criteria with no value, which leaves out the WHERE
            ' clause and loads every row.
            DataPortal_Fetch(New SingleCriteria(Of LabourRateLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of LabourRateLookupInfoList, Date?))
            ' The list is opened for writing and change events are silenced while rows are added.
            ' Both are restored after the Using blocks close.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [cm].[LabourRate]"
                    ' With a value, only rows whose LastModifiedOn is at or after that time are
                    ' returned, which lets a caller pull just the rows changed since an earlier
                    ' read.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= " WHERE LastModifiedOn >= @LastRetrievalDate"
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            ' Each loop pass makes one child from the row the reader is on, so the
                            ' list gets exactly one item per returned row.
                            Me.Add(LabourRateInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

#Region " Read Only - Lookup "

    ''' <summary>
    ''' Read-only lookup row that exposes the id, code and description through ILookupInfo, plus the
    ''' two activity flags, so callers can filter by use.
    ''' </summary>
    <Serializable()> Public NotInheritable Class LabourRateLookupInfo
        Inherits CalvefenReadOnlyBase(Of LabourRateLookupInfo)
        Implements ILookupInfo

#Region " Properties "
        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property
        Private _Code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code
            Get
                Return _Code
            End Get
        End Property
        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description
            Get
                Return _Description
            End Get
        End Property
        Private _JobActive As Boolean
        Public ReadOnly Property JobActive() As Boolean
            Get
                Return _JobActive
            End Get
        End Property
        Private _ServiceActive As Boolean
        Public ReadOnly Property ServiceActive() As Boolean
            Get
                Return _ServiceActive
            End Get
        End Property
#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' As with LabourRateInfo, the reader must already be on the row to copy, and the child is
        ''' built through FetchChild and Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LabourRateLookupInfo
            Return DataPortal.FetchChild(Of LabourRateLookupInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies the current row's id, code, description and both flags into the backing fields
        ''' without moving the reader.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("LabourRateId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _JobActive = .GetBoolean("JobActive")
                _ServiceActive = .GetBoolean("ServiceActive")
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of LabourRateLookupInfo children that can be loaded in full or limited to
    ''' rows changed since a given time.
    ''' </summary>
    <Serializable()> Public NotInheritable Class LabourRateLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of LabourRateLookupInfoList, LabourRateLookupInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Restricted factory methods
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            ' With no date supplied, the criteria stays empty and the full table is read.
            DataPortal_Fetch(New SingleCriteria(Of LabourRateLookupInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' Works like LabourRateInfoList's fetch: writing is enabled and events are silenced during
        ''' the load, and the optional date limits rows to those with LastModifiedOn at or after it.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of LabourRateLookupInfoList, Date?))
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [cm].[LabourRate]"
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= " WHERE LastModifiedOn >= @LastRetrievalDate"
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Me.Add(LabourRateLookupInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using
            ' The list is locked again and change events are re-enabled once loading is done, so
            ' callers receive a read-only list.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

End Namespace
