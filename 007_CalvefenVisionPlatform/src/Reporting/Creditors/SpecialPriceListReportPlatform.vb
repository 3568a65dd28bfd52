' Gives the special price list report its parameters and data. SpecialPriceId carries the
' identifiers the report covers and is filled through the SourceList setter, not shown as a
' parameter control. IncludeInactive is the only property with a ReportParameter attribute.
' GetReportData sends both to [rpt].[SupplierSpecialPriceList] and loads the Company and
' SpecialPrice tables.
Option Strict On
Option Explicit On

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Reporting.Creditors

  <Serializable()>
  Public Class SpecialPriceListReportPlatform
    Inherits ReportingBusinessBase(Of SpecialPriceListReportPlatform)

#Region " Business Properties "

    Private Shared ReadOnly _SpecialPriceIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SpecialPriceId)
    Public Property SpecialPriceId() As String
      Get
        Return GetProperty(_SpecialPriceIdProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SpecialPriceIdProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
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

#End Region

#Region " Factory Methods "

    Public Shared Function GetReport(ByVal defaultTemplate As String) As SpecialPriceListReportPlatform
      Return GetObject("Special Prices", defaultTemplate)
    End Function

    ''' <summary>
    ''' Overrides the base SourceList hook so that a list handed to the report lands in
    ''' SpecialPriceId. The property is write-only, so the identifiers are read back through
    ''' SpecialPriceId.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList() As String
      Set(ByVal value As String)
        SpecialPriceId = value
      End Set
    End Property
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Get special price report data, pass in the IncludeInactive and special price identifiers to the stored procedure
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetReportData() As System.Data.DataSet
      Using MainConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ConnectionManager.CreateReportCommand(MainConnection.Connection, "[rpt].[SupplierSpecialPriceList]")

          ' The identifier string goes as a table-valued parameter, the same way the outstanding
          ' order report sends its Id lists.
          cmd.Parameters.AddTableParameter("@SpecialPriceId", SpecialPriceId.ToString)
          cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          Return LoadDataSet(cmd, New String() {"Company", "SpecialPrice"})
        End Using
      End Using
    End Function

#End Region

  End Class

End Namespace
