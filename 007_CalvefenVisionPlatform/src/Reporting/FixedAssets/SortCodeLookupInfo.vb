Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.FixedAssets
''' <summary>
''' Provides access to sort code data.
''' </summary>
<Serializable()> _
Public NotInheritable Class SortCodeLookupInfo
    Inherits CalvefenReadOnlyBase(Of SortCodeLookupInfo)
    Implements IComboCheckedList

#Region "Properties"

    Private _Id As Integer

    ''' <summary>
    '''  Identifies the sort code. 
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property

    Private _code As String
    ''' <summary>
    ''' Sort code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _code
        End Get
    End Property

    Private _description As String
    ''' <summary>
    ''' Description of the sort code.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _description
        End Get
    End Property

    ''' <summary>
    ''' Always True, because only sort codes with FixedAssetActive = 1 are loaded. The placeholder
    ''' is treated as active as well.
    ''' </summary>
    Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Factory Methods"
    Private Sub New()
        ' force use of factory methods
    End Sub

    ''' <summary>
    ''' Placeholder for choosing no sort code. It is built directly rather than through the data
    ''' portal, with Id -1 and "(None)" as both its code and description.
    ''' </summary>
    Friend Shared Function NewObject() As SortCodeLookupInfo
        Return New SortCodeLookupInfo() With
               {
                   ._Id = -1,
                   ._code = "(None)",
                   ._description = "(None)"
               }
    End Function

    ''' <summary>
    ''' Creates an object from the given SafeDataReader.
    ''' </summary>
    ''' <param name="edr">The SafeDataReader to use.</param>
    ''' <returns>A SortCodeLookupInfo object.</returns>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SortCodeLookupInfo
        ' Reads the reader's current row. Read must already have returned True, and the reader
        ' must stay on that row until this returns.
        Return DataPortal.FetchChild(Of SortCodeLookupInfo)(edr)
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' No active flag is read here. Active is fixed in its property instead, and these three names
    ''' must match the SortCodeLookupInfoList SELECT.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("SortCodeId")
            _code = .GetString("Code")
            _description = .GetString("Description")
        End With
    End Sub
#End Region

End Class
End Namespace
