Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.FixedAssets
''' <summary>
''' Provides access to depreciation book lookup data.
''' </summary>
<Serializable()> _
Public NotInheritable Class DepreciationBookLookupInfo
    Inherits CalvefenReadOnlyBase(Of DepreciationBookLookupInfo)
    Implements IComboCheckedList

#Region "Properties"
    ''' <summary>
    ''' Fields are set only in Child_Fetch, and no property has a setter, so an item never changes
    ''' once it is built from its row.
    ''' </summary>
    Private _Id As Integer

    ''' <summary>
    '''  Identifies the depreciation book. 
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property

    Private _Description As String
    ''' <summary>
    ''' Description of the depreciation book.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _Description
        End Get
    End Property

    Private _Code As String
    ''' <summary>
    ''' Depreciation book code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _Code
        End Get
    End Property

    Private _Active As Boolean
    ''' <summary>
    ''' Indicates whether this depreciation book is currently active in the system.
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
    ''' <returns>A DepreciationBookLookupInfo object.</returns>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DepreciationBookLookupInfo
        ' Builds the item from the reader's current row. The caller must already have called Read
        ' and must not move the reader before this returns.
        Return DataPortal.FetchChild(Of DepreciationBookLookupInfo)(dr)
    End Function

#End Region

#Region "Data Access"
    ''' <summary>
    ''' These column names must stay in step with the column list selected in
    ''' DepreciationBookLookupInfoList.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("DepreciationBookId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With
    End Sub
#End Region


End Class
End Namespace
