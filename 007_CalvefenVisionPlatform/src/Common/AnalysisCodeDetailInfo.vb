' Gives a read-only snapshot of an analysis code's four active flags, loaded by id or by Code from
' [cm].[AnalysisCode]. A missing row does not throw, unlike in AnalysisCode; instead the Id still
' holds the requested value, the flags stay False and IsValid stays False. Callers must therefore
' check IsValid before trusting the flags.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common
  <Serializable()> _
  Public NotInheritable Class AnalysisCodeDetailInfo
    Inherits CalvefenReadOnlyBase(Of AnalysisCodeDetailInfo)

#Region "Key Properties & Fields"

    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) =
      RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Exposed as CustomerActive but loaded from the CustomersActive column; SupplierActive and
    ''' AccountActive below map to plural columns the same way.
    ''' </summary>
    Private Shared ReadOnly _CustomerActiveProperty As Csla.PropertyInfo(Of Boolean) =
      RegisterProperty(Of Boolean)(Function(c) c.CustomerActive)
    Public ReadOnly Property CustomerActive As Boolean
      Get
        Return GetProperty(_CustomerActiveProperty)
      End Get
    End Property

    Private Shared ReadOnly _SupplierActiveProperty As Csla.PropertyInfo(Of Boolean) =
      RegisterProperty(Of Boolean)(Function(c) c.SupplierActive)
    Public ReadOnly Property SupplierActive As Boolean
      Get
        Return GetProperty(_SupplierActiveProperty)
      End Get
    End Property

    Private Shared ReadOnly _AccountActiveProperty As Csla.PropertyInfo(Of Boolean) =
      RegisterProperty(Of Boolean)(Function(c) c.AccountActive)
    Public ReadOnly Property AccountActive As Boolean
      Get
        Return GetProperty(_AccountActiveProperty)
      End Get
    End Property

    Private Shared ReadOnly _FixedAssetsActiveProperty As Csla.PropertyInfo(Of Boolean) =
      RegisterProperty(Of Boolean)(Function(c) c.FixedAssetsActive)
    Public ReadOnly Property FixedAssetsActive As Boolean
      Get
        Return GetProperty(_FixedAssetsActiveProperty)
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Set to True only when the fetch finds a row; it is a plain field, not a registered property.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid As Boolean
      Get
        Return _isValid
      End Get
    End Property

#Region "Factory Methods"

    Private Sub New()

    End Sub

    Public Shared Function GetObject(Id As Integer) As AnalysisCodeDetailInfo
      Return DataPortal.Fetch(Of AnalysisCodeDetailInfo)(New SingleCriteria(Of AnalysisCodeDetailInfo, Integer)(Id))
    End Function

    ''' <summary>
    ''' An unknown Code yields Nothing, which GetValueOrDefault turns into 0, so id 0 is fetched and
    ''' the result has IsValid False unless a row has AnalysisCodeId 0.
    ''' </summary>
    Public Shared Function GetObject(code As String) As AnalysisCodeDetailInfo
      ' Get the Analysis Code identifier
      Dim Id = (ScalarCommand.Execute(Of Integer?)(
                String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                              "AnalysisCodeId",
                              "[cm].[AnalysisCode]",
                              "Code"),
                "@Code", code).GetValueOrDefault())

      Return GetObject(Id)
    End Function

#End Region

#Region "Data Access"

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of AnalysisCodeDetailInfo, Integer))
      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = mgr.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @AnalysisCodeId", "[cm].[AnalysisCode]", "AnalysisCodeId")
          cmd.Parameters.AddWithValue("@AnalysisCodeId", criteria.Value)
          ' Id is loaded from the criteria before the query runs, so it is set even when no row is
          ' found.
          LoadProperty(_IdProperty, criteria.Value)

          Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
            With dr
              ' When no row is found nothing is thrown, and every flag keeps its default of False.
              If .Read Then
                _isValid = True
                LoadProperty(_CustomerActiveProperty, .GetBoolean("CustomersActive"))
                LoadProperty(_SupplierActiveProperty, .GetBoolean("SuppliersActive"))
                LoadProperty(_AccountActiveProperty, .GetBoolean("AccountsActive"))
                LoadProperty(_FixedAssetsActiveProperty, .GetBoolean("FixedAssetsActive"))
              End If
            End With
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
