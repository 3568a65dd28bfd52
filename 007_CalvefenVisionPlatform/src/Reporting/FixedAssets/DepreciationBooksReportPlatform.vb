' Produces the depreciation books report data. The factory creates the object, and the caller's
' selection, written through SourceList, is stored as DepreciationBookId. GetReportData sends
' DepreciationBookId and IncludeInactive to the [rpt].[DepreciationBooks] procedure and returns a
' DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets

  <Serializable()>
  Public Class DepreciationBooksReportPlatform
    Inherits ReportingBusinessBase(Of DepreciationBooksReportPlatform)

    ''' <summary>
    ''' The base GetObject receives the display name "Depreciation Books" and the default template,
    ''' and builds the instance.
    ''' </summary>
    Public Shared Function GetReport(defaultTemplate As String) As DepreciationBooksReportPlatform
      Return GetObject("Depreciation Books", defaultTemplate)
    End Function

    Private Shared ReadOnly _DepreciationBookIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(DepreciationBooksReportPlatform), New PropertyInfo(Of String)("DepreciationBookId"))
    Public Property DepreciationBookId() As String
      Get
        Return GetProperty(_DepreciationBookIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DepreciationBookIdProperty, value)
      End Set
    End Property

    Public Overrides WriteOnly Property SourceList As String
      Set(value As String)
        DepreciationBookId = value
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
    ''' Connection and command live only for this call and are disposed as the Return exits both
    ''' Using blocks, while the disconnected DataSet remains usable by the caller.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[DepreciationBooks]")
          cm.Parameters.AddTableParameter("@DepreciationBookId", DepreciationBookId)
          cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cm, "Company", "DepreciationBooks")
        End Using
      End Using
    End Function

  End Class

End Namespace
