' Read-only snapshot of one document category, fetched by id through the public GetObject factory.
' DataPortal_Fetch runs a single-row query on [cm].[DocumentCategory] and copies Code, Description
' and IsActive into managed properties. Unlike the editable DocumentCategory, a missing row raises
' no error. The object comes back with default values and IsValid left False.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Common
  <Serializable()> _
  Public NotInheritable Class DocumentCategoryDetailInfo
    Inherits Core.CalvefenReadOnlyBase(Of DocumentCategoryDetailInfo)

#Region "Properties "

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

    ''' <summary>
    ''' Becomes True only when the query found a row. Callers should test it before trusting the
    ''' other properties, which otherwise hold defaults.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return _isValid
      End Get
    End Property
#End Region

#Region "Constructors"
    Private Sub New()
      'Required for CSLA
    End Sub
#End Region

#Region "Methods"

    Public Shared Function GetObject(ByVal Id As Integer) As DocumentCategoryDetailInfo
      ' The id is wrapped in SingleCriteria so the data portal routes the call to the matching
      ' DataPortal_Fetch.
      Return Csla.DataPortal.Fetch(Of DocumentCategoryDetailInfo)(New Csla.SingleCriteria(Of DocumentCategoryDetailInfo, Integer)(Id))
    End Function

#End Region

#Region "DataAccess - for the DataPortal"

    ''' <summary>
    ''' Loads the object from the database based on the criteria passed in
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DocumentCategoryDetailInfo, Integer))
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand()
          cm.CommandType = CommandType.Text
          cm.CommandText = String.Format("SELECT * " & vbCrLf & _
                                         "                              FROM {0} " & vbCrLf & _
                                         "                              WHERE {1} = @Id", "[cm].[DocumentCategory]", "DocumentCategoryId")

          cm.Parameters.AddWithValue("@Id", criteria.Value)

          Using edr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
            With edr
              ' There is no Else branch: an unknown id leaves every property at its default and
              ' IsValid False.
              If .Read Then
                _isValid = True

                LoadProperty(_IdProperty, .GetInteger("DocumentCategoryId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' The column is named IsActive while the property is Active.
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
