Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.FixedAssets
''' <summary>
''' Provides access to location lookup data.
''' </summary>
<Serializable()> _
Public NotInheritable Class LocationLookupInfo
    Inherits CalvefenReadOnlyBase(Of LocationLookupInfo)
    Implements IComboCheckedList

#Region "Business Methods"

#Region "Properties"

    ''' <summary>
    ''' Filled only in Child_Fetch. The properties have no setters, so a location item never changes
    ''' after it is read.
    ''' </summary>
    Private _Id As Integer

    ''' <summary>
    '''  Identifies the location. 
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property

    Private _Description As String
    ''' <summary>
    ''' Description of the location.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _Description
        End Get
    End Property

    Private _Code As String
    ''' <summary>
    ''' Location code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _Code
        End Get
    End Property

    Private _Active As Boolean
    ''' <summary>
    ''' Indicates whether this location is currently active in the system.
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
    ''' <returns>A LocationLookupInfo object.</returns>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LocationLookupInfo
        ' Reads the current row of the reader. The caller must have called Read and must not
        ' advance the reader until this returns.
        Return DataPortal.FetchChild(Of LocationLookupInfo)(dr)
    End Function

#End Region


#Region "Data Access"
    ''' <summary>
    ''' These column names must stay in step with the SELECT in LocationLookupInfoList. Each value
    ''' is read by name, not by position.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("LocationId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With
    End Sub
#End Region


#End Region

End Class
End Namespace
