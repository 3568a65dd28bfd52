' Report object for special prices and discounts. It holds a special price id list and an inactive
' flag as CSLA-managed properties. GetReport builds the instance through the base factory, and
' SourceList supplies the ids. GetReportData sends both values to the
' [rpt].[CustomerSpecialPriceList] stored procedure and returns the loaded DataSet.
Imports System.Drawing.Design
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.Debtors

    <Serializable()> _
    Public Class SpecialPriceListReportPlatform

        Inherits ReportingBusinessBase(Of SpecialPriceListReportPlatform)

        ''' <summary>
        ''' Gets or sets the SpecialPriceId for the Special Price for the Report.
        ''' </summary>
        Public Property SpecialPriceId() As String
            Get
                Return GetProperty(_SpecialPriceIdProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_SpecialPriceIdProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The lambda lets CSLA derive the property name. This property has no ReportParameter
        ''' attribute, so its value is set from code, for example through SourceList.
        ''' </summary>
        Private Shared ReadOnly _SpecialPriceIdProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SpecialPriceId)

        ''' <summary>
        ''' Gets or sets the IncludeInactive for the Report.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

        ''' <summary>
        ''' Write-only override. The caller's list string becomes SpecialPriceId unchanged.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal Value As String)
                Me.SpecialPriceId = Value
            End Set
        End Property

        ''' <summary>
        ''' Uses the shared base factory with the title "Special Prices &amp; Discounts" and the
        ''' caller's template. It sets no filters.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As SpecialPriceListReportPlatform

            Return ReportingBusinessBase(Of SpecialPriceListReportPlatform).GetObject("Special Prices & Discounts", defaultTemplate)

        End Function

        Public Overrides Function GetReportData() As DataSet

            ' The Using blocks dispose the command and the connection manager even when the method
            ' returns from inside them.
            Using ccm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(ccm.Connection, "[rpt].[CustomerSpecialPriceList]")
                    ' SpecialPriceId must be set before this runs, because ToString is called on
                    ' it directly. The result is sent as a table parameter.
                    cmd.Parameters.AddTableParameter("@SpecialPriceId", SpecialPriceId.ToString())
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' LoadDataSet is given the names Company and SpecialPrice along with the
                    ' command.
                    Return LoadDataSet(cmd, "Company", "SpecialPrice")
                End Using
            End Using

        End Function

        Public Sub New()

        End Sub

    End Class

End Namespace
