Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.FixedAssets
''' <summary>
''' Provides access to property type lookup data.
''' </summary>
<Serializable()> _
Public NotInheritable Class PropertyTypeLookupInfo
    Inherits CalvefenReadOnlyBase(Of PropertyTypeLookupInfo)
    Implements IComboCheckedList

#Region "Business Methods"

#Region "Properties"
    ''' <summary>
    ''' Assigned only by Child_Fetch. Every property is read-only, so an item holds one row's values
    ''' and never changes afterwards.
    ''' </summary>
    Private _Id As Integer

    ''' <summary>
    '''  Identifies the property type. 
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property

    Private _Description As String
    ''' <summary>
    ''' Description of the property type.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _Description
        End Get
    End Property

    Private _Code As String
    ''' <summary>
    ''' Property type code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _Code
        End Get
    End Property

    Private _Active As Boolean
    ''' <summary>
    ''' Indicates whether this property type is currently active in the system.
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
    ''' <returns>A PropertyTypeLookupInfo object.</returns>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As PropertyTypeLookupInfo
        ' Works on the reader's current row. Read must already have returned True, and the reader
        ' must not move before this returns.
        Return DataPortal.FetchChild(Of PropertyTypeLookupInfo)(dr)
    End Function
#End Region

#Region "Data Access"
    ''' <summary>
    ''' Column names must match those selected in PropertyTypeLookupInfoList. A name changed in one
    ''' place must be changed in the other.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("PropertyTypeId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With
    End Sub
#End Region

#End Region

End Class
End Namespace
