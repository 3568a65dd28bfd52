' Read-only summary of one reminder row, filled through the child data portal from the current row
' of a data reader supplied by its caller. Besides copying the row's columns, it resolves the
' assigned user's display name at load time. Each loaded item with a positive user id therefore
' makes its own name lookup.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common


    ''' <summary>
    ''' General info on a reminder object
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ReminderInfo
        Inherits CalvefenReadOnlyBase(Of ReminderInfo)

#Region " Business Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _description As String
        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property

        Private _dueDate As Date
        Public Property DueDate() As Date
            Get
                Return _dueDate
            End Get
            Set(ByVal value As Date)
                _dueDate = value
            End Set
        End Property

        Private _assignedUserId As Integer
        Public Property AssignedUserId() As Integer
            Get
                Return _assignedUserId
            End Get
            Set(ByVal value As Integer)
                _assignedUserId = value
            End Set
        End Property

        Private _assignedUser As String
        Public ReadOnly Property AssignedUser() As String
            Get
                Return _assignedUser
            End Get
        End Property

        Private _completed As Boolean
        Public Property Completed() As Boolean
            Get
                Return _completed
            End Get
            Set(ByVal value As Boolean)
                _completed = value
            End Set
        End Property
#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Reads only the reader's current row. The caller must already have advanced the reader
        ''' with Read and must not move it before this returns.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ReminderInfo
            Return DataPortal.FetchChild(Of ReminderInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Column names are fixed here, so the query feeding the reader must return ReminderId,
        ''' Description, IsComplete, DueDate and UserId.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("ReminderId")
                _description = .GetString("Description")
                _completed = .GetBoolean("IsComplete")
                _dueDate = .GetDateTime("DueDate")
                _assignedUserId = .GetInteger("UserId")
                ' A user id of zero or less means no specific user and is shown as All Users. A
                ' positive id such as 5 is resolved with User.GetUserName(5).
                If _assignedUserId > 0 Then
                    _assignedUser = User.GetUserName(_assignedUserId)
                Else
                    _assignedUser = "All Users"
                End If
            End With
        End Sub

#End Region

    End Class
End Namespace
