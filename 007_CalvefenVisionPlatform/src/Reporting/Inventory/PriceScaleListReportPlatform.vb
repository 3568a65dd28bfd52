' Describes the Price Scales report, holding a price scale id string and an include-inactive flag.
' GetReport builds the object through the base GetObject with a title and template, and SourceList
' copies the caller's selection into PriceScaleId. GetReportData opens a platform connection and
' passes both values to the [rpt].[PriceScaleList] stored procedure. It then loads the Company and
' PriceScale tables into the returned DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions


Namespace Reporting.Inventory

    <Serializable()>
    Public Class PriceScaleListReportPlatform
        Inherits ReportingBusinessBase(Of PriceScaleListReportPlatform)

#Region " Properties "

        ''' <summary>
        ''' Registered with an explicit owner type and a name string rather than a lambda, so the
        ''' string must be kept equal to the property name when either is renamed.
        ''' </summary>
        Private Shared ReadOnly _PriceScaleIdProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(GetType(PriceScaleListReportPlatform), New PropertyInfo(Of String)("PriceScaleId"))
        Public Property PriceScaleId As String
            Get
                Return GetProperty(_PriceScaleIdProperty)
            End Get
            Set(value As String)
                SetProperty(_PriceScaleIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' A check-box filter at position 0; its empty last argument means no SQL is given to build
        ''' a display string from ids.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")>
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

#End Region

        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                ' Whatever selection the caller supplies replaces PriceScaleId as is.
                PriceScaleId = value ' -> Custom
            End Set
        End Property

        Public Shared Function GetReport(defaultTemplate As String) As PriceScaleListReportPlatform
            Return GetObject("Price Scales", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet
            Dim ds As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[PriceScaleList]")

                    ' The id string is sent through the AddTableParameter extension; the Boolean
                    ' flag is sent with AddWithValue.
                    cmd.Parameters.AddTableParameter("@PriceScaleId", PriceScaleId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ds = LoadDataSet(cmd, {"Company", "PriceScale"})
                End Using
            End Using

            Return ds

        End Function

    End Class

End Namespace
