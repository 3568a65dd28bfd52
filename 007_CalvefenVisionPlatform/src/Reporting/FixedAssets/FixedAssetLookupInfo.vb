Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.FixedAssets
''' <summary>
''' Provides access to fixed asset lookup data.
''' </summary>
<Serializable()> _
Public NotInheritable Class FixedAssetLookupInfo
    Inherits CalvefenReadOnlyBase(Of FixedAssetLookupInfo)
    Implements IComboCheckedList

#Region "Properties"
    ''' <summary>
    ''' Assigned only in Child_Fetch. All properties are read-only, so an item reflects a single row
    ''' and never changes after the fetch.
    ''' </summary>
    Private _Id As Integer

    ''' <summary>
    '''  Identifies the fixed asset. 
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property

    Private _Description As String
    ''' <summary>
    ''' Description of the fixed asset.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _Description
        End Get
    End Property

    Private _Code As String
    ''' <summary>
    ''' Fixed asset code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _Code
        End Get
    End Property

    Private _Active As Boolean
    ''' <summary>
    ''' Indicates whether this fixed asset is currently active in the system.
    ''' </summary>
    Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
        Get
            Return _Active
        End Get
    End Property

#End Region

#Region "Factory Methods"
    Private Sub New()
        ' force use of factory methods
    End Sub

    ''' <summary>
    ''' Creates an object from the given SafeDataReader.
    ''' </summary>
    ''' <param name="dr">The SafeDataReader to use.</param>
    ''' <returns>A FixedAssetLookupInfo object.</returns>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As FixedAssetLookupInfo
        ' Uses the reader's current row. Read must already have returned True, and the reader must
        ' not advance until this returns.
        Return DataPortal.FetchChild(Of FixedAssetLookupInfo)(dr)
    End Function
#End Region

#Region "Data Access"
    ''' <summary>
    ''' These names must match the columns selected in FixedAssetLookupInfoList. A column left out
    ''' of that SELECT cannot be read here.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("FixedAssetId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With
    End Sub
#End Region

End Class
End Namespace
