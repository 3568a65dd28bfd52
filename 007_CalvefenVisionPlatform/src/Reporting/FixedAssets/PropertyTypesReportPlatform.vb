' Produces the property types report data. The factory constructs the object, and a caller's
' selection written through SourceList becomes PropertyTypeId. GetReportData sends PropertyTypeId
' and IncludeInactive to the [rpt].[PropertyTypes] procedure and hands back the filled DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets

  <Serializable()>
  Public Class PropertyTypesReportPlatform
    Inherits ReportingBusinessBase(Of PropertyTypesReportPlatform)

    Public Shared Function GetReport(defaultTemplate As String) As PropertyTypesReportPlatform
      ' Builds the instance through the base GetObject, passing the display name "Property Types"
      ' and the default template.
      Return GetObject("Property Types", defaultTemplate)
    End Function

    Private Shared ReadOnly _PropertyTypeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(PropertyTypesReportPlatform), New PropertyInfo(Of String)("PropertyTypeId"))
    Public Property PropertyTypeId() As String
      Get
        Return GetProperty(_PropertyTypeIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_PropertyTypeIdProperty, value)
      End Set
    End Property

    Public Overrides WriteOnly Property SourceList As String
      Set(value As String)
        PropertyTypeId = value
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

    ''' <summary>
    ''' A fresh platform connection per call, disposed with its command as the Return leaves both
    ''' Using blocks; the DataSet stays readable after that.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[PropertyTypes]")
          cm.Parameters.AddTableParameter("@PropertyTypeId", PropertyTypeId)
          cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cm, "Company", "PropertyTypes")
        End Using
      End Using
    End Function

  End Class

End Namespace
