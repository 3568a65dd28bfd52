' Represents one read-only structured product entry for web lookups, exposing id, code,
' description and active flag through IWebLookupInfo. Instances come either from the current row
' of a data reader, through the data portal's FetchChild, or from GetAllObject, which builds a
' fixed entry in memory.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

  <Serializable()>
  Public NotInheritable Class StructuredProductLookupInfo
    Inherits CalvefenReadOnlyBase(Of StructuredProductLookupInfo)
    Implements IWebLookupInfo

#Region " Properties "
    Private _Id As Integer
    Private _code As String
    Private _description As String
    Private _isActive As Boolean

    Public Overrides ReadOnly Property Id As Integer Implements IWebLookupInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Code As String Implements IWebLookupInfo.Code
      Get
        Return _code
      End Get
    End Property

    Public ReadOnly Property Description As String Implements IWebLookupInfo.Description
      Get
        Return _description
      End Get
    End Property

    Public ReadOnly Property Active As Boolean Implements IWebLookupInfo.Active
      Get
        Return _isActive
      End Get
    End Property


#End Region

#Region " Methods "


#End Region

#Region " Criteria "

#End Region


#Region " Factory Methods "
    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Reads only the reader's current row; the caller must already have advanced it with Read and
    ''' keeps ownership of the reader.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StructuredProductLookupInfo
        Return DataPortal.FetchChild(Of StructuredProductLookupInfo)(dr)
    End Function

    Public Shared Function GetAllObject() As StructuredProductLookupInfo
        ' Built directly through the private constructor, bypassing the data portal and the
        ' database: Id -1, Code "0", always active.
        Return New StructuredProductLookupInfo(-1, "0", "All Structured Products", True)
    End Function

    Private Sub New(id As Integer, code As String, description As String, active As Boolean)
        _Id = id
        _code = code
        _description = description
        _isActive = active
    End Sub

    ''' <summary>
    ''' Column names must match the query that produced the reader; StructuredProductLookupInfoList
    ''' selects all four.
    ''' </summary>
    Private Overloads Sub Child_Fetch(dr As ExtendedSafeDataReader)
        With dr
            _Id = .GetInteger("StructuredProductId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _isActive = .GetBoolean("IsActive")
        End With
    End Sub
#End Region

  End Class

End Namespace
