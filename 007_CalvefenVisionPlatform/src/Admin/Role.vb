' Editable role with a title, a description, a child list of action rights and a system-role flag
' that blocks deletion. A fetch reads the role row by id and then loads the child rights. Insert
' and update both go through one merge procedure that returns the stored id and timestamp, then
' saves the children and writes an application log entry, all in one transaction scope. Deletion
' is guarded twice: the instance Delete checks the flag loaded with the object, and the shared
' DeleteObject asks the database through the nested SystemRoleCommand before delegating to the
' generic base. Titles must also be unique across the role table.
Imports System.Security
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Security
Imports System.Text

Namespace Admin

    <Serializable()> _
    Public Class Role

        Inherits CalvefenBusinessBase(Of Role)
        Implements ILockableObject

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' There is no public setter; the value comes from GetNextId on create, from the row on
        ''' fetch, or from the merge procedure's output for a new role.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TitleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Title)
        ''' <summary>
        ''' Required and at most 50 characters; uniqueness is added separately in AddBusinessRules.
        ''' </summary>
        <Validation.StringLength(50), Validation.Required()> _
        Public Property Title() As String
            Get
                Return GetProperty(_TitleProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TitleProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Validation.StringLength(100)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only child list, loaded on create and fetch and saved through
        ''' FieldManager.UpdateChildren in DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _ActionRightsProperty As PropertyInfo(Of ActionRightList) = RegisterProperty(Of ActionRightList)(Function(c) c.ActionRights)
        Public ReadOnly Property ActionRights() As ActionRightList
            Get
                Return GetProperty(_ActionRightsProperty)
            End Get
        End Property

        ''' <summary>
        ''' A plain field rather than a registered property; only the fetch sets it, so a newly
        ''' created role is always False.
        ''' </summary>
        Private _IsSystemRole As Boolean = False
        Public ReadOnly Property IsSystemRole() As Boolean
            Get
                Return _IsSystemRole
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The check uses the flag loaded with this instance and throws before the base class marks
        ''' the object for deletion.
        ''' </summary>
        Public Overrides Sub Delete()

            If IsSystemRole Then
                Throw New SecurityException("Administrator role cannot be deleted")
            End If

            MyBase.Delete()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Deletes the object from the data store
        ''' </summary>
        ''' <param name="Id">Primary key value of Role to be deleted</param>
        ''' <remarks></remarks>
        Public Shared Sub DeleteObject(ByVal Id As Integer)

            ' The shared path has no loaded instance, so it reads the flag from the database; an
            ' id with no row leaves the flag False and deletion goes ahead.
            If DataPortal.Execute(Of SystemRoleCommand)(New SystemRoleCommand(Id)).IsSystemRole Then
                Throw New SecurityException("System roles cannot be deleted")
            End If

            CalvefenGeneralBusinessBase(Of Role).DeleteObject(Id)

        End Sub

#End Region

#Region " Constructor "

#End Region

#Region " Data Access "

#Region " Create "

        ''' <summary>
        ''' The child list is requested with the id that GetNextId produced, so a new role carries
        ''' whatever rights the procedure returns for that id.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create()

            LoadProperty(_IdProperty, GetNextId)

            LoadProperty(_ActionRightsProperty, ActionRightList.GetList(Me.Id))

            MyBase.DataPortal_Create()

        End Sub

#End Region

#Region " Fetch "

        ''' <summary>
        ''' Reads one role row by id and throws DoesNotExistException when no row matches.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Role, Integer))

            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text

                    ' Format only inserts the fixed table and column names; the id itself travels
                    ' as a parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @RoleId", "[admin].[Role]", "RoleId")

                    cmd.Parameters.AddWithValue("@RoleId", criteria.Value)

                    Using dr As Core.Data.ExtendedSafeDataReader = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                        If Not dr.Read Then
                            Throw New Exception.DoesNotExistException(Me.GetType)
                        End If

                        With dr

                            LoadProperty(_IdProperty, .GetInteger("RoleId"))
                            LoadProperty(_TitleProperty, .GetString("Title"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            _IsSystemRole = .GetBoolean("IsSystemRole")

                        End With

                    End Using

                    ' The child list is loaded after the reader's Using block has closed it, so
                    ' the second command does not run while a reader is still open.
                    LoadProperty(_ActionRightsProperty, ActionRightList.GetList(Me.Id))

                End Using

            End Using

        End Sub

#End Region

#Region " Insert/Update "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate; the transaction scope makes the merge, the child
        ''' saves and the log entry succeed or fail together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Overloads Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Overloads Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

#End Region

#Region " Delete "

        ''' <summary>
        ''' The log entry is written before the delete procedure runs, inside the same transaction
        ''' scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Role, Integer))

            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.CommandText = "[admin].[deleteRole]"

                    With cmd.Parameters
                        .AddWithValue("@RoleId", criteria.Value)
                    End With

                    cmd.ExecuteNonQuery()

                End Using

            End Using

        End Sub

#End Region

#Region " Do "

        ''' <summary>
        ''' Friend, so it can also be called inside this assembly outside the data portal methods.
        ''' The merge procedure decides between insert and update; for a new role the id it returns
        ''' replaces the one from GetNextId.
        ''' </summary>
        Friend Sub DoInsertUpdate()

            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = System.Data.CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[mergeRole]"

                    With cmd.Parameters

                        Dim idParam As SqlClient.SqlParameter = .AddWithValue("@RoleId", Me.Id)
                        ' InputOutput lets the procedure read the current id and write back the
                        ' stored one.
                        idParam.Direction = ParameterDirection.InputOutput

                        ' The last-modified timestamp goes in and comes back out; for a new role
                        ' the returned value also becomes the creation time.
                        Dim lastModifiedParam As SqlClient.SqlParameter = .AddWithValue("@LastModifiedOn", _LastModifiedDateTime)
                        lastModifiedParam.Direction = ParameterDirection.InputOutput

                        .AddWithValue("@Title", Title)
                        .AddWithValue("@Description", Description)

                        .AddWithValue("@LastModifiedBy", Platform.Security.Principal.CurrentPrincipal.UserName)
                        ' A fixed application key string is passed with every merge.
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        cmd.ExecuteNonQuery()

                        ' IsNew is still True here because the data portal marks the object old
                        ' only after this method returns.
                        If IsNew Then
                            _CreationDateTime = CType(lastModifiedParam.Value, Date)
                            LoadProperty(_IdProperty, CType(idParam.Value, Integer))
                        End If

                        _LastModifiedDateTime = CType(lastModifiedParam.Value, Date)

                    End With

                End Using

                ' Children are saved after the merge, so a new role's id from the procedure is
                ' already loaded when they receive this role as their parent.
                FieldManager.UpdateChildren(Me)

                ' IsNew still holds, so a first save is logged as Add and later saves as Update.
                ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Enumerations.ApplicationLogAction.Add, Enumerations.ApplicationLogAction.Update))

            End Using

        End Sub

#End Region

#End Region

#Region " Sub Classes "

        ''' <summary>
        ''' Reads only the IsSystemRole column for one id, so the shared delete can check the flag
        ''' without fetching a whole Role.
        ''' </summary>
        <Serializable()> _
        Private Class SystemRoleCommand

            Inherits CommandBase

            Private _RoleId As Integer
            Private ReadOnly Property RoleId() As Integer
                Get
                    Return _RoleId
                End Get
            End Property

            Private _IsSystemRole As Boolean
            Public ReadOnly Property IsSystemRole() As Boolean
                Get
                    Return _IsSystemRole
                End Get
            End Property

            Public Sub New(ByVal RoleId As Integer)
                _RoleId = RoleId
            End Sub

            Protected Overrides Sub DataPortal_Execute()

                'check to see if this is one of the system roles
                Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                        With cmd
                            .CommandType = System.Data.CommandType.Text
                            .CommandText = String.Format("SELECT {0} FROM {1} WHERE {2} = @RoleId", "IsSystemRole", "[admin].[Role]", "RoleId")

                            .Parameters.AddWithValue("@RoleId", _RoleId)

                            Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                                ' With no matching row the flag keeps its default of False, so
                                ' unknown ids are reported as not system roles.
                                If dr.Read Then
                                    _IsSystemRole = dr.GetBoolean("IsSystemRole")
                                End If
                            End Using
                        End With
                    End Using
                End Using

            End Sub

        End Class

#End Region


#Region " ILockableObject "

        ''' <summary>
        ''' Lock descriptions show the role title; the lock id is the role id.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description() As String Implements ILockableObject.Description
            Get
                Return Me.Title
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

#Region " B/R & Validation "

        ''' <summary>
        ''' NoDuplicatesAllowed compares Title against the Title column of the role table, with
        ''' RoleId given as the key column and Nothing as the final argument.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of Role, Validation.CommonRules.NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed, _
                                    New Validation.CommonRules.NoDuplicatesAllowedArgs(_TitleProperty, _
                                                                                       "[admin].[Role]", _
                                                                                       "Title", _
                                                                                       "RoleId", _
                                                                                       Nothing))

        End Sub

#End Region

#Region " Exists "
#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private, so instances come only through the data portal; IEditableObject handling is
        ''' disabled for every Role.
        ''' </summary>
        Private Sub New()
            Me.DisableIEditableObject = True
        End Sub

#End Region

    End Class

End Namespace
