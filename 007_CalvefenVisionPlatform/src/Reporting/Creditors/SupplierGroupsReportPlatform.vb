Option Strict On
Option Explicit On

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Reporting.Creditors

  ''' <summary>
  ''' Parameters for the supplier groups report. The groups to list arrive through SourceList.
  ''' </summary>
  <Serializable()>
  Public Class SupplierGroupsReportPlatform
    Inherits ReportingBusinessBase(Of SupplierGroupsReportPlatform)

#Region " Business Properties "

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    ''' <summary>
    ''' Shows the flag as a check box among the filtering parameters.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", _
                     ParameterControlCategory.Filtering, 0)> _
    Public Property IncludeInactive() As Boolean
      Get
        Return GetProperty(_IncludeInactiveProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IncludeInactiveProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Holds the raw group list exactly as given to SourceList; no parsing or checking happens
    ''' here.
    ''' </summary>
    Private Shared ReadOnly _SupplierGroupIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierGroupId)
    Public Property SupplierGroupId() As String
      Get
        Return GetProperty(_SupplierGroupIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SupplierGroupIdProperty, value)
      End Set
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Builds the report object under the name "Supplier Groups" with the caller's template.
    ''' </summary>
    Public Shared Function GetReport(ByVal defaultTemplate As String) As SupplierGroupsReportPlatform
      Return GetObject("Supplier Groups", defaultTemplate)
    End Function

    ''' <summary>
    ''' Write-only because the list is only passed through: it is stored in SupplierGroupId so that
    ''' GetReportData can send it on.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList() As String
      Set(ByVal value As String)
        SupplierGroupId = value
      End Set
    End Property

#End Region

#Region " Data Access "

    Public Overrides Function GetReportData() As System.Data.DataSet
      ' Both the connection and the command sit in Using blocks, so they are disposed even if
      ' loading the data set throws.
      Using MainConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ConnectionManager.CreateReportCommand(MainConnection.Connection, "[rpt].[SupplierGroups]")

          ' The group list goes in as a table parameter rather than a plain string.
          cmd.Parameters.AddTableParameter("@SupplierGroupId", SupplierGroupId)
          cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          ' The names label the returned result sets in order: company first, then groups, then
          ' accounts.
          Return LoadDataSet(cmd, New String() {"Company", "SupplierGroup", "AccountsTable"})
        End Using
      End Using
    End Function

#End Region

  End Class

End Namespace
