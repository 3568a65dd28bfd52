' Read-only snapshot of one asset condition row, fetched by key or by code. Unlike the editable
' class, a missing row does not throw. The object comes back with default values and IsValid
' False, so callers test IsValid. GetObject(code) resolves the code to a key and then goes through
' the same fetch by key.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets

  <Serializable()> _
  Public NotInheritable Class AssetConditionDetailInfo
    Inherits CalvefenReadOnlyBase(Of AssetConditionDetailInfo)

#Region "Business Methods"

#Region "Properties"

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public ReadOnly Property Code As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    Public ReadOnly Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public ReadOnly Property Active As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    ''' <summary>
    ''' Set to True only when the fetch finds a row. Otherwise it keeps its False default.
    ''' </summary>
    Private _isValid As Boolean = False

    ''' <summary>
    ''' Test this before trusting the other properties, which stay at their defaults when no row was
    ''' found.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
      Get
        Return _isValid

      End Get
    End Property

#End Region


#End Region

#Region "Factory Methods"

    Private Sub New()
      ' prevent direct creation
    End Sub

    ''' <summary>
    ''' Fetches by key through the data portal. A missing key yields an object with IsValid False
    ''' instead of an exception.
    ''' </summary>
    Public Shared Function GetObject(ByVal Id As Integer) As AssetConditionDetailInfo
      Return DataPortal.Fetch(Of AssetConditionDetailInfo)(New SingleCriteria(Of AssetConditionDetailInfo, Integer)(Id))
    End Function

    ''' <summary>
    ''' Example: an unknown code makes the scalar query yield no value. GetValueOrDefault(0) turns
    ''' that into 0, so the fetch runs with key 0. Unless a row has key 0, the result comes back
    ''' with IsValid False.
    ''' </summary>
    Public Shared Function GetObject(ByVal code As String) As AssetConditionDetailInfo

      Return GetObject(Core.Data.ScalarCommand.Execute(Of Integer?)( _
                                           String.Format("SELECT {0} FROM {1}{2}                                                    WHERE {3} = @Code", _
                                                         "AssetConditionId", "[fa].[AssetCondition]", _
                                                         Environment.NewLine, "Code"), _
                                           "@Code", code).GetValueOrDefault(0))

    End Function

#End Region

#Region "Data Access"

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssetConditionDetailInfo, Integer))

      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * {0}                              FROM {1} {0}                              WHERE {2} = @Id", _
                                          Environment.NewLine, "[fa].[AssetCondition]", "AssetConditionId")

          cmd.Parameters.AddWithValue("@Id", criteria.Value)
          Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            ' There is no Else branch, so when no row is read the properties keep their defaults.
            If dr.Read Then

              _isValid = True

              LoadProperty(_IdProperty, dr.GetInteger("AssetConditionId"))
              LoadProperty(_CodeProperty, dr.GetString("Code"))
              LoadProperty(_DescriptionProperty, dr.GetString("Description"))
              LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
            End If
          End Using
        End Using
      End Using

    End Sub

#End Region

  End Class

End Namespace
