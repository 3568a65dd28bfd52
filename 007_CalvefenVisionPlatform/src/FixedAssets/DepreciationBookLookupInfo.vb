Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

    ''' <summary>
    ''' Short lookup for a depreciation book: Id, Code and Description.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class DepreciationBookLookupInfo
        Inherits CalvefenReadOnlyBase(Of DepreciationBookLookupInfo)
        Implements ILookupInfo

        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id
        Public ReadOnly Property Code As String Implements ILookupInfo.Code
        Public ReadOnly Property Description As String Implements ILookupInfo.Description

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DepreciationBookLookupInfo
            Return DataPortal.FetchChild(Of DepreciationBookLookupInfo)(dr)
        End Function

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            _Id = dr.GetInteger("DepreciationBookId")
            _Code = dr.GetString("Code")
            _Description = dr.GetString("Description")
        End Sub

    End Class

End Namespace
