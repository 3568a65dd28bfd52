' Loads read-only snapshots of the online user license token rows so a caller can see who is
' currently holding a license. LoggedInUserInfoList.GetList runs one query on the common
' connection that returns every token row, unfiltered. It wraps each row in a LoggedInUserInfo
' child through the CSLA data portal, which calls Child_Fetch for that row. Column names come from
' OnlineUserLicenseToken.CONSTANTS.DB_FIELDS, so the two classes depend on the same table layout.
' Each item also builds a combined server and database label from two columns.
Imports System.Text
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Security
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Business
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core.Business.Attributes

Namespace Licensing

    ''' <summary>
    ''' One row of the online user license token table, held read-only. Its fields are filled only
    ''' by Child_Fetch and are never changed afterwards.
    ''' </summary>
    <Serializable()> _
    Public Class LoggedInUserInfo
        Inherits ReadOnlyBase(Of LoggedInUserInfo)

#Region "Private Variables"

        Private _Id As Integer
        Private _clientComputer As String
        Private _userName As String
        Private _processId As Integer
        Private _expiryDateTime As DateTime
        Private _createdDateTime As DateTime
        Private _createdBy As String
        Private _lastModifiedDateTime As DateTime
        Private _lastModifiedBy As String
        Private _companyDatabaseName As String
        Private _companyServerName As String
        ''' <summary>
        ''' A derived label that joins the server and database names. It is set at the end of
        ''' Child_Fetch and is not read from a column.
        ''' </summary>
        Private _company As String
#End Region

#Region "Business Methods"

        Public ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property ClientComputer() As String
            Get
                Return _clientComputer
            End Get
        End Property

        Public ReadOnly Property UserName() As String
            Get
                Return _userName
            End Get
        End Property

        Public ReadOnly Property ProcessId() As Integer
            Get
                Return _processId
            End Get
        End Property

        Public ReadOnly Property ExpiryDateTime() As DateTime
            Get
                Return _expiryDateTime
            End Get
        End Property

        Public ReadOnly Property CreatedDateTime() As DateTime
            Get
                Return _createdDateTime
            End Get
        End Property

        Public ReadOnly Property CreatedBy() As String
            Get
                Return _createdBy
            End Get
        End Property

        Public ReadOnly Property LastModifiedDateTime() As DateTime
            Get
                Return _lastModifiedDateTime
            End Get
        End Property

        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return _lastModifiedBy
            End Get
        End Property

        ''' <summary>
        ''' returns the database name for the parent company of the logged user info
        ''' </summary>
        Public ReadOnly Property CompanyDatabaseName() As String
            Get
                Return _companyDatabaseName
            End Get
        End Property

        ''' <summary>
        ''' returns the server name for the parent company of the logged user info
        ''' </summary>
        Public ReadOnly Property CompanyServerName() As String
            Get
                Return _companyServerName
            End Get
        End Property

        Public ReadOnly Property Company() As String
            Get
                Return _company
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Lets the CSLA data portal build the child so that Child_Fetch runs for the row the
        ''' reader is currently on. The caller must already have called Read, and this method does
        ''' not move the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LoggedInUserInfo

            Return DataPortal.FetchChild(Of LoggedInUserInfo)(dr)

        End Function

        ''' <summary>
        ''' Kept private so that instances come only through GetObject and the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region "Data Access Portal"

        ''' <summary>
        ''' Copies the current reader row into the fields. Most column names come from DB_FIELDS, so
        ''' renaming a column there changes what this method reads.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr

                _Id = .GetInteger(OnlineUserLicenseToken.CONSTANTS.DB_FIELDS.ID)
                _clientComputer = .GetString(OnlineUserLicenseToken.CONSTANTS.DB_FIELDS.CLIENT_COMPUTER)
                _userName = .GetString(OnlineUserLicenseToken.CONSTANTS.DB_FIELDS.USER_NAME)
                _processId = .GetInteger(OnlineUserLicenseToken.CONSTANTS.DB_FIELDS.PROCESS_ID)
                _expiryDateTime = .GetDateTime(OnlineUserLicenseToken.CONSTANTS.DB_FIELDS.EXPIRY_DATE_TIME)
                _createdDateTime = .GetDateTime(OnlineUserLicenseToken.CONSTANTS.DB_FIELDS.CREATION_DATE_TIME)
                _createdBy = .GetString(OnlineUserLicenseToken.CONSTANTS.DB_FIELDS.CREATED_BY)
                _lastModifiedDateTime = .GetDateTime(OnlineUserLicenseToken.CONSTANTS.DB_FIELDS.LAST_MODIFIED_DATE_TIME)
                _lastModifiedBy = .GetString(OnlineUserLicenseToken.CONSTANTS.DB_FIELDS.LAST_MODIFIED_BY)
                ' These two literal column names are the same text as DB_FIELDS.DATABASE_NAME and
                ' DB_FIELDS.SERVER_NAME.
                _companyDatabaseName = .GetString("DatabaseName")
                _companyServerName = .GetString("ServerName")
                ' Replaces each backslash in the server name with a dot, then appends a dot and
                ' the database name. For example, a server of "SRV\INST" and a database of "Sales"
                ' give "SRV.INST.Sales". This line depends on _companyServerName already being set
                ' on the line above.
                _company = _companyServerName.Replace("\", ".") & "." & _companyDatabaseName

            End With

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only CSLA list of LoggedInUserInfo items, one item per token row, in the order the
    ''' query returns them.
    ''' </summary>
    <Serializable()> _
    Public Class LoggedInUserInfoList
        Inherits ReadOnlyListBase(Of LoggedInUserInfoList, LoggedInUserInfo)

#Region "Factory Methods"

        ''' <summary>
        ''' we get all the list of online users on the server and filter the results up on the client
        ''' </summary>
        Public Shared Function GetList() As LoggedInUserInfoList
            ' Runs DataPortal_Fetch. Any filtering by user, computer or company is left to the
            ' caller.
            Return DataPortal.Fetch(Of LoggedInUserInfoList)()
        End Function

        Private Sub New()

        End Sub

#End Region


#Region "Data Access"

        ''' <summary>
        ''' Fills the list from the token table. The list is unlocked before adding and locked again
        ''' afterwards, because a read-only CSLA list rejects Add.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            Me.IsReadOnly = False

            ' Stops a ListChanged event from firing for each added row, so bound views do not
            ' refresh once per item during the load.
            Me.RaiseListChangedEvents = False

            Using connection = ConnectionManager.GetCommonManager

                Using command = connection.Connection.CreateCommand

                    command.CommandType = CommandType.Text

                    ' Selects every column because Child_Fetch reads columns by name. An empty
                    ' table leaves the list empty.
                    command.CommandText = "SELECT * FROM [dbo].[OnlineUserLicenseTokens]"

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)

                        Do While dr.Read

                            Me.Add(LoggedInUserInfo.GetObject(dr))

                        Loop

                    End Using

                End Using

            End Using

            ' Locks the list again and turns change events back on, so after loading the list
            ' looks read-only and bindable to consumers.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class


End Namespace
