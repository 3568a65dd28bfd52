' Represents one link between a case file and a parent record as a read-only CSLA child object,
' and stores or removes that link through stored procedures. An item is built in one of two ways.
' A parent list can pass an open reader row to the reader overload of GetObject, which loads the
' properties through Child_Fetch. Otherwise a caller passes an id or number, and DataPortal_Create
' loads that row the same way and then gives the item a new Id. When the parent list is saved,
' Child_Insert writes the link and takes back the stored Id, and Child_DeleteSelf deletes a
' removed link by that Id.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core

Namespace ContactManagement

    ''' <summary>
    ''' Only the factory methods create instances, and every property is read-only from outside and
    ''' set through LoadProperty, so its values come only from a database row or from the insert's
    ''' output parameters.
    ''' </summary>
    <Serializable()>
    Public Class CaseFileStore
        Inherits CalvefenBusinessBase(Of CaseFileStore)

#Region " Business Methods "

#Region " Property Info "

        ''' <summary>
        ''' Holds the link's own key: Child_Fetch loads it from CaseFileLinkId, DataPortal_Create
        ''' then replaces it with GetNextId, and Child_Insert replaces it with the key the database
        ''' returns; Child_DeleteSelf deletes by it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Key of the linked case file, as opposed to the link key in Id; CaseFileStoreList.AddNew
        ''' matches on this value to avoid holding the same case file twice.
        ''' </summary>
        Private Shared ReadOnly _CaseFileProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CaseFile)
        Public ReadOnly Property CaseFile As Integer
            Get
                Return GetProperty(_CaseFileProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFileNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CaseFileNumber)
        Public ReadOnly Property CaseFileNumber As String
            Get
                Return GetProperty(_CaseFileNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _SubjectProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Subject)
        Public ReadOnly Property Subject As String
            Get
                Return GetProperty(_SubjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)
        Public ReadOnly Property Status As String
            Get
                Return GetProperty(_StatusProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Priority)
        Public ReadOnly Property Priority As String
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property

        Private Shared ReadOnly _CategoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Category)
        Public ReadOnly Property Category As String
            Get
                Return GetProperty(_CategoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because Child_Fetch reads StartedOn and CompletedOn with GetNullableDateTime,
        ''' so a database NULL stays Nothing instead of becoming a default date.
        ''' </summary>
        Private Shared ReadOnly _StartedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.StartedOn)
        Public ReadOnly Property StartedOn As Date?
            Get
                Return GetProperty(_StartedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _CompletedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.CompletedOn)
        Public ReadOnly Property CompletedOn As Date?
            Get
                Return GetProperty(_CompletedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _UserNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserName)
        Public ReadOnly Property UserName As String
            Get
                Return GetProperty(_UserNameProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Loads a child from the reader's current row via Child_Fetch; the caller positions the
        ''' reader and keeps it open, and this overload does not advance it.
        ''' </summary>
        Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader) As CaseFileStore
            Return DataPortal.FetchChild(Of CaseFileStore)(edr)
        End Function

        Friend Shared Function GetObject(ActivityId As Integer) As CaseFileStore
            Return DataPortal.Create(Of CaseFileStore)(
                New Csla.SingleCriteria(Of CaseFileStore, Integer)(ActivityId))
        End Function

        Friend Shared Function GetObject(ActivityNumber As String) As CaseFileStore
            Dim Id = ScalarCommand.Execute(Of Integer?)(
                String.Format("SELECT {0} FROM {1} where {2}=@ActivityNumber",
                    "ActivityId",
                    "[crm].[Activity]",
                    "ActivityNumber"),
                     "@ActivityNumber", ActivityNumber)

            ' A number with no matching row yields no value, and that is reported with the same
            ' exception as an id with no row.
            If Id.HasValue Then
                Return GetObject(Id.Value)
            Else
                Throw New Core.Exception.DoesNotExistException(GetType(CaseFileStore))
            End If
        End Function

        ''' <summary>
        ''' Runs for the integer GetObject overload: it reads only the first returned row, copies it
        ''' into the properties, and then marks the object as a new child for the parent list to
        ''' insert.
        ''' </summary>
        Private Sub DataPortal_Create(criteria As Csla.SingleCriteria(Of CaseFileStore, Integer))
            Using mgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using sqlCommand As System.Data.SqlClient.SqlCommand = mgr.Connection.CreateCommand()
                    sqlCommand.CommandType = CommandType.StoredProcedure
                    sqlCommand.CommandText = "[crm].[getCaseFileStoreInfo]"
                    sqlCommand.Parameters.AddWithValue("@CaseFileId", criteria.Value)

                    Using edr As New ExtendedSafeDataReader(sqlCommand.ExecuteReader)
                        If Not edr.Read() Then
                            Throw New Core.Exception.DoesNotExistException(GetType(CaseFileStore))
                        Else
                            Child_Fetch(edr)
                            ' Must come after Child_Fetch, which also sets Id; in the other order
                            ' the row's CaseFileLinkId would remain.
                            LoadProperty(_IdProperty, GetNextId)
                        End If
                    End Using
                End Using
            End Using

            ' Runs only after the reader and connection are disposed; MarkAsChild then flags the
            ' object so it is saved through its parent list rather than on its own.
            MyBase.DataPortal_Create()
            MarkAsChild()
        End Sub

        ''' <summary>
        ''' Maps reader columns to properties by name; note that CaseFileCategoryCode, StatusCode
        ''' and PriorityCode fill Category, Status and Priority.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("CaseFileLinkId"))
                LoadProperty(_CaseFileProperty, .GetInteger("CaseFileId"))
                LoadProperty(_CaseFileNumberProperty, .GetString("CaseFileNumber"))
                LoadProperty(_SubjectProperty, .GetString("Subject"))
                LoadProperty(_CategoryProperty, .GetString("CaseFileCategoryCode"))
                LoadProperty(_StatusProperty, .GetString("StatusCode"))
                LoadProperty(_PriorityProperty, .GetString("PriorityCode"))
                LoadProperty(_UserNameProperty, .GetString("UserName"))
                LoadProperty(_CompletedOnProperty, .GetNullableDateTime("CompletedOn"))
                LoadProperty(_StartedOnProperty, .GetNullableDateTime("StartedOn"))
            End With
        End Sub

        ''' <summary>
        ''' Writes the link between CaseFile and the given parent, storing both the short and the
        ''' full type name, with empty comments and the current user as modifier.
        ''' </summary>
        Private Sub Child_Insert(parentId As Integer, parentType As Type)

            Using mgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using sqlCommand As System.Data.SqlClient.SqlCommand = mgr.Connection.CreateCommand()
                    sqlCommand.CommandType = CommandType.StoredProcedure
                    sqlCommand.CommandText = "[crm].[mergeCaseFileLink]"
                    With sqlCommand.Parameters
                        ' This and @LastModifiedOn are input-output: the current Id and the local
                        ' time are sent, and the values the procedure returns replace them after
                        ' execution.
                        .AddWithValue("@CaseFileLinkId", Me.Id).Direction = ParameterDirection.InputOutput
                        .AddWithValue("@LastModifiedOn", Date.Now).Direction = ParameterDirection.InputOutput
                        .AddWithValue("@CaseFileId", Me.CaseFile)
                        .AddWithValue("@ParentId", parentId)
                        .AddWithValue("@ParentType", parentType.Name)
                        .AddWithValue("@ParentTypeFullName", parentType.FullName)
                        .AddWithValue("@Comments", String.Empty)
                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)

                        sqlCommand.ExecuteNonQuery()

                        ' Read only after ExecuteNonQuery, because output values are filled in
                        ' once the command has run; this is where a new item gets its stored key.
                        LoadProperty(_IdProperty, .Item("@CaseFileLinkId").Value)
                        Me._LastModifiedDateTime = .Item("@LastModifiedOn").Value

                    End With
                End Using
            End Using
        End Sub

        Private Sub Child_Update(parentId As Integer, parentType As Type)
        End Sub

        ''' <summary>
        ''' Sends only the link key, so it depends on Id holding the value loaded by Child_Fetch or
        ''' returned by Child_Insert.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()

            Using mgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using sqlCommand As System.Data.SqlClient.SqlCommand = mgr.Connection.CreateCommand()
                    sqlCommand.CommandType = CommandType.StoredProcedure
                    sqlCommand.CommandText = "[crm].[deleteCaseFileLink]"
                    sqlCommand.Parameters.AddWithValue("@CaseFileLinkId", Me.Id)
                    sqlCommand.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

    End Class


End Namespace
