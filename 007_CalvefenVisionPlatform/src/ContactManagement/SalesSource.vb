' Editable sales source record with a code, description and active flag, saved through CSLA data
' portal methods that call crm stored procedures. Fetch loads one row by id. Insert and update
' share DoInsertUpdate, which calls a merge procedure, reads back the id and timestamp, and writes
' an application log entry. Delete logs first and then calls the delete procedure. GetObject by
' code first resolves the id with a scalar query and then loads by that id.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Admin

Namespace ContactManagement

  <Serializable()> Public NotInheritable Class SalesSource
    Inherits CalvefenBusinessBase(Of SalesSource)
    Implements ILockableObject


    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

#Region " Code "

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    <Required(), StringLength(25)>
    Public Property Code() As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_CodeProperty, Value)
      End Set
    End Property

#End Region

#Region " Description "

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    <Required(), StringLength(50)>
    Public Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_DescriptionProperty, Value)
      End Set
    End Property

#End Region

#Region " Active "
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    Public Property Active() As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_ActiveProperty, Value)
      End Set
    End Property
#End Region

    ''' <summary>
    ''' Explicit private implementations, so callers that use the lockable-object interface get the
    ''' same Id and Description as the public properties.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
      Get
        Return Me.Id
      End Get
    End Property

    Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
      Get
        Return Me.Description
      End Get
    End Property

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function


#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' The rule args name the table, the column compared against Code and the SalesSourceId key
      ' column. Because the rule is tied to _CodeProperty, it runs again whenever Code changes.
      ValidationRules.AddRule(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[crm].[SalesSource]", "Code", "SalesSourceId"))

    End Sub


#End Region

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub

    Public Shared Function GetObject(ByVal code As String) As SalesSource

      ' Resolves the id for a code. An unknown code yields an id with no value, which leads to
      ' DoesNotExistException instead of a load.
      Dim id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", "SalesSourceId", "[crm].[SalesSource]", "Code"), "@Code", code)

      If id.HasValue Then
        ' The resolved id is passed to the shared by-id factory.
        Return CalvefenGeneralBusinessBase(Of SalesSource).GetObject(id.Value)
      Else
        Throw New Exception.DoesNotExistException(GetType(SalesSource))
      End If

    End Function


    Protected Overrides Sub DataPortal_Create()
      ' A new record gets its Id from GetNextId and starts active before the base create runs.
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_ActiveProperty, True)
      MyBase.DataPortal_Create()
    End Sub

#End Region

#Region " Data Access "

#Region " Fetch "

    ' NOTE: DataPortal_Fetch() is private/scope to this ClassType,  no sub-classing and 
    ' is called by the CSLA framework through the DataPortal
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesSource, Integer))

      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[getSalesSource]"
          cmd.Parameters.AddWithValue("@SalesSourceId", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' Only the first row is read, and an empty result is treated as a missing record.
            If dr.Read Then
              LoadProperty(_IdProperty, dr.GetInteger("SalesSourceId"))
              LoadProperty(_CodeProperty, dr.GetString("Code"))
              LoadProperty(_DescriptionProperty, dr.GetString("Description"))
              LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
              ' Audit values are plain fields, not registered properties, so they are assigned
              ' directly.
              _CreatedBy = dr.GetString("CreatedBy")
              _CreationDateTime = dr.GetDateTime("CreatedOn")
              _LastModifiedBy = dr.GetString("LastModifiedBy")
              _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
            Else
              Throw New Exception.DoesNotExistException(GetType(SalesSource))
            End If
          End Using

        End Using

      End Using

    End Sub

#End Region

#Region " Insert "

    ''' <summary>
    ''' The Transactional attribute makes the data portal run the merge and its log entry under one
    ''' TransactionScope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate()
    End Sub

#End Region

#Region " Update "

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

#End Region

#Region " Delete "

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SalesSource, Integer))

      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' The log entry is written before the delete procedure runs and uses the id from the
        ' criteria.
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Enumerations.ApplicationLogAction.Delete)

        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[deleteSalesSource]"
          cmd.Parameters.AddWithValue("@SalesSourceId", criteria.Value)
          cmd.ExecuteNonQuery()
        End Using

      End Using

    End Sub

#End Region

#Region "DoInsertUpdate"

    Private Sub DoInsertUpdate()

      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' Only an existing record that is being switched to inactive gets this check; new or
        ' active records skip it, and the check happens before the merge writes anything.
        If Not IsNew AndAlso Not Me.Active Then
          InactiveDeleteRule.CanMakeRecordInactive(GetType(SalesSource), Me.Id, True)
        End If

        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[mergeSalesSource]"
          ' Id goes in as the current value and is read back as InputOutput, so the key the
          ' procedure leaves there becomes the object's Id.
          Dim id As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@SalesSourceId", Me.Id)
          id.Direction = ParameterDirection.InputOutput

          ' Now is only a starting value; the timestamp the procedure writes back becomes the
          ' last-modified time.
          Dim lastModifiedOn As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
          lastModifiedOn.Direction = ParameterDirection.InputOutput

          cmd.Parameters.AddWithValue("@Code", Me.Code)
          cmd.Parameters.AddWithValue("@Description", Me.Description)
          cmd.Parameters.AddWithValue("@IsActive", Me.Active)

          cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY")

          cmd.ExecuteNonQuery()

          ' DirectCast expects the procedure to return a non-null integer here and throws on
          ' DBNull.
          LoadProperty(_IdProperty, DirectCast(id.Value, Integer))

          _LastModifiedDateTime = DirectCast(lastModifiedOn.Value, DateTime)
          _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName

          ' IsNew still reflects the state before the save at this point. So the creation audit
          ' fields are copied from the last-modified ones only on insert, and the log action picks
          ' Insert or Update the same way.
          If IsNew Then
            _CreationDateTime = _LastModifiedDateTime
            _CreatedBy = _LastModifiedBy
          End If
          ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(IsNew, Enumerations.ApplicationLogAction.Insert, Enumerations.ApplicationLogAction.Update))

        End Using

      End Using

    End Sub

#End Region

#End Region

  End Class
End Namespace
