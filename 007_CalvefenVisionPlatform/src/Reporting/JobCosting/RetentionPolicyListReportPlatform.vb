' A report object for the retention policy list. SourceList supplies the policy ID list, and a
' single include-inactive option appears as a filtering parameter. GetReportData sends both to
' [rpt].[RetentionPolicyList] and returns a DataSet with Company and RetentionPolicyList tables.
' No constructor is declared, so the implicit public parameterless one is used.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Reporting.JobCosting
  <Serializable()>
  Public Class RetentionPolicyListReportPlatform
    Inherits ReportingBusinessBase(Of RetentionPolicyListReportPlatform)

#Region " Business Methods "

    Private Shared ReadOnly RetentionPolicyIdProperty As PropertyInfo(Of String) =
          RegisterProperty(Of String)(Function(c) c.RetentionPolicyId)

    ''' <summary>
    ''' This property has no ReportParameter attribute, so no editor is shown for it. Its value
    ''' normally arrives through SourceList.
    ''' </summary>
    Public Property RetentionPolicyId() As String
      Get
        Return GetProperty(RetentionPolicyIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(RetentionPolicyIdProperty, value)
      End Set
    End Property

    Private Shared ReadOnly IncludeInactiveProperty As PropertyInfo(Of Boolean) =
    RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)>
    Public Property IncludeInactive() As Boolean
      Get
        Return GetProperty(IncludeInactiveProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(IncludeInactiveProperty, value)
      End Set
    End Property


#End Region

#Region " Overrides "

    ''' <summary>
    ''' Forwards the supplied list unchanged into RetentionPolicyId.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList() As String
      Set(ByVal value As String)
        RetentionPolicyId = value
      End Set
    End Property

#End Region

#Region " Data Access "
    ''' <summary>
    ''' Thin factory that passes the report name "Retention Policies" and the template to the base
    ''' GetObject.
    ''' </summary>
    Public Shared Function GetReport(ByVal defaultTemplate As String) As RetentionPolicyListReportPlatform
      Return GetObject("Retention Policies", defaultTemplate)
    End Function

    Public Overrides Function GetReportData() As DataSet

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' The ID string goes through AddTableParameter and the flag as a plain value. Both Using
        ' blocks dispose their objects after LoadDataSet has filled the DataSet that is returned.
        Using cmd = ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[RetentionPolicyList]")
          cmd.Parameters.AddTableParameter("@RetentionPolicyId", RetentionPolicyId)
          cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cmd, "Company", "RetentionPolicyList")
        End Using
      End Using

    End Function

#End Region
  End Class

End Namespace
