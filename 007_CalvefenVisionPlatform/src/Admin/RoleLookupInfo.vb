' Minimal role item holding only id and title, filled from a reader row supplied by
' RoleLookupInfoList. It runs no query of its own.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Admin

    <Serializable()> _
    Public Class RoleLookupInfo

        Inherits CalvefenReadOnlyBase(Of RoleLookupInfo)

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

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The reader must already be positioned on a row; this object never calls Read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As RoleLookupInfo

            Return DataPortal.Fetch(Of RoleLookupInfo)(dr)

        End Function

#End Region

#Region " Constructor "

        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Only RoleId and Title are read, so other columns in the row, such as IsSystemRole from
        ''' the list's query, are ignored.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr

                _Id = .GetInteger("RoleId")
                _Title = .GetString("Title")

            End With

        End Sub

#End Region

    End Class

End Namespace
