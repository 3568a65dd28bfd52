' Manages one license token that records a process on a computer, for the current user, as holding
' a seat of a site license. It is a CSLA editable object. NewOnlineUserLicenseToken builds a token
' locally from the current machine, principal and process. Saving that token runs
' DataPortal_Insert, which takes the id and timestamps back from the database.
' GetOnlineUserLicenseToken finds the token that matches the current user, computer, process and
' site license. A dirty token saves its expiry through DataPortal_Update, and tokens are removed
' by id. Stored procedure parameter names and column names are kept in the nested CONSTANTS
' classes, which LoggedInUserInfo also reads.
Imports System.Text
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Security
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Business
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core.Business.Attributes

Namespace Licensing

    ''' <summary>
    ''' Editable business object for one token row. Identity fields are set only by create or fetch,
    ''' and only ExpiryDateTime can be changed by callers.
    ''' </summary>
    <Serializable()>
    Public Class OnlineUserLicenseToken
        Inherits CalvefenBusinessBase(Of OnlineUserLicenseToken)


#Region "Business Methods"

        ''' <summary>
        ''' stores the object id as private field
        ''' </summary>
        Private _Id As Integer = -1

        ''' <summary>
        ''' gets the value of the private id
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' Stays -1 until DataPortal_Create or Fetch assigns the site license the token belongs to.
        ''' </summary>
        Private _SiteLicenseId As Integer = -1
        Public ReadOnly Property SiteLicenseId() As Integer
            Get
                Return _SiteLicenseId
            End Get
        End Property

        Private _ClientComputer As String = String.Empty
        Public ReadOnly Property ClientComputer() As String
            Get
                Return _ClientComputer
            End Get
        End Property

        Private _UserName As String = String.Empty
        Public ReadOnly Property UserName() As String
            Get
                Return _UserName
            End Get
        End Property

        ''' <summary>
        ''' The operating system process id of the process holding the token. It is -1 until the
        ''' token is created or fetched.
        ''' </summary>
        Private _ProcessId As Integer = -1
        Public ReadOnly Property ProcessId() As Integer
            Get
                Return _ProcessId
            End Get
        End Property


        ''' <summary>
        ''' returns the company database name
        ''' </summary>
        Private _databaseName As String = String.Empty
        Public ReadOnly Property DatabaseName() As String
            Get
                Return _databaseName
            End Get
        End Property

        ''' <summary>
        ''' returns the company server name
        ''' </summary>
        Private _serverName As String = String.Empty
        Public ReadOnly Property ServerName() As String
            Get
                Return _serverName
            End Get
        End Property

        ''' <summary>
        ''' Set to the moment of construction. A new token therefore carries the creation time as
        ''' its expiry unless a caller sets ExpiryDateTime before saving.
        ''' </summary>
        Private _ExpiryDateTime As DateTime = DateTime.Now

        ''' <summary>
        ''' The one writable property. Its setter calls PropertyHasChanged, which in CSLA marks the
        ''' object dirty, and that is what lets DataPortal_Update send the new expiry.
        ''' </summary>
        Public Property ExpiryDateTime() As DateTime
            Get
                Return _ExpiryDateTime
            End Get
            Set(ByVal value As DateTime)

                If Not (_ExpiryDateTime.Date.Equals(value)) Then
                    _ExpiryDateTime = value
                    PropertyHasChanged("ExpiryDateTime")
                End If

            End Set
        End Property

#End Region

#Region "Class overrides"

        ''' <summary>
        ''' this is the database identifier, we override this because our identifier is of type integer
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            ' CSLA uses this value as the object's identity. It is -1 on a fresh instance and
            ' becomes the database id after insert or fetch.
            Return _Id
        End Function


#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Builds a new, unsaved token for the given site license. The token id in the criteria is
        ''' 0 because DataPortal_Create does not use it.
        ''' </summary>
        Public Shared Function NewOnlineUserLicenseToken(ByVal SiteLicenseId As Integer) As OnlineUserLicenseToken
            Return DataPortal.Create(Of OnlineUserLicenseToken)(New Criteria(0, SiteLicenseId))
        End Function

        ''' <summary>
        ''' Loads the token for the given site license. The match also uses the caller's user name,
        ''' machine name and process id, so this returns only the current process's own token and
        ''' throws DoesNotExistException when there is none.
        ''' </summary>
        Public Shared Function GetOnlineUserLicenseToken(ByVal SiteLicenseId As Integer) As OnlineUserLicenseToken
            Return DataPortal.Fetch(Of OnlineUserLicenseToken)(New Criteria(0, SiteLicenseId))
        End Function

        ''' <summary>
        ''' Deletes by token id alone. It goes straight to DataPortal_Delete, which has no
        ''' Transactional attribute of its own.
        ''' </summary>
        Public Shared Sub DeleteOnlineUserLicenseToken(ByVal OnlineUserLicenseTokenId As Integer)
            DataPortal.Delete(New Criteria(OnlineUserLicenseTokenId, 0))
        End Sub

        ''' <summary>
        ''' Private so that CSLA can build the object while callers must go through the shared
        ''' factory methods.
        ''' </summary>
        Private Sub New()
            '' require use of factory methods
        End Sub

#End Region

#Region "Data Access Portal calls"

        ''' <summary>
        ''' RunLocal keeps this method on the calling machine, so the computer name, principal and
        ''' process id are the client's and not an application server's.
        ''' </summary>
        <RunLocal()>
        Private Sub DataPortal_Create(ByVal criteria As Criteria)

            ' create a OnlineUserLicenseTokenId
            _Id = GetNextId()

            _SiteLicenseId = criteria.SiteLicenseId

            ' The machine name, user name and process id set here are the same values
            ' DataPortal_Fetch later sends to find this token again.
            _ClientComputer = My.Computer.Name

            _UserName = Principal.CurrentPrincipal.UserName

            _ProcessId = Process.GetCurrentProcess.Id

            ' Copies the company database and server names from the shared Database settings at
            ' create time. Later changes to those settings do not reach an existing token.
            _databaseName = Database.CompanyDatabaseName

            _serverName = Database.CompanyServerName

        End Sub

        ''' <summary>
        ''' Reads only the first row of the result. An empty result throws DoesNotExistException,
        ''' and any further rows are ignored.
        ''' </summary>
        Private Overloads Sub Fetch(ByVal dr As ExtendedSafeDataReader)

            'unable to retrieve data
            If Not dr.Read() Then
                '' throw exception if unable to read data
                Throw New DoesNotExistException(Me.GetType)
            End If

            With dr

                _Id = .GetInteger("OnlineUserLicenseTokenId")
                _SiteLicenseId = Convert.ToInt32(.GetInteger("SiteLicenseId"))
                _ClientComputer = .GetString("ClientComputer")
                _UserName = .GetString("UserName")
                _ProcessId = .GetInteger("ProcessId")
                _ExpiryDateTime = .GetSmartDate("ExpiryDateTime")
                _databaseName = .GetString("DatabaseName")
                _serverName = .GetString("ServerName")
                _CreationDateTime = .GetSmartDate("CreationDateTime")
                _CreatedBy = .GetString("CreatedBy")
                _LastModifiedDateTime = .GetSmartDate("LastModifiedDateTime")
                _LastModifiedBy = .GetString("LastModifiedBy")

            End With

        End Sub

        ''' <summary>
        ''' Looks up the current process's token through the getOnlineUserLicenseToken stored
        ''' procedure on the common connection.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using connection = ConnectionManager.GetCommonManager

                Using command = connection.Connection.CreateCommand


                    command.CommandType = CommandType.StoredProcedure

                    command.CommandText = "getOnlineUserLicenseToken"

                    With command.Parameters

                        ' These four values act together as the lookup key. A token made by
                        ' another process, computer or user is not found, even under the same site
                        ' license.
                        .AddWithValue("@UserName", Principal.CurrentPrincipal.UserName)

                        .AddWithValue("@ClientComputer", My.Computer.Name)

                        .AddWithValue("@ProcessId", Process.GetCurrentProcess.Id)

                        .AddWithValue("@SiteLicenseId", criteria.SiteLicenseId)

                    End With


                    ' The reader is disposed as soon as Fetch returns, so Fetch must copy every
                    ' value it needs.
                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)

                        Fetch(dr)

                    End Using


                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Runs when a new token is saved. The TransactionScope attribute makes CSLA wrap this call
        ''' in a System.Transactions scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            Using connection = ConnectionManager.GetCommonManager

                Using command = connection.Connection.CreateCommand

                    command.CommandText = "addOnlineUserLicenseToken"
                    command.CommandType = CommandType.StoredProcedure

                    With command.Parameters

                        ' Output parameter. The stored procedure writes the new token id into it,
                        ' and the id is read after ExecuteNonQuery.
                        Dim id As New SqlParameter(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.ID, SqlDbType.Int) With {.Direction = ParameterDirection.Output}
                        .Add(id)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.SITE_LICENSE_ID, _SiteLicenseId)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.CLIENT_COMPUTER, _ClientComputer)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.USER_NAME, _UserName)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.PROCESS_ID, _ProcessId)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.EXPIRY_DATE_TIME, _ExpiryDateTime)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.DATABASE_NAME, _databaseName)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.SERVER_NAME, _serverName)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.CREATED_BY, _CreatedBy)

                        ' Output parameter for the server-side timestamp. It becomes both the
                        ' creation time and the last-modified time.
                        Dim lmd As SqlParameter = New SqlParameter(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.LAST_MODIFIED_DATE_TIME, SqlDbType.DateTime) With {.Direction = ParameterDirection.Output}
                        .Add(lmd)

                        command.ExecuteNonQuery()

                        ' These output values can only be read after ExecuteNonQuery has run.
                        ' Reading them earlier would give no database values.
                        _Id = id.Value
                        _CreationDateTime = New SmartDate(DirectCast(lmd.Value, DateTime))
                        ' A freshly inserted row has not been modified, so its last-modified time
                        ' is the same as its creation time.
                        _LastModifiedDateTime = _CreationDateTime

                    End With

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Saves a changed expiry. Only the id, expiry and modifier are sent, because the other
        ''' fields cannot change after create.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()

            ' A clean object skips the database call, so saving an unchanged token does nothing
            ' here.
            If Not Me.IsDirty Then Exit Sub

            Using connection = ConnectionManager.GetCommonManager

                Using command = connection.Connection.CreateCommand

                    command.CommandText = "updateOnlineUserLicenseToken"
                    command.CommandType = CommandType.StoredProcedure

                    With command.Parameters

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.ID, _Id)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.EXPIRY_DATE_TIME, _ExpiryDateTime)

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.LAST_MODIFIED_BY, Principal.CurrentPrincipal.UserName)

                        Dim lmd As SqlParameter = New SqlParameter(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.LAST_MODIFIED_DATE_TIME, SqlDbType.DateTime) With {.Direction = ParameterDirection.Output}
                        .Add(lmd)

                        command.ExecuteNonQuery()

                        ' The local modifier field is updated only after the stored procedure has
                        ' succeeded, so a failed call leaves it as it was.
                        _LastModifiedBy = Principal.CurrentPrincipal.UserName

                        _LastModifiedDateTime = New SmartDate(DirectCast(lmd.Value, DateTime))

                    End With

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Runs when a token marked for deletion is saved. It reuses DataPortal_Delete inside this
        ''' method's transaction scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_DeleteSelf()

            ' Nothing passed as an Integer becomes 0. Only the token id is needed for a delete.
            DataPortal_Delete(New Criteria(_Id, Nothing))

        End Sub

        ''' <summary>
        ''' Removes the row by token id through the deleteOnlineUserLicenseToken procedure. The site
        ''' license id in the criteria is not used.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)

            Using connection = ConnectionManager.GetCommonManager

                Using command = connection.Connection.CreateCommand

                    command.CommandType = CommandType.StoredProcedure

                    command.CommandText = "deleteOnlineUserLicenseToken"

                    With command.Parameters

                        .AddWithValue(OnlineUserLicenseToken.CONSTANTS.SP_PARAMS.ID, criteria.OnlineUserLicenseTokenId)

                    End With

                    command.ExecuteNonQuery()

                End Using

            End Using

        End Sub

#End Region


#Region "Criteria"

        ''' <summary>
        ''' Carries either a token id or a site license id. The factories pass 0 for whichever one
        ''' the data portal method does not read.
        ''' </summary>
        <Serializable()>
        Private Class Criteria

            Private _OnlineUserLicenseTokenId As Integer
            Public ReadOnly Property OnlineUserLicenseTokenId() As Integer
                Get
                    Return _OnlineUserLicenseTokenId
                End Get
            End Property

            Private _SiteLicenseId As Integer
            Public ReadOnly Property SiteLicenseId() As Integer
                Get
                    Return _SiteLicenseId
                End Get
            End Property


            Public Sub New(ByVal OnlineUserLicenseTokenId As Integer, _
                           ByVal SiteLicenseId As Integer _
                          )

                _OnlineUserLicenseTokenId = OnlineUserLicenseTokenId

                _SiteLicenseId = SiteLicenseId

            End Sub

        End Class

#End Region

#Region "Constants"

        ''' <summary>
        ''' Shared names for stored procedures, parameters and columns, kept so that callers and
        ''' LoggedInUserInfo use the same spellings.
        ''' </summary>
        Public Class CONSTANTS

            Public Class STORED_PROCS

                Private Const PROC As String = "OnlineUserLicenseToken"

                Public Const FETCH As String = "getOnlineUserLicenseToken"
                Public Const INSERT As String = "addOnlineUserLicenseToken"
                Public Const DELETE As String = "deleteOnlineUserLicenseToken"
                Public Const UPDATE As String = "updateOnlineUserLicenseToken"

            End Class

            Public Class SP_PARAMS

                ''' <summary>
                ''' Prefix added to the parameter names below that are built from it.
                ''' </summary>
                Private Const PARAM As String = "@"

                Public Const ID As String = PARAM & "OnlineUserLicenseTokenId"
                Public Const SITE_LICENSE_ID As String = PARAM & "SiteLicenseId"
                Public Const CLIENT_COMPUTER As String = PARAM & "ClientComputer"
                Public Const USER_NAME As String = PARAM & "UserName"
                Public Const PROCESS_ID As String = PARAM & "ProcessId"
                Public Const EXPIRY_DATE_TIME As String = PARAM & "ExpiryDateTime"
                Public Const DATABASE_NAME As String = PARAM & "DatabaseName"
                Public Const SERVER_NAME As String = PARAM & "ServerName"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_DATE_TIME As String = "LastModifiedDateTime"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATION_DATE_TIME As String = "CreationDateTime"

            End Class

            ''' <summary>
            ''' Result set column names. LoggedInUserInfo.Child_Fetch reads its columns through
            ''' these constants.
            ''' </summary>
            Public Class DB_FIELDS

                Public Const ID As String = "OnlineUserLicenseTokenId"
                Public Const SITE_LICENSE_ID As String = "SiteLicenseId"
                Public Const CLIENT_COMPUTER As String = "ClientComputer"
                Public Const USER_NAME As String = "UserName"
                Public Const PROCESS_ID As String = "ProcessId"
                Public Const EXPIRY_DATE_TIME As String = "ExpiryDateTime"
                Public Const DATABASE_NAME As String = "DatabaseName"
                Public Const SERVER_NAME As String = "ServerName"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_DATE_TIME As String = "LastModifiedDateTime"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATION_DATE_TIME As String = "CreationDateTime"

            End Class

        End Class


#End Region

    End Class

End Namespace
