' Lightweight read-only Location item, built through GetObject from a reader row supplied by a
' containing list. Child_Fetch copies the LocationId, Code, Description and IsActive columns of
' the current row into plain fields, so the caller must have positioned the reader first.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
''' <summary>
''' LocationInfo.
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public NotInheritable Class LocationInfo
    Inherits CalvefenReadOnlyBase(Of LocationInfo)

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Read from the LocationId column.
    ''' </summary>
    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
        Get

            Return _Id
        End Get
    End Property

    Private _code As String
    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property

    Private _description As String
    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property

    Private _active As Boolean
    Public ReadOnly Property Active() As Boolean
        Get
            Return _active
        End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so that items come only through GetObject.
    ''' </summary>
    Private Sub New()
        'Use Factory methods.
    End Sub

    ''' <summary>
    ''' Gets Locations
    ''' </summary>
    ''' <param name="dr">The data reader.</param>
    ''' <returns>A reference to the fetched <see cref="LocationInfo" /> object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LocationInfo
        ' FetchChild hands the reader to Child_Fetch, which reads the current row without
        ' advancing it.
        Return DataPortal.FetchChild(Of LocationInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads Locations
    ''' </summary>
    ''' <param name="edr">The data reader.</param>
    ''' <remarks></remarks>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            Me._Id = .GetInteger("LocationId")
            Me._code = .GetString("Code")
            Me._description = .GetString("Description")
            ' The active flag comes from the IsActive column.
            Me._active = .GetBoolean("IsActive")
        End With

    End Sub

#End Region

End Class
End Namespace
