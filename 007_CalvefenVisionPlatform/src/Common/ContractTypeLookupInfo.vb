' Read-only contract type entry for lookup lists, exposed through both ILookupInfo and
' IWebLookupInfo. Id, Code and Description serve both interfaces, while Active belongs only to
' IWebLookupInfo. ContractTypeLookupInfoList calls GetObject for each reader row, and the data
' portal's FetchChild then runs Child_Fetch to copy the current row's columns into fields.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

  <Serializable()> _
  Public NotInheritable Class ContractTypeLookupInfo
    Inherits CalvefenReadOnlyBase(Of ContractTypeLookupInfo)
    Implements ILookupInfo
    Implements IWebLookupInfo

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
      Get
        Return _Code
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
      Get
        Return _Description
      End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
      Get
        Return _Active
      End Get
    End Property

    ''' <summary>
    ''' Business object constructor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
      'allows object creation
    End Sub

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ContractTypeLookupInfo
      Return DataPortal.FetchChild(Of ContractTypeLookupInfo)(dr)
    End Function

    ''' <summary>
    ''' Reads only the current row and never advances the reader. Clearing the local at the end does
    ''' not close the reader, which the calling list owns.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      Dim dr As ExtendedSafeDataReader = edr

      ' ContractTypeId maps to Id and IsActive maps to Active, the same mapping used by
      ' ContractTypeInfo.
      _Id = dr.GetInteger("ContractTypeId")
      _Code = dr.GetString("Code")
      _Description = dr.GetString("Description")
      _Active = dr.GetBoolean("IsActive")

      dr = Nothing
    End Sub

  End Class

End Namespace
