' Produces the asset types report data. A shared factory creates the report object. A caller's
' selection arrives through SourceList and is stored as AssetTypeId. GetReportData then sends
' AssetTypeId and the IncludeInactive flag to the [rpt].[AssetTypes] procedure and returns the
' result as a DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets

  <Serializable()>
  Public Class AssetTypesReportPlatform
    Inherits ReportingBusinessBase(Of AssetTypesReportPlatform)

    ''' <summary>
    ''' Hands the display name "Asset Types" and the caller's default template to the base class's
    ''' GetObject factory, which builds the instance.
    ''' </summary>
    Public Shared Function GetReport(defaultTemplate As String) As AssetTypesReportPlatform
      Return GetObject("Asset Types", defaultTemplate)
    End Function

    Private Shared ReadOnly _AssetTypeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(AssetTypesReportPlatform), New PropertyInfo(Of String)("AssetTypeId"))
    Public Property AssetTypeId() As String
      Get
        Return GetProperty(_AssetTypeIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_AssetTypeIdProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Write-only override for the base class's source selection: the incoming string is stored
    ''' unchanged as AssetTypeId, and GetReportData later sends it on to the procedure.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
      Set(value As String)
        AssetTypeId = value
      End Set
    End Property

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    ''' <summary>
    ''' Check-box filtering parameter; a Boolean property starts as False, so False is sent unless
    ''' the user ticks it.
    ''' </summary>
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
    ''' The return happens inside both Using blocks, so the command and connection manager are
    ''' disposed on the way out; the DataSet is disconnected, so its rows stay readable afterwards.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[AssetTypes]")
          cm.Parameters.AddTableParameter("@AssetTypeId", AssetTypeId)
          cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cm, "Company", "AssetTypes")
        End Using
      End Using
    End Function

  End Class

End Namespace
