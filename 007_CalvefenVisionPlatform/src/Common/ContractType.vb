' Editable contract type record stored in the [cm].[ContractType] table and built on the CSLA data
' portal. The shared GetObject turns a code into its ContractTypeId and then loads by that id.
' DataPortal_Fetch fills the four managed properties and the audit fields from one row.
' DataPortal_Insert and DataPortal_Update both call DoInsertUpdate, which runs the merge stored
' procedure, reads back the key and timestamp, and writes an application log entry. Deletes run a
' separate stored procedure. New instances start active, and AddBusinessRules registers a
' NoDuplicatesAllowed rule on Code.
Imports System.Data.SqlClient
Imports System.Data
Imports Csla
Imports Csla.Data
Imports Csla.DataPortal
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security

Namespace Common

  <Serializable()> _
  Public NotInheritable Class ContractType
    Inherits CalvefenBusinessBase(Of ContractType)
    Implements ILockableObject

    ''' <summary>
    ''' Define Business object properties
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    ''' <summary>
    ''' Initialize Object properties
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Id As Integer
      Get
        ' Id has no setter, so it changes only through LoadProperty in create, in fetch and after
        ' a save.
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Code is required and limited to 25 characters; Description below is required and limited to
    ''' 50.
    ''' </summary>
    <Required(), StringLength(25)> _
    Public Property Code As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
      Set(value As String)
        SetProperty(_CodeProperty, value)
      End Set
    End Property

    <Required(), StringLength(50)> _
    Public Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    Public Property Active As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_ActiveProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' The explicit ILockableObject members are private and forward to the public Description and
    ''' Id, so the lock interface always sees the current values.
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

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Add Business and Validation Rules
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' Registers NoDuplicatesAllowed against Code with the table name, the Code column and the
      ' ContractTypeId key column, passing Nothing as the last argument and priority 0.
      ValidationRules.AddRule(Of Object, Validation.CommonRules.NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed,
                                                                                      New Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty,
                                                                                                                                         "[cm].[ContractType]",
                                                                                                                                         "Code",
                                                                                                                                         "ContractTypeId",
                                                                                                                                         Nothing), 0)
    End Sub

    ''' <summary>
    ''' Business object constructor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
      'allows object creation
    End Sub

    ''' <summary>
    ''' Get an existing object
    ''' </summary>
    ''' <param name="code">Criteria</param>
    ''' <returns>Business object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetObject(ByVal code As String) As ContractType
      Dim result As ContractType

      ' Looks up the key for a code with a parameterised scalar query. Only the fixed table and
      ' column names are formatted into the text; the code value goes in as @Code. A missing row
      ' yields Nothing, so HasValue separates found from not found.
      Dim v_ContractTypeId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                                              "ContractTypeId",
                                                                              "[cm].[ContractType]",
                                                                              "Code"), "@Code", code)

      If v_ContractTypeId.HasValue Then
        ' A found code is loaded through the id-based GetObject, so a code mapped to id 7 is
        ' fetched exactly as GetObject(7) would fetch it.
        result = GetObject(v_ContractTypeId.Value)
      Else
        ' An unknown code raises DoesNotExistException rather than returning Nothing.
        Throw New DoesNotExistException(GetType(ContractType))
      End If

      Return result
    End Function

    ''' <summary>
    ''' Create a new object
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub DataPortal_Create()
      ' A new object gets its id from GetNextId before the base create runs, and it starts out
      ' active. LoadProperty sets both values without running rules or marking the object dirty.
      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_ActiveProperty, True)
      MyBase.DataPortal_Create()
    End Sub

    ''' <summary>
    ''' Fetch an existing object from DB
    ''' </summary>
    ''' <param name="criteria"></param>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ContractType, Integer))
      Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text

          cmd.CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @Id", "[cm].[ContractType]", "ContractTypeId")

          cmd.Parameters.AddWithValue("@Id", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' Here a missing row is an error, unlike ContractTypeDetailInfo, which stays invalid
            ' and does not throw.
            If Not dr.Read Then
              Throw New DoesNotExistException(GetType(ContractType))
            Else
              LoadProperty(_IdProperty, dr.GetInteger("ContractTypeId"))
              LoadProperty(_CodeProperty, dr.GetString("Code"))
              LoadProperty(_DescriptionProperty, dr.GetString("Description"))
              ' The database column IsActive feeds the Active property.
              LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))

              ' The audit values are not registered properties, so they go straight into
              ' base-class fields. DoInsertUpdate keeps the same fields current after a save.
              _CreatedBy = dr.GetString("CreatedBy")
              _CreationDateTime = dr.GetDateTime("CreatedOn")
              _LastModifiedBy = dr.GetString("LastModifiedBy")
              _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
            End If
          End Using
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Insert the object 
    ''' </summary>
    ''' <remarks></remarks>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Update the existing object
    ''' </summary>
    ''' <remarks></remarks>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Delete by id runs inside a TransactionScope. The log entry is written before the stored
    ''' procedure executes, so both happen inside the same scope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ContractType, Integer))
      Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

        Using cmd As SqlCommand = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure

          cmd.CommandText = "[cm].[deleteContractType]"

          With cmd.Parameters
            .AddWithValue("@ContractTypeId", criteria.Value)
          End With

          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Perform InsertUpdate tasks
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DoInsertUpdate()
      Using context As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' The inactivation check runs only for an existing record being saved with Active False.
        ' New records and active saves skip it.
        If Not IsNew AndAlso Not (Active) Then InactiveDeleteRule.CanMakeRecordInactive(GetType(ContractType), Id, True)

        Using cmd As SqlClient.SqlCommand = context.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure

          cmd.CommandText = "[cm].[mergeContractType]"

          With cmd.Parameters
            ' Id and LastModifiedOn are InputOutput parameters. The procedure receives the current
            ' id and Now, and the values it writes back are read after ExecuteNonQuery.
            Dim v_Id As SqlParameter = .AddWithValue("@ContractTypeId", Id)
            v_Id.Direction = ParameterDirection.InputOutput

            Dim v_LastModified As SqlParameter = .AddWithValue("@LastModifiedOn", Now)
            v_LastModified.Direction = ParameterDirection.InputOutput

            .AddWithValue("@Code", Code)
            .AddWithValue("@Description", Description)
            .AddWithValue("@IsActive", Active)
            ' The user name comes from the current principal and is reused for the in-memory audit
            ' field after the call.
            .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
            .AddWithValue("@ApplicationKey", "Vision453609U")

            cmd.ExecuteNonQuery()

            ' The returned id replaces the object's id, so a key assigned to a new row becomes
            ' visible to the caller.
            LoadProperty(_IdProperty, DirectCast(v_Id.Value, Integer))
            _LastModifiedDateTime = DirectCast(v_LastModified.Value, Date)
            _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName

            'Manual set of Created Date/time and created by...
            If IsNew Then
              ' During an insert IsNew is still True here, because the data portal marks the
              ' object old only after DataPortal_Insert returns. That is why the creation fields
              ' can copy the modification values.
              _CreationDateTime = _LastModifiedDateTime
              _CreatedBy = _LastModifiedBy
            End If
          End With

          ' The same IsNew test picks Create or Update for the log entry. The entry is written
          ' inside the transaction scope opened by DataPortal_Insert or DataPortal_Update.
          Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
        End Using
      End Using
    End Sub

  End Class

End Namespace
