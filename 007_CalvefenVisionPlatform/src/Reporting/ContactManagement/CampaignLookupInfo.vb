' Holds one campaign row as a read-only lookup item that exposes its id, code, description and
' active flag through IComboCheckedList. The list class builds items in two ways, both through the
' CSLA child data portal: GetObject builds one from a reader row, and NewObject builds a
' placeholder entry.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.ContactManagement


<Serializable()> _
Public NotInheritable Class CampaignLookupInfo
    Inherits CalvefenReadOnlyBase(Of CampaignLookupInfo)
    Implements IComboCheckedList


#Region " Properties "

    Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
    Public ReadOnly Property Code As String Implements IComboCheckedList.Code
    Public ReadOnly Property Description As String Implements IComboCheckedList.Description
    Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active

#End Region


#Region " Constructors "

    Private Sub New()
    End Sub

#End Region


#Region " Data Access "

    ''' <summary>
    ''' The child data portal makes the instance with the private constructor and runs Child_Create
    ''' on it, not Child_Fetch.
    ''' </summary>
    Friend Shared Function NewObject() As CampaignLookupInfo
        Return DataPortal.CreateChild(Of CampaignLookupInfo)()
    End Function

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CampaignLookupInfo
        Return DataPortal.FetchChild(Of CampaignLookupInfo)(dr)
    End Function

    ''' <summary>
    ''' Id -1 and "(None)" for both texts mark the entry that stands for no campaign, and Active is
    ''' True.
    ''' </summary>
    Private Sub Child_Create()
        _Id = -1
        _Code = "(None)"
        _Description = "(None)"
        _Active = True
    End Sub

    ''' <summary>
    ''' The columns are read by name, so the list's SELECT must return CampaignId, Code, Description
    ''' and IsActive.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Platform.Core.Data.ExtendedSafeDataReader)
        _Id = edr.GetInteger("CampaignId")
        _Code = edr.GetString("Code")
        _Description = edr.GetString("Description")
        _Active = edr.GetBoolean("IsActive")
    End Sub

#End Region

End Class


End Namespace
