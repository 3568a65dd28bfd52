' Holds one sales category row as a read-only lookup item that exposes its id, code, description
' and active flag through IComboCheckedList. The list class builds it from a reader row through
' the CSLA child data portal.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.ContactManagement


<Serializable()> _
Public NotInheritable Class SalesCategoryLookupInfo
    Inherits CalvefenReadOnlyBase(Of SalesCategoryLookupInfo)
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
    ''' The child data portal makes the instance with the private constructor and runs Child_Fetch
    ''' on the given row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesCategoryLookupInfo
        Return DataPortal.FetchChild(Of SalesCategoryLookupInfo)(dr)
    End Function

    ''' <summary>
    ''' The column names must match the list's SELECT: SalesCategoryId becomes Id, and the other
    ''' three columns fill the same-named properties.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Platform.Core.Data.ExtendedSafeDataReader)
        _Id = edr.GetInteger("SalesCategoryId")
        _Code = edr.GetString("Code")
        _Description = edr.GetString("Description")
        _Active = edr.GetBoolean("IsActive")
    End Sub

#End Region

End Class


End Namespace
