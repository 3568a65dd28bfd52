' A report object for the cost category list. It holds one ID list and an include-inactive flag,
' and turns them into parameters for the [rpt].[CostCategoryList] stored procedure. The result
' comes back as a DataSet with a Company table and a CostCategory table. The ID list is normally
' supplied through SourceList rather than shown as an editable parameter.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Reporting.JobCosting
  <Serializable()>
  Public Class CostCategoryListReportPlatform
    Inherits ReportingBusinessBase(Of CostCategoryListReportPlatform)

#Region " Business Methods "

    Private Shared ReadOnly IncludeInactiveProperty As PropertyInfo(Of Boolean) =
     RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)>
    Public Property IncludeInactive() As Boolean
      Get
        Return GetProperty(IncludeInactiveProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(IncludeInactiveProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Registered through an explicit PropertyInfo under the name "CostCentreId", not through a
    ''' lambda, so that string is the name this field carries inside the property system.
    ''' </summary>
    Private Shared ReadOnly CostCategoryIdProperty As PropertyInfo(Of String) =
                       RegisterProperty(Of String)(GetType(CostCategoryListReportPlatform),
                       New PropertyInfo(Of String)("CostCentreId"))
    Public Property CostCategoryId() As String
      Get
        Return GetProperty(CostCategoryIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(CostCategoryIdProperty, value)
      End Set
    End Property

#End Region


#Region " Common Overrides "

    ''' <summary>
    ''' Write-only entry point for the list the base class supplies. Whatever string arrives is
    ''' stored unchanged in CostCategoryId, which GetReportData sends as the table parameter.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList() As String
      Set(ByVal value As String)
        CostCategoryId = value
      End Set
    End Property
#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " Data Access "
    Public Overrides Function GetReportData() As DataSet

      ' The command is built by hand as a stored-procedure call rather than through
      ' CreateReportCommand. Both Using blocks dispose the command and the connection manager once
      ' LoadDataSet has filled the DataSet, even though the Return is inside them.
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[rpt].[CostCategoryList]"
          cmd.Parameters.AddTableParameter("@CostCategoryId", CostCategoryId)
          cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

          Return LoadDataSet(cmd, "Company", "CostCategory")

        End Using
      End Using

    End Function
    Public Shared Function GetReport(ByVal defaultTemplate As String) As CostCategoryListReportPlatform
      Return GetObject("Cost Categories", defaultTemplate)
    End Function

#End Region
  End Class

End Namespace
