' Represents one depreciation method as a read-only item built from the current row of an open
' data reader, holding only its key, code, description, and active and system flags. The list that
' runs the query calls GetObject for each row it reads. The child data portal then calls
' Child_Fetch, which copies the columns into plain private fields rather than registered
' properties.
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets

<Serializable()> _
Public NotInheritable Class DepreciationMethodInfo
    Inherits Core.CalvefenReadOnlyBase(Of DepreciationMethodInfo)

#Region " Business Methods "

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

    Private _System As Boolean
    Public ReadOnly Property System() As Boolean
        Get
            Return _System
        End Get
    End Property

#End Region

#Region " Shared Methods "

    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As DepreciationMethodInfo
        Return Csla.DataPortal.FetchChild(Of DepreciationMethodInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the reader's current row without advancing it, so the caller must have called Read
    ''' first; the column names must match those of the depreciation method table.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("DepreciationMethodId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _active = .GetBoolean("IsActive")
            _System = .GetBoolean("IsSystem")
        End With
    End Sub

#End Region

#Region " Guard Property Values "


#End Region

    Private Sub New()
    End Sub

End Class

End Namespace
