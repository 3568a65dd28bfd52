Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.FixedAssets
''' <summary>
''' Provides access to fixed asset group lookup data.
''' </summary>
<Serializable()> _
Public NotInheritable Class FixedAssetGroupLookupInfo
    Inherits CalvefenReadOnlyBase(Of FixedAssetGroupLookupInfo)
    Implements IComboCheckedList

#Region " Business Methods "

#Region "Properties"
    ''' <summary>
    ''' Set only by Child_Fetch. No property has a setter, so an item is fixed once it is read from
    ''' its row.
    ''' </summary>
    Private _Id As Integer

    ''' <summary>
    '''  Identifies the fixed asset group. 
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property

    Private _description As String
    ''' <summary>
    ''' Description of the fixed asset group.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _description
        End Get
    End Property

    Private _code As String
    ''' <summary>
    ''' Fixed asset group code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _code
        End Get
    End Property

    Private _active As Boolean
    ''' <summary>
    ''' Indicates whether this fixed asset group is currently active in the system.
    ''' </summary>
    Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
        Get
            Return _active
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
    ''' <returns>A FixedAssetGroupLookupInfo object.</returns>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As FixedAssetGroupLookupInfo
        ' Reads from the reader's current row, so Read must have returned True. The reader must
        ' stay on that row until this call ends.
        Return DataPortal.FetchChild(Of FixedAssetGroupLookupInfo)(dr)
    End Function
#End Region

#Region "Data Access"
    ''' <summary>
    ''' Columns are read by name, not position. The names must match the SELECT in
    ''' FixedAssetGroupLookupInfoList.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("FixedAssetGroupId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _active = .GetBoolean("IsActive")
        End With
    End Sub
#End Region

#End Region

End Class
End Namespace
