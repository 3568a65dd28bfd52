' Holds one cost category row as a read-only child item of CostCategoryInfoList. The list passes
' its open reader, positioned on the current row, to GetObject, and DataPortal.FetchChild runs
' Child_Fetch to copy the columns into plain fields.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports System.Data.SqlClient
Imports System
Imports System.Text

Namespace JobCosting

  <Serializable()> _
  Public NotInheritable Class CostCategoryInfo
    Inherits CalvefenReadOnlyBase(Of CostCategoryInfo)

#Region "Properties"

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Private _code As String
    Public ReadOnly Property Code() As String
      Get
        Return _code
      End Get
    End Property

    Private _description As String
    Public ReadOnly Property Description() As String
      Get
        Return _description
      End Get
    End Property
    ''' <summary>
    ''' Holds the name of the BaseCostCategory member, not its numeric value.
    ''' </summary>
    Private _BaseCategoryType As String
    Public ReadOnly Property BaseCategoryType() As String
      Get
        Return _BaseCategoryType
      End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active() As Boolean
      Get
        Return _Active
      End Get
    End Property

#End Region

#Region "Methods"

    Private Sub New()
      ' prevent direct create
    End Sub

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the list fetch, creates items; the reader
    ''' must already be on a row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CostCategoryInfo
      Return DataPortal.FetchChild(Of CostCategoryInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the current row only and never calls Read, so the caller's loop keeps control of the
    ''' reader's position.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("CostCategoryId")
        _code = .GetString("Code")
        _description = .GetString("Description")
        _Active = .GetBoolean("IsActive")
        ' Enum.GetName maps the stored integer to its member name; an integer with no matching
        ' member yields Nothing.
        _BaseCategoryType = [Enum].GetName(GetType(BaseCostCategory), .GetInteger("CostCategoryBaseTypeId"))
      End With
    End Sub

#End Region

  End Class

End Namespace
