' A lightweight read-only area row with plain backing fields, built by a list from the reader's
' current row. GetObject goes through the child data portal to Child_Fetch, which copies the
' AreaId, Code, Description and IsActive columns.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

<Serializable()>
Public NotInheritable Class AreaInfo
    Inherits CalvefenReadOnlyBase(Of AreaInfo)

#Region " Business Methods "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code As String
        Get
            Return _Code
        End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description As String
        Get
            Return _Description
        End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active As Boolean
        Get
            Return _Active
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' prevents public scope
    End Sub

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AreaInfo
        Return DataPortal.FetchChild(Of AreaInfo)(dr)
    End Function

    ''' <summary>
    ''' The reader must already be positioned on a row, since no Read is called here; the owning
    ''' list advances it.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("AreaId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With
    End Sub

#End Region


End Class

End Namespace
