' Holds one contract as a lookup entry: its id, code, description and active flag, all read-only
' and exposed through the ILookupInfo and IWebLookupInfo interfaces. An instance is built only
' from the current row of a data reader. GetObject sends that reader through the data portal child
' fetch into Child_Fetch, which copies the four columns into private fields.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

  <Serializable()>
  Public NotInheritable Class ContractLookupInfo
    Inherits CalvefenReadOnlyBase(Of ContractLookupInfo)
    Implements ILookupInfo, IWebLookupInfo

#Region " Business and Validation Rules "

#Region " Properties "

    Public Overrides ReadOnly Property Id As Int32 Implements ILookupInfo.Id, IWebLookupInfo.Id
      Get
        Return _Id
      End Get
    End Property
    Private _Id As Int32

    Public ReadOnly Property Code As String Implements ILookupInfo.Code, IWebLookupInfo.Code
      Get
        Return _Code
      End Get
    End Property
    Private _Code As String

    Public ReadOnly Property Description As String Implements ILookupInfo.Description, IWebLookupInfo.Description
      Get
        Return _Description
      End Get
    End Property
    Private _Description As String

    ''' <summary>
    ''' Only IWebLookupInfo asks for the active flag; ILookupInfo callers see just Id, Code and
    ''' Description.
    ''' </summary>
    Public ReadOnly Property Active As Boolean Implements IWebLookupInfo.Active
      Get
        Return _Active
      End Get
    End Property
    Private _Active As Boolean

#End Region

#Region " Web Methods "

#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' force use of factory methods
    End Sub

    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ContractLookupInfo
      Return DataPortal.FetchChild(Of ContractLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
      With edr
        ' The reader must carry the ContractId, Code, Description and IsActive columns, which are
        ' exactly the columns the query in ContractLookupInfoList selects.
        _Id = .GetInteger("ContractId")
        _Code = .GetString("Code")
        _Description = .GetString("Description")
        _Active = .GetBoolean("IsActive")
      End With
    End Sub

#End Region

  End Class

End Namespace
