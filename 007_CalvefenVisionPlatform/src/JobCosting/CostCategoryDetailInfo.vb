' Loads one cost category row from [jc].[CostCategory] into a read-only object that also carries
' its base category and markup settings. Callers use either GetObject overload. The code overload
' first finds the numeric id with a scalar query, and both overloads then go through
' DataPortal.Fetch, which runs DataPortal_Fetch with the id wrapped in a SingleCriteria. The fetch
' fills the CSLA managed properties with LoadProperty and sets IsValid only when a row comes back,
' so callers check IsValid to tell a found category from an empty object.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports System.Data.SqlClient

Namespace JobCosting

  <Serializable()> _
  Public NotInheritable Class CostCategoryDetailInfo
    Inherits CalvefenReadOnlyBase(Of CostCategoryDetailInfo)


#Region " Properties "

    ''' <summary>
    ''' Each property is registered once per type as a CSLA managed property, and the lambda ties
    ''' the field info to the property of that name. Values are read through GetProperty and written
    ''' only by LoadProperty in DataPortal_Fetch.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
    End Property

    Private Shared ReadOnly _BaseCategoryProperty As PropertyInfo(Of BaseCostCategory) = RegisterProperty(Of BaseCostCategory)(Function(c) c.BaseCategory)
    Public ReadOnly Property BaseCategory() As BaseCostCategory
      Get
        Return GetProperty(_BaseCategoryProperty)
      End Get
    End Property

    ''' <summary>
    ''' A plain field rather than a managed property. It stays False unless DataPortal_Fetch reads a
    ''' matching row, so an object fetched for an unknown id reports IsValid False and keeps default
    ''' property values.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return _isValid
      End Get
    End Property

    Private Shared ReadOnly _EnforceMarkUpProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnforceMarkUp)
    Public ReadOnly Property EnforceMarkUp() As Boolean
      Get
        Return GetProperty(_EnforceMarkUpProperty)
      End Get
    End Property

    Private Shared ReadOnly _MarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MarkUp)
    Public ReadOnly Property MarkUp() As Decimal
      Get
        Return GetProperty(_MarkUpProperty)
      End Get
    End Property

#End Region

#Region " Criteria "

#End Region

#Region " Methods "

    ''' <summary>
    ''' Private, so instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()
      ' force use of factory method
    End Sub
    ''' <remarks>Any exceptions should be handled in the UI</remarks>
    Public Overloads Shared Function GetObject(ByVal Id As Integer) As CostCategoryDetailInfo

      ' DataPortal.Fetch creates the object and calls the DataPortal_Fetch overload that takes
      ' SingleCriteria of this type and Integer; the criteria's Value carries the id.
      Return DataPortal.Fetch(Of CostCategoryDetailInfo)(New SingleCriteria(Of CostCategoryDetailInfo, Integer)(Id))

    End Function

    ''' <summary>
    ''' Overload of GetObject which retrieves a CostCategory by a Code property
    ''' </summary>
    ''' <param name="code"></param>
    ''' <returns></returns>
    Public Overloads Shared Function GetObject(ByVal code As String) As CostCategoryDetailInfo

      ' Looks up the id by code with a parameterized scalar query. When no row matches, the result
      ' is Nothing and GetValueOrDefault turns it into 0. For example, an unknown code leads to
      ' GetObject(0), which returns an object with IsValid False unless some row has
      ' CostCategoryId 0.
      Dim id As Integer = ScalarCommand.Execute(Of Integer?)(
                                                             String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "CostCategoryId", "[jc].[CostCategory]", "Code"),
                                                           "@Code", code).GetValueOrDefault(0)

      ' Reuses the id overload, so lookups by code and by id load the row the same way.
      Return GetObject(id)

    End Function

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch(ByVal Criteria As SingleCriteria(Of CostCategoryDetailInfo, Integer))


      ' The connection, the command and the reader each sit in a Using block, so each is disposed
      ' even when the query throws.
      Using cn = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' The table and column names are fixed literals in the format string; only the id value
          ' goes in as a parameter.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
           "[jc].[CostCategory]", "CostCategoryId", "@CostCategoryId")
          cmd.Parameters.AddWithValue("@CostCategoryId", Criteria.Value)
          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            With dr
              ' Only the first row is read, and any further rows are ignored; with no row, nothing
              ' is loaded.
              If .Read Then
                _isValid = True
                Me.LoadProperty(_IdProperty, .GetInteger("CostCategoryId"))
                Me.LoadProperty(_CodeProperty, .GetString("Code"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                ' The reader helper converts the stored base type id to the BaseCostCategory
                ' enumeration.
                Me.LoadProperty(_BaseCategoryProperty, .GetEnum(Of BaseCostCategory)("CostCategoryBaseTypeId"))
                Me.LoadProperty(_EnforceMarkUpProperty, .GetBoolean("EnforceMarkUp"))
                Me.LoadProperty(_MarkUpProperty, .GetDecimal("MarkUp"))

              End If
            End With
          End Using
        End Using
      End Using

    End Sub
#End Region

#Region " Watch Controls "
#End Region
  End Class

End Namespace
