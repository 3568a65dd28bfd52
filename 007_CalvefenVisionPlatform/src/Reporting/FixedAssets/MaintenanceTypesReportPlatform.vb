' Produces the maintenance types report data. The shared factory makes the object, and SourceList
' places the caller's selection in MaintenanceTypeId. GetReportData sends that value and the
' IncludeInactive flag to [rpt].[MaintenanceTypes] and returns the resulting DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets

  <Serializable()>
  Public Class MaintenanceTypesReportPlatform
    Inherits ReportingBusinessBase(Of MaintenanceTypesReportPlatform)

    Public Shared Function GetReport(defaultTemplate As String) As MaintenanceTypesReportPlatform
      ' The base GetObject receives the display name "Maintenance Types" and the default template,
      ' and constructs the instance.
      Return GetObject("Maintenance Types", defaultTemplate)
    End Function

    Private Shared ReadOnly _MaintenanceTypeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(MaintenanceTypesReportPlatform), New PropertyInfo(Of String)("MaintenanceTypeId"))
    Public Property MaintenanceTypeId() As String
      Get
        Return GetProperty(_MaintenanceTypeIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_MaintenanceTypeIdProperty, value)
      End Set
    End Property

    Public Overrides WriteOnly Property SourceList As String
      Set(value As String)
        MaintenanceTypeId = value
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
    ''' Disposal of the command and connection manager happens as the Return exits the Using blocks;
    ''' the disconnected DataSet can still be read by the caller.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[MaintenanceTypes]")
          cm.Parameters.AddTableParameter("@MaintenanceTypeId", MaintenanceTypeId)
          cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cm, "Company", "MaintenanceTypes")
        End Using
      End Using
    End Function

  End Class

End Namespace
