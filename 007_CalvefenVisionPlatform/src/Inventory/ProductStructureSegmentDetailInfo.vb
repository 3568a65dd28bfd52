' Read-only view of one product-structure segment, filled from the current row of a data reader by
' GetObject and Child_Fetch. The segment id, separator and sort order are stored as registered
' properties. The structure type id is kept in a plain field, and the structure type details and
' that type's structures are fetched from it only when first read.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Inventory
<Serializable()> _
Public NotInheritable Class ProductStructureSegmentDetailInfo
    Inherits CalvefenReadOnlyBase(Of ProductStructureSegmentDetailInfo)

#Region "Types"

#End Region

#Region "Fields"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As ProductStructureSegmentDetailInfo) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _SeparatorProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As ProductStructureSegmentDetailInfo) c.Separator)
    Public ReadOnly Property Separator As String
        Get
            Return GetProperty(_SeparatorProperty)
        End Get
    End Property

    Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As ProductStructureSegmentDetailInfo) c.SortOrder)
    Public ReadOnly Property SortOrder As Integer
        Get
            Return GetProperty(_SortOrderProperty)
        End Get
    End Property

    ''' <summary>
    ''' Not a registered property. Child_Fetch sets it, and it is the key for both lazy loads below.
    ''' </summary>
    Private _StructureTypeId As Integer
    Private Shared ReadOnly _StructureTypeProperty As PropertyInfo(Of StructureTypeDetailInfo) = RegisterProperty(Function(c As ProductStructureSegmentDetailInfo) c.StructureType)
    Public ReadOnly Property StructureType As StructureTypeDetailInfo
        Get
            ' The first read fetches the details by _StructureTypeId and caches them in the field
            ' manager; later reads return the cached object without another fetch.
            If Not FieldManager.FieldExists(_StructureTypeProperty) Then
                LoadProperty(_StructureTypeProperty, StructureTypeDetailInfo.GetObject(_StructureTypeId))
            End If
            Return GetProperty(_StructureTypeProperty)
        End Get
    End Property

    Private Shared ReadOnly _StructuresProperty As PropertyInfo(Of StructureInfoList) = RegisterProperty(Function(c As ProductStructureSegmentDetailInfo) c.Structures)
    Public ReadOnly Property Structures As StructureInfoList
        Get
            If Not FieldManager.FieldExists(_StructuresProperty) Then
                ' The list is keyed by the structure type id, not by this segment, so segments
                ' that share a type get lists with the same content.
                LoadProperty(_StructuresProperty, StructureInfoList.GetList(_StructureTypeId))
            End If
            Return GetProperty(_StructuresProperty)
        End Get
    End Property

#End Region

#Region "Methods"

#Region "Private"

#End Region

#End Region

#Region "Factory Methods"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads whatever row dr is positioned on, so the caller must already have called Read and got
    ''' True.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductStructureSegmentDetailInfo
        Return DataPortal.FetchChild(Of ProductStructureSegmentDetailInfo)(dr)
    End Function

#End Region

#Region "Data Access"

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            ' The row's ProductStructureSegmentId column becomes Id.
            LoadProperty(_IdProperty, .GetInteger("ProductStructureSegmentId"))
            LoadProperty(_SeparatorProperty, .GetString("Separator"))
            LoadProperty(_SortOrderProperty, .GetInteger("SortOrder"))
            _StructureTypeId = .GetInteger("StructureTypeId")
        End With

    End Sub

#End Region

End Class
End Namespace
