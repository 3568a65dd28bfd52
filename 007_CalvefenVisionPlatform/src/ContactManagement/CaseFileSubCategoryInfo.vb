Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace ContactManagement
''' <summary>
''' Read-only row of [crm].[CaseFileSubCategory].
''' </summary>
<Serializable()> _
Public NotInheritable Class CaseFileSubCategoryInfo
    Inherits CalvefenReadOnlyBase(Of CaseFileSubCategoryInfo)

#Region "Business Properties"
    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String
        Get
            Return _Code
        End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    Private _IsActive As Boolean
    Public ReadOnly Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
    End Property
#End Region

#Region "Factory Methods"

    Private Sub New()
        ' prevent direct creation
    End Sub

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CaseFileSubCategoryInfo
        Return DataPortal.FetchChild(Of CaseFileSubCategoryInfo)(dr)
    End Function

#End Region

#Region "Data Access"

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("CaseFileSubCategoryId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _IsActive = .GetBoolean("IsActive")
        End With
    End Sub

#End Region

End Class
End Namespace
