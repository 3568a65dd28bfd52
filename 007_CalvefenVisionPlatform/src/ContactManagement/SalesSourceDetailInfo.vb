' Loads one sales source by id as a read-only object. GetObject wraps the id in a SingleCriteria,
' and CSLA's data portal passes it to DataPortal_Fetch, which reads the first matching row of the
' SalesSource table. A missing id still returns an object holding default values, so IsValid tells
' the caller whether a row was found.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement

  ''' <summary>
  ''' Represents a <see cref="SalesSource"/>.
  ''' </summary>
  <Serializable()>
  Public Class SalesSourceDetailInfo
    Inherits CalvefenReadOnlyBase(Of SalesSourceDetailInfo)

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Gets the Id.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' Gets the code.
    ''' </summary>
    Public ReadOnly Property Code As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' Gets the description.
    ''' </summary>
    Public ReadOnly Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    ''' <summary>
    ''' Gets the active status.
    ''' </summary>
    Public ReadOnly Property Active As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
    End Property

#End Region

#Region " Declarations "

    ''' <summary>
    ''' Stays False unless DataPortal_Fetch reads a row; check it before relying on Code,
    ''' Description or Active.
    ''' </summary>
    Private _isValid As Boolean = False
    ''' <summary>
    ''' Gets whether the object is valid.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
      Get
        Return _isValid
      End Get
    End Property

#End Region

#Region " Constructors & Factory "

    Private Sub New()

      'Prevents direct creation.
    End Sub

    ''' <summary>
    ''' Returns a Read-Only instance of <see cref="SalesSourceDetailInfo"/>.
    ''' </summary>
    ''' <param name="Id">Represents the id of the object to be returned.</param>
    Friend Shared Function GetObject(ByVal Id As Integer) As SalesSourceDetailInfo
      ' Uses DataPortal.Fetch rather than FetchChild, so this object is loaded on its own and not
      ' as a child of a list.
      Return DataPortal.Fetch(Of SalesSourceDetailInfo)(New SingleCriteria(Of SalesSourceDetailInfo, Integer)(Id))
    End Function

#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch(ByVal Criteria As SingleCriteria(Of SalesSourceDetailInfo, Integer))


      Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

          cmd.CommandType = CommandType.Text
          ' Only the literal table and column names are formatted into the SQL; the id is passed
          ' as the @SalesSourceId parameter.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SalesSourceId", _
                                          "[crm].[SalesSource]", _
                                          "SalesSourceId")

          cmd.Parameters.AddWithValue("@SalesSourceId", Criteria.Value)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
            With edr
              ' Only the first row is read. When no row matches, every property keeps its default
              ' and IsValid stays False.
              If .Read Then
                _isValid = True

                LoadProperty(_IdProperty, .GetInteger("SalesSourceId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' The IsActive column maps to the Active property.
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
              End If
            End With
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
