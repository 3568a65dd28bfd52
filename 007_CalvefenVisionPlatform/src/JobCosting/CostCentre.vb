' Defines the job costing cost centre: an editable object, plus read-only info and lookup types
' and their lists, all backed by the [jc].[CostCentre] table. The editable CostCentre holds a
' code, a description, an active flag and four general ledger account ids. It is created with
' default accounts, fetched by id or by code, saved through one merge procedure for both insert
' and update, and deleted through a stored procedure. Whether the four account ids can be written,
' and whether their rules apply, depends on the job posting method including CostCentre. The info
' and lookup lists read every row, or only rows changed since a given date, and build one child
' per reader row.
#Region " Imports "

Imports Csla
Imports System
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.AuditTrail
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Metadata
Imports Calvefen.Vision.Platform.Admin
Imports System.Data.SqlClient


#End Region
Namespace JobCosting

    ''' <summary>
    ''' Registered properties go through GetProperty and SetProperty, so Csla tracks changes and
    ''' runs the rules from AddBusinessRules on each set; the data access methods use LoadProperty
    ''' instead, which fills values without running rules or write checks.
    ''' </summary>
    <Serializable()> _
        Public Class CostCentre
        Inherits Core.CalvefenBusinessBase(Of CostCentre)
        Implements ILockableObject


#Region " Business Properties and Methods "

        ''' <summary>
        ''' Id has no setter; it is assigned only by LoadProperty in DataPortal_Create, in
        ''' DataPortal_Fetch and from the merge procedure's output after a save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Code must be unique across the table, which the NoDuplicatesAllowed rule checks, and it
        ''' is the value that GetObject(code) searches on.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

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
        ''' New objects start active; saving an existing record as inactive first goes through the
        ''' inactive check in DoInsertUpdate.
        ''' </summary>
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
        ''' Holds a general ledger account id, stored as SalesAccountId; zero means no account is
        ''' set.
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
        ''' Account id stored as PurchasesAccountId, with the same zero-means-none rule as
        ''' SalesControl.
        ''' </summary>
        Private Shared ReadOnly _PurchasesControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchasesControl)

        Public Property PurchasesControl() As Integer
            Get
                Return GetProperty(_PurchasesControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PurchasesControlProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Account id stored as ClosingWIPAccountId; like Sales and Purchases it gets the profit
        ''' and loss warning.
        ''' </summary>
        Private Shared ReadOnly _ClosingWorkInProgressControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ClosingWorkInProgressControl)

        Public Property ClosingWorkInProgressControl() As Integer
            Get
                Return GetProperty(_ClosingWorkInProgressControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ClosingWorkInProgressControlProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Account id stored as BalanceSheetWIPAccountId; unlike the other three accounts it gets
        ''' the balance sheet warning.
        ''' </summary>
        Private Shared ReadOnly _WorkInProgressControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.WorkInProgressControl)

        Public Property WorkInProgressControl() As Integer
            Get
                Return GetProperty(_WorkInProgressControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_WorkInProgressControlProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Blocks writes to the four account properties unless the job posting method includes
        ''' CostCentre; every other property, and those four when the flag is present, falls through
        ''' to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_SalesControlProperty.Name) OrElse
                propertyName.Equals(_PurchasesControlProperty.Name) OrElse
                propertyName.Equals(_ClosingWorkInProgressControlProperty.Name) OrElse
                propertyName.Equals(_WorkInProgressControlProperty.Name) Then
                ' HasFlag tests a bit, so a PostByMethod that combines CostCentre with other
                ' methods still allows writes, and a zero PostByMethod blocks them.
                If Not Defaults.JC.PostByMethod.HasFlag(Enumerations.JobPostByMethod.CostCentre) Then Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first, so the rules below are added after them.
            MyBase.AddBusinessRules()

            ' Checks Code against the Code column of [jc].[CostCentre], with CostCentreId given as
            ' the key column.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.NoDuplicatesAllowed, _
              New Validation.CommonRules.NoDuplicatesAllowedArgs(
                  _CodeProperty,
                  "[jc].[CostCentre]",
                  "Code",
                  "CostCentreId"))


            ' One shared rule serves all four account properties; it reads the value through the
            ' property name carried in the rule arguments.
            ValidationRules.AddRule(Of CostCentre)(AddressOf ValidateGeneralLedgerAccount, _SalesControlProperty)
            ValidationRules.AddRule(Of CostCentre)(AddressOf ValidateGeneralLedgerAccount, _PurchasesControlProperty)
            ValidationRules.AddRule(Of CostCentre)(AddressOf ValidateGeneralLedgerAccount, _ClosingWorkInProgressControlProperty)
            ValidationRules.AddRule(Of CostCentre)(AddressOf ValidateGeneralLedgerAccount, _WorkInProgressControlProperty)

            ' The three trading and closing accounts get a profit and loss warning, while the work
            ' in progress balance gets a balance sheet warning.
            ValidationRules.AddRule(Of CostCentre)(AddressOf ValidateIsProfitAndLossAccountWarning, _SalesControlProperty)
            ValidationRules.AddRule(Of CostCentre)(AddressOf ValidateIsProfitAndLossAccountWarning, _PurchasesControlProperty)
            ValidationRules.AddRule(Of CostCentre)(AddressOf ValidateIsProfitAndLossAccountWarning, _ClosingWorkInProgressControlProperty)
            ValidationRules.AddRule(Of CostCentre)(AddressOf ValidateIsBalanceSheetAccountWarning, _WorkInProgressControlProperty)
        End Sub

        ''' <summary>
        ''' Returns True, so no error is raised, when cost centre posting is off. Otherwise a zero
        ''' account fails with "Account is required", and a non-zero one must pass the common
        ''' account check, which also demands that the account allow automatic postings.
        ''' </summary>
        Private Shared Function ValidateGeneralLedgerAccount(target As CostCentre, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.Defaults.JC.PostByMethod.HasFlag(Enumerations.JobPostByMethod.CostCentre) Then Return True

            ' CallByName fetches the property named in e.PropertyName by late binding. For
            ' example, the rule on PurchasesControl reads PurchasesControl, and a value of 0 stops
            ' the rule here.
            If Convert.ToInt32(CallByName(target, e.PropertyName, CallType.Get)) = 0 Then
                e.Description = "Account is required"
                Return False
            End If
            Return CommonRules.ValidGeneralLedgerAccount(target, New CommonRules.ValidGeneralLedgerAccountArgs(e.PropertyName) With {.RequireAllowAutomaticPostings = True})
        End Function

        Private Shared Function ValidateIsProfitAndLossAccountWarning(target As CostCentre, e As Csla.Validation.RuleArgs) As Boolean
            ' As with the HasFlag test in ValidateGeneralLedgerAccount, the warning applies
            ' whenever PostByMethod includes CostCentre, alone or combined, and never when it
            ' is zero.
            If Not target.Defaults.JC.PostByMethod.HasFlag(Enumerations.JobPostByMethod.CostCentre) Then Return True
            Return CommonRules.ProfitAndLossAccountWarning(target, e)
        End Function

        ''' <summary>
        ''' Like the profit and loss warning, this one is skipped whenever PostByMethod lacks the
        ''' CostCentre flag.
        ''' </summary>
        Private Shared Function ValidateIsBalanceSheetAccountWarning(target As CostCentre, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.Defaults.JC.PostByMethod.HasFlag(Enumerations.JobPostByMethod.CostCentre) Then Return True
            Return CommonRules.BalanceSheetAccountWarning(target, e)
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Looks up the id for a code with a scalar query, then loads the full object through
        ''' GetObject with that id, so the object is fetched by id either way.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal code As String) As CostCentre
            Const commandText As String = "SELECT {0} FROM {1}
                                                    WHERE {2} = @Code"
            Dim sql As String = String.Format(commandText, "CostCentreId", "[jc].[CostCentre]", "Code")

            ' The code is passed as the @Code parameter, not joined into the SQL text. If the
            ' query yields no id, the call throws DoesNotExistException instead of returning
            ' Nothing.
            Dim id As Integer? = Core.Data.ScalarCommand.Execute(Of Integer?)(sql, "@Code", code)
            If id.HasValue Then
                Return GetObject(id.Value)
            Else
                Throw New DoesNotExistException(GetType(CostCentre))
            End If
        End Function

        ''' <summary>
        ''' Return a new object
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            ' The id is set before any save and is then passed to the merge procedure as an
            ' input-output parameter, which returns the stored id.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            ' Each account id is seeded from the job costing stage defaults: the balance sheet WIP
            ' default goes into WorkInProgressControl and the closing WIP default into
            ' ClosingWorkInProgressControl. LoadProperty sets these even when cost centre posting
            ' is off.
            LoadProperty(_WorkInProgressControlProperty, Defaults.JC.StageDefaultBalanceSheetWIPAccount)
            LoadProperty(_ClosingWorkInProgressControlProperty, Defaults.JC.StageDefaultClosingWIPAccount)
            LoadProperty(_SalesControlProperty, Defaults.JC.StageDefaultSalesAccount)
            LoadProperty(_PurchasesControlProperty, Defaults.JC.StageDefaultPurchasesAccount)
            ' The base create runs after all defaults are loaded.
            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Fetch an existing object
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CostCentre, Integer))

            ' Every data access method in this file opens its connection through the same company
            ' manager with the Platform connection type.
            Using db As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = db.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CostCentreId", "[jc].[CostCentre]", "CostCentreId")
                    cmd.Parameters.AddWithValue("@CostCentreId", criteria.Value)

                    ' Only the first row is read; a missing row throws DoesNotExistException
                    ' rather than leaving an empty object.
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            With dr
                                ' Column names differ from property names: IsActive feeds Active,
                                ' and each *AccountId column feeds the matching control property.
                                LoadProperty(_IdProperty, .GetInteger("CostCentreId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_SalesControlProperty, .GetInteger("SalesAccountId"))
                                LoadProperty(_PurchasesControlProperty, .GetInteger("PurchasesAccountId"))
                                LoadProperty(_ClosingWorkInProgressControlProperty, .GetInteger("ClosingWIPAccountId"))
                                LoadProperty(_WorkInProgressControlProperty, .GetInteger("BalanceSheetWIPAccountId"))
                                ' audit trail properties
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                                ' force rule processing
                                ValidationRules.CheckRules()
                            End With
                        Else
                            ' Thrown inside the Using blocks, so the reader, command and
                            ' connection manager are still disposed.
                            Throw New DoesNotExistException(GetType(CostCentre))
                        End If
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, and each runs inside a TransactionScope, so the
        ''' merge and its log entry are part of one transaction.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Runs in a TransactionScope; the log entry is written before the delete procedure
        ''' executes.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Shadows Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CostCentre, Integer))

            Using db As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

                Using cmd As SqlCommand = db.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteCostCentre]"
                    cmd.Parameters.AddWithValue("@CostCentreId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            Using db As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Only existing records being saved as inactive are checked; new records and
                ' active saves skip CanMakeRecordInactive, and the merge runs only after that call
                ' returns.
                If Not IsNew AndAlso Not Active Then
                    ' I'm making this record inactive
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(CostCentre), Id, True)
                End If

                Using cmd As SqlCommand = db.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    ' One merge procedure handles both insert and update, so the same parameters
                    ' are sent in both cases.
                    cmd.CommandText = "[jc].[mergeCostCentre]"
                    ' Input-output so the procedure can return the stored id, which for a new
                    ' record may differ from the value set in DataPortal_Create.
                    Dim paramIdPk = cmd.Parameters.AddWithValue("@CostCentreId", Id)
                    paramIdPk.Direction = ParameterDirection.InputOutput

                    ' Sent as the current time and read back afterwards, so the stored
                    ' modification time comes from the procedure's output.
                    Dim paramLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    paramLastModifiedOn.Direction = ParameterDirection.InputOutput

                    With cmd.Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@IsActive", Active)
                        .AddWithValue("@SalesAccountId", SalesControl)
                        .AddWithValue("@PurchasesAccountId", PurchasesControl)
                        .AddWithValue("@ClosingWIPAccountId", ClosingWorkInProgressControl)
                        .AddWithValue("@BalanceSheetWIPAccountId", WorkInProgressControl)
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With

                    cmd.ExecuteNonQuery()
                    ' Id and the modification time are reloaded from the output parameters after
                    ' the procedure runs.
                    LoadProperty(_IdProperty, CType(paramIdPk.Value, Integer))
                    _LastModifiedDateTime = CDate(paramLastModifiedOn.Value)
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName
                    ' IsNew is not changed anywhere in this method, so it still shows whether this
                    ' save was the first insert, and creation fields are set only then.
                    If Me.IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' The log action is Create for a first insert and Update otherwise, using the
                    ' same IsNew test as the creation fields.
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, CType(If(Me.IsNew, Enumerations.ApplicationLogAction.Create, Enumerations.ApplicationLogAction.Update), Enumerations.ApplicationLogAction))
                End Using
            End Using
        End Sub

#End Region

#Region " Locking "

        ''' <summary>
        ''' Explicit ILockableObject members forward to the public Description and Id; the private
        ''' names keep them from clashing with the public properties.
        ''' </summary>
        Private ReadOnly Property Description1 As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property Id1 As Integer Implements ILockableObject.Id
            Get

                Return Id

            End Get
        End Property

#End Region

    End Class

#Region " Info Object "

    ''' <summary>
    ''' Read-only summary of one cost centre with id, code, description and active flag, filled from
    ''' a reader row that its list supplies.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CostCentreInfo
        Inherits CalvefenReadOnlyBase(Of CostCentreInfo)

#Region " Business Properties and Methods "


        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Int32

        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property
        Private _Code As String

        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        Public ReadOnly Property Active() As Boolean
            Get
                Return _active
            End Get
        End Property
        Private _active As Boolean

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Runs Child_Fetch through the child data portal on the reader's current row; the caller
        ''' advances the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CostCentreInfo
            Return DataPortal.FetchChild(Of CostCentreInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads only four columns, so the extra account columns selected by CostCentreInfoList are
        ''' ignored here.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("CostCentreId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of CostCentreInfo children, one per table row that matches the optional date
    ''' criterion.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CostCentreInfoList
        Inherits CalvefenReadOnlyListBase(Of CostCentreInfoList, CostCentreInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' The parameterless fetch passes a null date, which adds no WHERE clause and so returns
        ''' every row.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of CostCentreInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CostCentreInfoList, Date?))
            ' The list is opened for Add and its change events are muted while rows load, then
            ' restored after the readers and connection close.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using db As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = db.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    Const commandText As String = "SELECT {0},{1},{2},{3},{4},{5},{6},{7} FROM {8}"
                    Const criteriaStatement As String = " WHERE {0} >= @LastRetrievalDate"
                    cmd.CommandText = String.Format(commandText, "CostCentreId", "Code", "Description", "IsActive", "SalesAccountId", "PurchasesAccountId", "ClosingWIPAccountId", "BalanceSheetWIPAccountId", "[jc].[CostCentre]")
                    ' With a date, only rows whose LastModifiedOn is on or after it are returned;
                    ' for example, a date of the last load returns rows changed since then,
                    ' including that instant.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(criteriaStatement, "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Add(CostCentreInfo.GetObject(dr))
                        End While
                    End Using
                End Using

            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

#Region " Lookup Object "

    ''' <summary>
    ''' Lookup form of a cost centre that serves both lookup interfaces; Active is exposed only
    ''' through the web lookup interface.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CostCentreLookupInfo
        Inherits CalvefenReadOnlyBase(Of CostCentreLookupInfo)
        Implements ILookupInfo, Core.IWebLookupInfo

#Region " Business Properties and Methods "

        Private _Id As Int32
        Public Overrides ReadOnly Property Id() As Integer _
            Implements ILookupInfo.Id, Core.IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property
        Private _code As String

        Public ReadOnly Property Code() As String _
            Implements ILookupInfo.Code, Core.IWebLookupInfo.Code
            Get
                Return _code
            End Get
        End Property
        Private _description As String

        Public ReadOnly Property Description() As String _
            Implements ILookupInfo.Description, Core.IWebLookupInfo.Description
            Get
                Return _description
            End Get
        End Property
        Private _isActive As Boolean

        Public ReadOnly Property Active() As Boolean Implements Core.IWebLookupInfo.Active
            Get
                Return _isActive
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Fills one lookup child from the reader's current row through the child data portal, as
        ''' CostCentreInfo does.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CostCentreLookupInfo
            Return DataPortal.FetchChild(Of CostCentreLookupInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("CostCentreId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of lookup children, loaded the same way as CostCentreInfoList but selecting
    ''' only the four columns that the lookup reads.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CostCentreLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of CostCentreLookupInfoList, CostCentreLookupInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' A null date again means no filter, so all rows are loaded.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of CostCentreLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CostCentreLookupInfoList, Date?))
            ' Same pattern as CostCentreInfoList: open for Add and mute change events during the
            ' load, then restore both at the end.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using DB As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = DB.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    Const commandText As String = "SELECT {0},{1},{2},{3} FROM {4} "
                    Const criteriaStatement As String = " WHERE {0} >= @LastRetrievalDate"
                    cmd.CommandText = String.Format(commandText, "CostCentreId", "Code", "Description", "IsActive", "[jc].[CostCentre]")
                    ' The date filter appends the same LastModifiedOn condition with an inclusive
                    ' comparison.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(criteriaStatement, "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Add(CostCentreLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using

            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub


#End Region

    End Class

#End Region


End Namespace
