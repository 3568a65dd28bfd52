' Read-only summary of one role, built from a reader row that the caller has already positioned;
' it never opens a connection itself. Along with id, title and description it carries the
' system-role flag, so a listing can show which roles are protected from deletion.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Admin

    <Serializable()> _
    Public Class RoleInfo

        Inherits CalvefenReadOnlyBase(Of RoleInfo)

#Region " Business Methods "

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Title As String
        Public ReadOnly Property Title() As String
            Get
                Return _Title
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _systemRole As Boolean
        Public ReadOnly Property SystemRole() As Boolean
            Get
                Return _systemRole
            End Get
        End Property

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The caller's reader is passed as the fetch criteria, so it must already be on the row to
        ''' read, and advancing it stays the caller's job.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As RoleInfo

            Return DataPortal.Fetch(Of RoleInfo)(dr)

        End Function

#End Region

#Region " Constructor "

        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The row must contain RoleId, Title, Description and IsSystemRole; no other column is
        ''' read.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr

                _Id = .GetInteger("RoleId")
                _Title = .GetString("Title")
                _Description = .GetString("Description")
                _systemRole = .GetBoolean("IsSystemRole")

            End With

        End Sub

#End Region


    End Class

End Namespace
