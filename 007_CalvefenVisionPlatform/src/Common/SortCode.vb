Imports Csla
Imports System.Data.SqlClient
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Assertion
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation.CommonRules


Namespace Common

''' <summary>
''' CSLA editable business object for one row of [cm].[SortCode]. It holds a code, a description and
''' seven flags that say in which areas (customer, supplier, job, product, account, fixed asset,
''' service) the code is active. It is serializable so the data portal can move it between client
''' and server. Saving goes through DoInsertUpdate. When an existing record switches a flag off, the
''' save is refused if rows in that area still reference the code.
''' </summary>
<Serializable()> _
Public NotInheritable Class SortCode
    Inherits CalvefenBusinessBase(Of SortCode)

#Region "Private fields"

    ''' <summary>
    ''' Registered property metadata. GetProperty, SetProperty and LoadProperty all go through these
    ''' fields, so CSLA tracks dirty state per field. CheckInactiveReferences relies on that
    ''' per-field dirty state.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _CustomerActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CustomerActive)
    Private Shared ReadOnly _SupplierActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SupplierActive)
    Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobActive)
    Private Shared ReadOnly _ProductActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ProductActive)
    Private Shared ReadOnly _AccountActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AccountActive)
    Private Shared ReadOnly _FixedAssetActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.FixedAssetActive)
    Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceActive)

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Has no setter. The value is only loaded: from GetNextId in DataPortal_Create, from the row
    ''' in DataPortal_Fetch, and from the merge procedure's output parameter after a save.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Code is the natural key. GetObject(code) looks records up by it, and AddBusinessRules
    ''' requires it to be unique; besides that it is required and limited to 25 characters.
    ''' </summary>
    <Required()> _
    <StringLength(25)> _
    Public Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Required free text of up to 50 characters. It is stored as-is and has no uniqueness rule.
    ''' </summary>
    <Required()> _
    <StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each active flag is a plain managed Boolean. Switching one from True to False on a saved
    ''' record is what makes the next save run the reference check.
    ''' </summary>
    Public Property CustomerActive() As Boolean
        Get
            Return GetProperty(_CustomerActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_CustomerActiveProperty, value)
        End Set
    End Property

    Public Property SupplierActive() As Boolean
        Get
            Return GetProperty(_SupplierActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_SupplierActiveProperty, value)
        End Set
    End Property

    Public Property JobActive() As Boolean
        Get
            Return GetProperty(_JobActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_JobActiveProperty, value)
        End Set
    End Property

    Public Property ProductActive() As Boolean
        Get
            Return GetProperty(_ProductActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ProductActiveProperty, value)
        End Set
    End Property

    Public Property AccountActive() As Boolean
        Get
            Return GetProperty(_AccountActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_AccountActiveProperty, value)
        End Set
    End Property

    Public Property FixedAssetActive() As Boolean
        Get
            Return GetProperty(_FixedAssetActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_FixedAssetActiveProperty, value)
        End Set
    End Property

    Public Property ServiceActive() As Boolean
        Get
            Return GetProperty(_ServiceActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ServiceActiveProperty, value)
        End Set
    End Property

#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' The inherited rules are registered first. Then a uniqueness rule on Code is added:
    ''' NoDuplicatesAllowed receives the table name, the Code column to compare and the SortCodeId
    ''' key column.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(Of Common.SortCode, NoDuplicatesAllowedArgs) _
                        (AddressOf NoDuplicatesAllowed, _
                        New NoDuplicatesAllowedArgs(_CodeProperty, _
                            "[cm].[SortCode]", "Code", "SortCodeId"))


    End Sub

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The constructor is private, so instances come only from the data portal and the factory
    ''' methods, never from New in calling code.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Factory methods - by given natural key"

    ''' <summary>
    ''' Resolves the natural key to the surrogate id with a parameterised scalar query. It then
    ''' loads the full object by that id, so the by-code and by-id paths share one fetch.
    ''' </summary>
    Public Shared Function GetObject(ByVal code As String) As SortCode

        Dim _id As Integer? = ScalarCommand.Execute(Of Integer?) _
                                 (String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", _
                                                     "SortCodeId", "[cm].[SortCode]", _
                                                     "Code"), "@Code", code)

        ' When the scalar query yields no value, nothing matched the code, and the method throws
        ' instead of returning Nothing.
        If _id.HasValue Then
            Return CalvefenGeneralBusinessBase(Of SortCode).GetObject(_id.Value)
        Else
            Throw New DoesNotExistException(GetType(SortCode))
        End If
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' A new object gets its id from GetNextId before it is ever saved. All seven active flags
    ''' start True, so a fresh sort code is usable in every area until someone clears a flag.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()

        LoadProperty(_IdProperty, GetNextId())

        LoadProperty(_CustomerActiveProperty, True)
        LoadProperty(_SupplierActiveProperty, True)
        LoadProperty(_AccountActiveProperty, True)
        LoadProperty(_ProductActiveProperty, True)
        LoadProperty(_JobActiveProperty, True)
        LoadProperty(_FixedAssetActiveProperty, True)
        LoadProperty(_ServiceActiveProperty, True)

        ' The base create runs after the fields are loaded, so it sees the id and the flag
        ' defaults.
        MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Loads exactly one row by SortCodeId. The audit values go straight into the base-class fields
    ''' rather than through managed properties, so they never mark the object dirty.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SortCode, Integer))

        Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlCommand = ctx.Connection.CreateCommand

                cmd.CommandType = CommandType.Text

                ' Only the table and key-column names are formatted into the text. The id value
                ' itself is bound as the @Id parameter.
                cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", _
                             "[cm].[SortCode]", _
                             "SortCodeId")

                cmd.Parameters.AddWithValue("@Id", criteria.Value)

                ' The ExtendedSafeDataReader wrapper lets each column be read by name with typed
                ' getters.
                Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader())

                    If dr.Read() Then

                        With dr

                            LoadProperty(_IdProperty, .GetInteger("SortCodeId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_CustomerActiveProperty, .GetBoolean("CustomerActive"))
                            LoadProperty(_SupplierActiveProperty, .GetBoolean("SupplierActive"))
                            LoadProperty(_ProductActiveProperty, .GetBoolean("ProductActive"))
                            LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                            LoadProperty(_AccountActiveProperty, .GetBoolean("AccountActive"))
                            LoadProperty(_FixedAssetActiveProperty, .GetBoolean("FixedAssetActive"))
                            LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                            'Audit Info
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                        End With

                    Else

                        ' With no matching row the fetch throws, so a caller never gets a
                        ' half-loaded object.
                        Throw New DoesNotExistException(Me.GetType())

                    End If

                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Insert and update share one save path. The work in DoInsertUpdate runs under a single
    ''' TransactionScope for either operation.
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
    ''' Deletes by id through the [cm].[deleteSortCode] procedure. The log entry is written before
    ''' the procedure runs, and both happen within the transaction scope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SortCode, Integer))

        Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

            Using cmd As SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[deleteSortCode]"
                cmd.Parameters.AddWithValue("@SortCodeId", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' For an existing record it first checks references, which can throw HasReferencesException
    ''' before anything is written. It then calls the merge procedure, which handles both insert and
    ''' update. For a new object the id sent is the one GetNextId supplied; whatever id the
    ''' procedure hands back replaces it.
    ''' </summary>
    Private Sub DoInsertUpdate()

        Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' A new record cannot be referenced yet, so the reference check runs only for saved
            ' records.
            If Not Me.IsNew Then
                Me.CheckInactiveReferences()
            End If

            Using cmd As SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[mergeSortCode]"

                With cmd
                    ' Sent as InputOutput, so the id the procedure settles on is read back after
                    ' ExecuteNonQuery.
                    .Parameters.AddWithValue("@SortCodeId", Me.Id).Direction = ParameterDirection.InputOutput
                    .Parameters.AddWithValue("@Code", Me.Code)
                    .Parameters.AddWithValue("@Description", Me.Description)
                    .Parameters.AddWithValue("@CustomerActive", Me.CustomerActive)
                    .Parameters.AddWithValue("@SupplierActive", Me.SupplierActive)
                    .Parameters.AddWithValue("@ProductActive", Me.ProductActive)
                    .Parameters.AddWithValue("@JobActive", Me.JobActive)
                    .Parameters.AddWithValue("@AccountActive", Me.AccountActive)
                    .Parameters.AddWithValue("@FixedAssetActive", Me.FixedAssetActive)
                    .Parameters.AddWithValue("@ServiceActive", Me.ServiceActive)
                    'audit trail params
                    .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                    ' LastModifiedOn is also InputOutput. The timestamp the procedure returns
                    ' replaces the local Date.Now, so the object matches what is stored.
                    .Parameters.AddWithValue("@LastModifiedOn", Date.Now).Direction = ParameterDirection.InputOutput
                    .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    .ExecuteNonQuery()

                    ' The object's Id is reloaded from the output parameter, so an id assigned by
                    ' the procedure becomes the object's id.
                    LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@SortCodeId").Value))

                    ' Audit fields are refreshed locally, so the object shows the saved values
                    ' without being fetched again.
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName
                    _LastModifiedDateTime = Convert.ToDateTime(.Parameters("@LastModifiedOn").Value)

                    ' IsNew is still True inside DataPortal_Insert because CSLA marks the object
                    ' old only after the insert returns. On an insert, the creation audit
                    ' therefore copies the modification values.
                    If IsNew Then
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                End With

                ' The log action is chosen by IsNew for the same reason: Insert for a new record,
                ' Update otherwise.
                ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, _
                                    ApplicationLogAction.Insert, ApplicationLogAction.Update))

            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Only a flag that is both dirty and now False starts a check. The command, however, receives
    ''' Not flag for all seven flags. Example: ProductActive was already False in the database and
    ''' left alone, and JobActive is switched from True to False. The JobActive test fires, and the
    ''' command then checks both product and job references.
    ''' </summary>
    Private Sub CheckInactiveReferences()

        If (FieldManager.IsFieldDirty(_CustomerActiveProperty) AndAlso Not Me.CustomerActive) OrElse _
           (FieldManager.IsFieldDirty(_SupplierActiveProperty) AndAlso Not Me.SupplierActive) OrElse _
           (FieldManager.IsFieldDirty(_ProductActiveProperty) AndAlso Not Me.ProductActive) OrElse _
           (FieldManager.IsFieldDirty(_JobActiveProperty) AndAlso Not Me.JobActive) OrElse _
           (FieldManager.IsFieldDirty(_AccountActiveProperty) AndAlso Not Me.AccountActive) OrElse _
           (FieldManager.IsFieldDirty(_FixedAssetActiveProperty) AndAlso Not Me.FixedAssetActive) OrElse _
           (FieldManager.IsFieldDirty(_ServiceActiveProperty) AndAlso Not Me.ServiceActive) Then

            Dim _command As New HasReferencesCommand(Me.Id, Not Me.CustomerActive, Not Me.SupplierActive, Not Me.ProductActive, Not Me.JobActive, _
                                                        Not Me.AccountActive, Not Me.FixedAssetActive, Not Me.ServiceActive)

            ' DataPortal.Execute returns the executed command, which may be a different instance
            ' when the portal runs remotely, so the result is reassigned before it is read.
            _command = DataPortal.Execute(_command)

            If _command.HasReferences Then
                ' The error message lists every object type and property that still references
                ' this code, as returned in Results.
                Throw New HasReferencesException(InactiveDeleteRule.FormatErrorMessage("Sort Code", "inactive", _command.Results))
            End If
        End If

    End Sub

#End Region

#Region " HasReferences Command "

    ''' <summary>
    ''' Private CSLA command that runs on the data-portal server. It carries the sort code id and
    ''' seven check flags in and the list of references found out.
    ''' </summary>
    <Serializable()> _
    Private Class HasReferencesCommand

        Inherits Csla.CommandBase

#Region "Private Members"

        Private _Id As Integer

        ''' <summary>
        ''' Each check flag is True when that area's references should be looked for. The caller
        ''' sets them from the inverse of the matching active flag.
        ''' </summary>
        Private _checkCustomer As Boolean 'Do we need to check the customer refs?
        Private _checkSupplier As Boolean 'Do we need to check the supplier refs?
        Private _checkJob As Boolean 'Do we need to check the job refs?
        Private _checkProduct As Boolean 'Do we need to check the product refs?
        Private _checkAccount As Boolean 'Do we need to check the account refs?
        Private _checkFixedAsset As Boolean 'Do we need to check the fixed asset refs?
        Private _checkService As Boolean 'Do we need to check the service refs?

        ''' <summary>
        ''' Initialised at declaration, so Results is never Nothing and HasReferences is False when
        ''' no rows come back.
        ''' </summary>
        Private _results As New List(Of InactiveDeleteRule.ReferenceRecord) 'The results from the server - what has references?

#End Region

#Region "Properties"

        Public ReadOnly Property Results() As List(Of InactiveDeleteRule.ReferenceRecord)
            Get
                Return _results
            End Get
        End Property

        Public ReadOnly Property HasReferences() As Boolean
            Get
                ' True as soon as the server returned at least one reference row.
                Return _results.Count >= 1
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' The arguments come as Id, Customer, Supplier, Product, Job, Account, FixedAsset,
        ''' Service. That order differs from the order the fields are declared in, so callers must
        ''' pass values in this signature order.
        ''' </summary>
        Public Sub New(ByVal Id As Integer, _
                       ByVal CheckCustomer As Boolean, ByVal CheckSupplier As Boolean, _
                       ByVal CheckProduct As Boolean, ByVal CheckJob As Boolean, _
                       ByVal CheckAccount As Boolean, ByVal CheckFixedAsset As Boolean, _
                       ByVal CheckService As Boolean)

            _Id = Id
            _checkCustomer = CheckCustomer
            _checkSupplier = CheckSupplier
            _checkProduct = CheckProduct
            _checkJob = CheckJob
            _checkAccount = CheckAccount
            _checkFixedAsset = CheckFixedAsset
            _checkService = CheckService

        End Sub

#End Region

#Region "Overridden dataportal methods"

        ''' <summary>
        ''' Queries the table-valued function [cm].[SortCodeReference] with the id and the seven
        ''' flags. Each row it returns names an ObjectType and a PropertyType that still use the
        ''' code, and each one becomes a ReferenceRecord in Results.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()

            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = ctx.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.Text

                        ' The function name and parameter placeholders are formatted into the
                        ' text. Their order must match the function's argument order, and the
                        ' values are bound as parameters below.
                        .CommandText = String.Format("SELECT * 
                               FROM {0}({1}, 
                                                                                    {2},
                                                                                    {3}, 
                                                                                    {4},
                                                                                    {5},
                                                                                    {6},
                                                                                    {7},
                                                                                    {8})", _
                                                                     "[cm].[SortCodeReference]", _
                                                                    "@SortCodeId", "@CheckCustomer", "@CheckSupplier", _
                                                                    "@CheckProduct", "@CheckJob", "@CheckAccount", _
                                                                    "@CheckFixedAsset", "@CheckService")

                        .Parameters.AddWithValue("@SortCodeId", _Id)
                        .Parameters.AddWithValue("@CheckCustomer", _checkCustomer)
                        .Parameters.AddWithValue("@CheckSupplier", _checkSupplier)
                        .Parameters.AddWithValue("@CheckProduct", _checkProduct)
                        .Parameters.AddWithValue("@CheckJob", _checkJob)
                        .Parameters.AddWithValue("@CheckAccount", _checkAccount)
                        .Parameters.AddWithValue("@CheckFixedAsset", _checkFixedAsset)
                        .Parameters.AddWithValue("@CheckService", _checkService)

                        Using dr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader())

                            ' Every row read adds one record. Zero rows leaves Results empty, so
                            ' CheckInactiveReferences lets the save proceed.
                            While dr.Read
                                Me.Results.Add(New InactiveDeleteRule.ReferenceRecord(dr.GetString("ObjectType"), dr.GetString("PropertyType")))
                            End While

                        End Using

                    End With
                End Using
            End Using

        End Sub

#End Region

    End Class

#End Region

End Class

End Namespace
