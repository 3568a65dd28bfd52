' Produces the insurance types report data. The factory builds the object, and the caller's
' selection, set through SourceList, is held in InsuranceTypeId. GetReportData sends
' InsuranceTypeId with the IncludeInactive flag to [rpt].[InsuranceTypes] and returns a DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets

  <Serializable()>
  Public Class InsuranceTypesReportPlatform
    Inherits ReportingBusinessBase(Of InsuranceTypesReportPlatform)

    ''' <summary>
    ''' Creation is left to the base GetObject, which receives the display name "Insurance Types"
    ''' and the default template.
    ''' </summary>
    Public Shared Function GetReport(defaultTemplate As String) As InsuranceTypesReportPlatform
      Return GetObject("Insurance Types", defaultTemplate)
    End Function

    Private Shared ReadOnly _InsuranceTypeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(InsuranceTypesReportPlatform), New PropertyInfo(Of String)("InsuranceTypeId"))
    Public Property InsuranceTypeId() As String
      Get
        Return GetProperty(_InsuranceTypeIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_InsuranceTypeIdProperty, value)
      End Set
    End Property

    Public Overrides WriteOnly Property SourceList As String
      Set(value As String)
        InsuranceTypeId = value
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
    ''' Both resources are disposed as the Return leaves the Using blocks; the disconnected DataSet
    ''' remains usable by the caller.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[InsuranceTypes]")
          cm.Parameters.AddTableParameter("@InsuranceTypeId", InsuranceTypeId)
          cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cm, "Company", "InsuranceTypes")
        End Using
      End Using
    End Function

  End Class

End Namespace
