Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.FixedAssets
''' <summary>
''' Provides access to insurance type lookup data.
''' </summary>
<Serializable()> _
Public NotInheritable Class InsuranceTypeLookupInfo
    Inherits CalvefenReadOnlyBase(Of InsuranceTypeLookupInfo)
    Implements IComboCheckedList

#Region "Properties"
    ''' <summary>
    ''' Only Child_Fetch sets the fields. No property has a setter, so an item stays as read from
    ''' its row.
    ''' </summary>
    Private _Id As Integer

    ''' <summary>
    '''  Identifies the insurance type. 
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property

    Private _Code As String
    ''' <summary>
    ''' Insurance type code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _Code
        End Get
    End Property

    Private _Description As String
    ''' <summary>
    ''' Description of the insurance type.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _Description
        End Get
    End Property

    Private _Active As Boolean
    ''' <summary>
    ''' Indicates whether this insurance type is currently active in the system.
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
    ''' <returns>An InsuranceTypeLookupInfo object.</returns>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As InsuranceTypeLookupInfo
        ' Builds the item from the row the reader is on. Read must already have returned True, and
        ' the reader must stay on that row during the call.
        Return DataPortal.FetchChild(Of InsuranceTypeLookupInfo)(dr)
    End Function
#End Region

#Region "Data Access"
    ''' <summary>
    ''' Column names must match those selected in InsuranceTypeLookupInfoList. Values are read by
    ''' name, so the column order there does not matter.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("InsuranceTypeId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With
    End Sub
#End Region

End Class
End Namespace
