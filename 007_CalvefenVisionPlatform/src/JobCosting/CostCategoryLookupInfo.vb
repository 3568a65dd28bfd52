' Holds one cost category row as a read-only child of CostCategoryLookupInfoList and exposes Id,
' Code and Description through ILookupInfo. Unlike CostCategoryInfo, it keeps the base type as the
' BaseCostCategory enumeration and also carries the EnforceMarkUp and MarkUp settings. The list
' calls GetObject with its reader on the current row, and DataPortal.FetchChild runs Child_Fetch
' to copy the columns into plain fields.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports System.Data.SqlClient
Imports System
Imports System.Text

Namespace JobCosting

  <Serializable()> _
  Public NotInheritable Class CostCategoryLookupInfo
    Inherits CalvefenReadOnlyBase(Of CostCategoryLookupInfo)
    Implements ILookupInfo


#Region "Properties"

    Private _Id As Integer
    ''' <summary>
    ''' Overrides the base Id and also serves as ILookupInfo.Id with the same value.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Private _code As String
    Public ReadOnly Property Code() As String Implements ILookupInfo.Code
      Get
        Return _code
      End Get
    End Property

    Private _description As String
    Public ReadOnly Property Description() As String Implements ILookupInfo.Description
      Get
        Return _description
      End Get
    End Property
    ''' <summary>
    ''' Kept as the enumeration value itself, whereas CostCategoryInfo.BaseCategoryType holds the
    ''' member name as a String.
    ''' </summary>
    Private _BaseCategoryTypeProperty As BaseCostCategory
    Public ReadOnly Property BaseCategoryType() As BaseCostCategory
      Get
        Return _BaseCategoryTypeProperty
      End Get
    End Property
    Private _active As Boolean
    Public ReadOnly Property Active() As Boolean
      Get
        Return _active
      End Get
    End Property
    Private _enForceMarkUp As Boolean
    Public ReadOnly Property EnforceMarkUp() As Boolean
      Get
        Return _enForceMarkUp
      End Get
    End Property
    ''' <summary>
    ''' Starts at 0 and is overwritten whenever Child_Fetch runs.
    ''' </summary>
    Private _markUp As Decimal = 0.0
    Public ReadOnly Property MarkUp() As Decimal
      Get
        Return _markUp
      End Get
    End Property
#End Region


#Region "Methods"

    Private Sub New()
      ' prevent direct create
    End Sub

    ''' <summary>
    ''' Friend factory used by the list fetch; the reader must be positioned on a row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CostCategoryLookupInfo
      Return DataPortal.FetchChild(Of CostCategoryLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Copies the current row only and does not advance the reader.
    ''' </summary>
    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
      With dr
        _Id = .GetInteger("CostCategoryId")
        _code = .GetString("Code")
        _description = .GetString("Description")
        _active = .GetBoolean("IsActive")
        ' The reader helper converts the stored base type id straight to BaseCostCategory.
        _BaseCategoryTypeProperty = .GetEnum(Of BaseCostCategory)("CostCategoryBaseTypeId")
        _enForceMarkUp = .GetBoolean("EnforceMarkUp")
        _markUp = .GetDecimal("MarkUp")
      End With
    End Sub

#End Region

  End Class
End Namespace
