' Produces the custodians report data. The shared factory creates the object, and a caller's
' selection set through SourceList becomes CustodianId. GetReportData passes CustodianId and the
' IncludeInactive flag to [rpt].[Custodians] and returns the loaded DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets

  <Serializable()>
  Public Class CustodiansReportPlatform
    Inherits ReportingBusinessBase(Of CustodiansReportPlatform)

    ''' <summary>
    ''' Delegates creation to the base GetObject, passing the display name "Custodians" with the
    ''' template chosen as default.
    ''' </summary>
    Public Shared Function GetReport(defaultTemplate As String) As CustodiansReportPlatform
      Return GetObject("Custodians", defaultTemplate)
    End Function

    Private Shared ReadOnly _CustodianIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(CustodiansReportPlatform), New PropertyInfo(Of String)("CustodianId"))
    Public Property CustodianId() As String
      Get
        Return GetProperty(_CustodianIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_CustodianIdProperty, value)
      End Set
    End Property

    Public Overrides WriteOnly Property SourceList As String
      Set(value As String)
        CustodianId = value
      End Set
    End Property

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    ''' <summary>
    ''' Filtering check box; with the Boolean default of False, the procedure gets False until the
    ''' user ticks it.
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
    ''' Opens a platform connection per call and disposes it, with the command, when the Return
    ''' leaves the Using blocks; the DataSet is disconnected, so the caller can still use it.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[Custodians]")
          cm.Parameters.AddTableParameter("@CustodianId", CustodianId)
          cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cm, "Company", "Custodians")
        End Using
      End Using
    End Function

  End Class

End Namespace
