' Represents one link between an activity and a parent object as a read-only CSLA child business
' object. Existing links are read from a data reader passed to GetObject, which runs Child_Fetch.
' New links are built from an activity id, or from an activity number resolved to that id first.
' In that case DataPortal_Create reads the activity's details through getActivityStoreInfo and
' marks the object as a new child. When the parent is saved, Child_Insert or Child_DeleteSelf
' writes the link through addActivityLink or deleteActivityLink, keyed by the link id held in Id.
Imports System.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement

    <Serializable()> _
    Public Class ActivityStore
        Inherits CalvefenBusinessBase(Of ActivityStore)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Id is the link id (ActivityLinkId), not the activity; the activity's own id is held in
        ''' Activity.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Activity As Integer
            Get
                Return GetProperty(_ActivityProperty)
            End Get
        End Property
        Private Shared ReadOnly _ActivityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Activity)

        Public ReadOnly Property ActivityNumber As String
            Get
                Return GetProperty(_ActivityNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _ActivityNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActivityNumber)

        Public ReadOnly Property Subject As String
            Get
                Return GetProperty(_SubjectProperty)
            End Get
        End Property
        Private Shared ReadOnly _SubjectProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Subject)

        Public ReadOnly Property Status As String
            Get
                Return GetProperty(_StatusProperty)
            End Get
        End Property
        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)

        Public ReadOnly Property Priority As String
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property
        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Priority)

        Public ReadOnly Property Type As ActivityType
            Get
                Return GetProperty(_TypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _TypeProperty As PropertyInfo(Of ActivityType) = RegisterProperty(Of ActivityType)(Function(c) c.Type)

        Public ReadOnly Property TypeName As String
            Get
                ' Formats the enum with "g", which gives the member name (or the number for an
                ' undefined value), then passes it through ToFriendlyName; the text is computed on
                ' each read, not stored.
                Return String.Format("{0:g}", Type).ToFriendlyName()
            End Get
        End Property

        Public ReadOnly Property StartedOn As DateTime?
            Get
                Return GetProperty(_StartedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _StartedOnProperty As PropertyInfo(Of DateTime?) = RegisterProperty(Of DateTime?)(Function(c) c.StartedOn)

        Public ReadOnly Property CompletedOn As DateTime?
            Get
                Return GetProperty(_CompletedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _CompletedOnProperty As PropertyInfo(Of DateTime?) = RegisterProperty(Of DateTime?)(Function(c) c.CompletedOn)

        Public ReadOnly Property UserName As String
            Get
                Return GetProperty(_UserNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _UserNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserName)

#End Region

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ActivityStore
            ' Loads an existing link from the reader's current row; the caller must already have
            ' advanced the reader, since Child_Fetch only reads columns and never calls Read.
            Return DataPortal.FetchChild(Of ActivityStore)(edr)
        End Function

        ''' <summary>
        ''' Builds a new, unsaved link for the given activity; the argument is an activity id, not a
        ''' link id, and a missing activity raises DoesNotExistException from DataPortal_Create.
        ''' </summary>
        Friend Shared Function GetObject(ByVal ActivityId As Integer) As ActivityStore
            Return DataPortal.Create(Of ActivityStore)(New SingleCriteria(Of ActivityStore, Integer)(ActivityId))
        End Function

        Friend Shared Function GetObject(ByVal ActivityNumber As String) As ActivityStore

            ' get id
            Dim id As Integer? = ScalarCommand.Execute(Of Integer?)( _
                                String.Format("SELECT {0} FROM {1} where {2}=@ActivityNumber", "ActivityId", "[crm].[Activity]", "ActivityNumber"), _
                                 "@ActivityNumber", ActivityNumber)


            ' When the query yields no id, no link is built and DoesNotExistException is thrown.
            If id.HasValue Then
                Return GetObject(id.Value)
            Else
                Throw New DoesNotExistException(GetType(ActivityStore))
            End If
        End Function


#Region " Csla Methods "

        ''' <summary>
        ''' Create rather than Fetch is used so the result is a new object: the row only fills the
        ''' display fields, and the object is later inserted as a new link.
        ''' </summary>
        Private Overloads Sub DataPortal_Create(ByVal criteria As SingleCriteria(Of ActivityStore, Integer))

            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = connection.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[crm].[getActivityStoreInfo]"

                    command.Parameters.AddWithValue("@ActivityId", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        ' Only the first row is used; an empty result means the activity id does
                        ' not exist.
                        If dr.Read Then
                            Child_Fetch(dr)
                            ' Overwrites the ActivityLinkId that Child_Fetch just loaded with a
                            ' value from GetNextId, so the new link does not reuse an id read from
                            ' the database; Child_Insert sends it and then takes the id the
                            ' procedure returns.
                            LoadProperty(_IdProperty, GetNextId)
                        Else
                            Throw New DoesNotExistException(GetType(ActivityStore))
                        End If
                    End Using
                End Using
            End Using

            ' The base create runs after the properties are loaded, and MarkAsChild follows so the
            ' object is saved through its parent rather than on its own.
            MyBase.DataPortal_Create()
            MarkAsChild()

        End Sub

        ''' <summary>
        ''' Column names must match both getActivityStoreInfo and whatever query feeds
        ''' GetObject(edr); StartedOn and CompletedOn are read as nullable so a null column stays
        ''' Nothing.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ActivityLinkId"))
                LoadProperty(_ActivityProperty, .GetInteger("ActivityId"))
                LoadProperty(_ActivityNumberProperty, .GetString("ActivityNumber"))
                LoadProperty(_SubjectProperty, .GetString("Subject"))
                LoadProperty(_TypeProperty, .GetEnum(Of ActivityType)("ActivityTypeId"))
                LoadProperty(_StatusProperty, .GetString("StatusCode"))
                LoadProperty(_PriorityProperty, .GetString("PriorityCode"))
                LoadProperty(_UserNameProperty, .GetString("UserName"))
                LoadProperty(_CompletedOnProperty, .GetNullableDateTime("CompletedOn"))
                LoadProperty(_StartedOnProperty, .GetNullableDateTime("StartedOn"))
            End With
        End Sub

        ''' <summary>
        ''' Stores both the short Name and the FullName of the parent type, e.g. Contact and
        ''' Foo.Bar.Contact for a type Foo.Bar.Contact, together with parentId.
        ''' </summary>
        Private Sub Child_Insert(ByVal parentId As Integer, ByVal parentType As Type)

            Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = CM.Connection.CreateCommand

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[crm].[addActivityLink]"

                    With command.Parameters
                        ' Both of these are InputOutput: the current id and local time go in, and
                        ' the values the procedure writes back are read after ExecuteNonQuery.
                        .AddWithValue("@ActivityLinkId", Me.Id).Direction = ParameterDirection.InputOutput
                        .AddWithValue("@LastModifiedOn", DateTime.Now).Direction = ParameterDirection.InputOutput
                        .AddWithValue("@ActivityId", Me.Activity)
                        .AddWithValue("@ParentId", parentId)
                        .AddWithValue("@ParentType", parentType.Name)
                        .AddWithValue("@ParentTypeFullName", parentType.FullName)
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    End With

                    command.ExecuteNonQuery()

                    ' Replaces the temporary id with the one the procedure assigned, and keeps the
                    ' returned modification time in _LastModifiedDateTime.
                    Me.LoadProperty(ActivityStore._IdProperty, command.Parameters("@ActivityLinkId").Value)
                    _LastModifiedDateTime = CType(command.Parameters("@LastModifiedOn").Value, DateTime)

                End Using
            End Using
        End Sub

        Private Sub Child_Update(ByVal parentId As Integer, ByVal parentType As Type)
        End Sub

        Protected Overrides Sub Child_DeleteSelf()

            Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = CM.Connection.CreateCommand

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[crm].[deleteActivityLink]"
                    ' Only the link id is sent, so the call removes this link by Id; the activity
                    ' in Activity is not passed.
                    command.Parameters.AddWithValue("@ActivityLinkId", Me.Id)
                    command.ExecuteNonQuery()

                End Using
            End Using
        End Sub


#End Region

#End Region

    End Class

End Namespace
