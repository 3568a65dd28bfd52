' Produces the locations report data. A factory creates the object, and the caller's selection,
' written through SourceList, becomes LocationId. GetReportData sends LocationId and
' IncludeInactive to the [rpt].[AssetLocations] procedure and returns the data.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets

  <Serializable()>
  Public Class LocationsReportPlatform
    Inherits ReportingBusinessBase(Of LocationsReportPlatform)

    Public Shared Function GetReport(defaultTemplate As String) As LocationsReportPlatform
      ' Hands the display name "Locations" and the default template to the base GetObject factory.
      Return GetObject("Locations", defaultTemplate)
    End Function

    Private Shared ReadOnly _LocationIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(LocationsReportPlatform), New PropertyInfo(Of String)("LocationId"))
    Public Property LocationId() As String
      Get
        Return GetProperty(_LocationIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_LocationIdProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Setter-only route from the base class's source selection into LocationId, with no change to
    ''' the string.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
      Set(value As String)
        LocationId = value
      End Set
    End Property

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")>
    Public Property IncludeInactive() As Boolean
      Get
        Return GetProperty(_IncludeInactiveProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IncludeInactiveProperty, value)
      End Set
    End Property

    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' The procedure name here is [rpt].[AssetLocations], while the label passed to LoadDataSet
        ' below is "Locations".
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[AssetLocations]")
          cm.Parameters.AddTableParameter("@LocationId", LocationId)
          cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cm, "Company", "Locations")
        End Using
      End Using
    End Function

  End Class

End Namespace
