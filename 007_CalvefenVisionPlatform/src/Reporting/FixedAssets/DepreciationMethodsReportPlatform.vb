' Produces the depreciation methods report data. The factory creates the object, and SourceList
' routes the caller's selection into DepreciationMethodTypeId. GetReportData sends that string and
' the IncludeInactive flag to [rpt].[DepreciationMethods] and returns the result.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.FixedAssets

  <Serializable()>
  Public Class DepreciationMethodsReportPlatform
    Inherits ReportingBusinessBase(Of DepreciationMethodsReportPlatform)

    Public Shared Function GetReport(defaultTemplate As String) As DepreciationMethodsReportPlatform
      ' Passes the display name "Depreciation Methods" and the default template to the base
      ' class's GetObject factory.
      Return GetObject("Depreciation Methods", defaultTemplate)
    End Function

    ''' <summary>
    ''' The field name differs from the registered name, which is "DepreciationMethodTypeId" and
    ''' matches the public property that reads and writes through it.
    ''' </summary>
    Private Shared ReadOnly _DepreciationMethodIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(DepreciationMethodsReportPlatform), New PropertyInfo(Of String)("DepreciationMethodTypeId"))
    Public Property DepreciationMethodTypeId() As String
      Get
        Return GetProperty(_DepreciationMethodIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DepreciationMethodIdProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Write-only entry for the base class's selection string, stored unchanged as
    ''' DepreciationMethodTypeId.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
      Set(value As String)
        DepreciationMethodTypeId = value
      End Set
    End Property

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    ''' <summary>
    ''' Filtering check box; as a Boolean it begins False, so False is sent unless ticked.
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

    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[DepreciationMethods]")
          ' The property's value is sent under the parameter name @DepreciationMethodId, not under
          ' the property's own name.
          cm.Parameters.AddTableParameter("@DepreciationMethodId", DepreciationMethodTypeId)
          cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cm, "Company", "DepreciationMethods")
        End Using
      End Using
    End Function

  End Class

End Namespace
