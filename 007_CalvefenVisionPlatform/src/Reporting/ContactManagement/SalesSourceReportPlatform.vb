' Describes the Sales Sources report, meaning its filter values and how its data is fetched.
' SalesSourceId holds the selected sources as one string, set directly or through SourceList, and
' IncludeInactive is a check-box filter. GetReportData passes both to [rpt].[SalesSources] and
' returns the DataSet loaded from it. GetReport makes the object through the inherited GetObject
' with the title and a template.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports System.Data
Imports System.Data.SqlClient

Namespace Reporting.ContactManagement

    <Serializable()> _
Public Class SalesSourceReportPlatform
        Inherits ReportingBusinessBase(Of SalesSourceReportPlatform)

#Region " Properties "

        ''' <summary>
        ''' The registered name string matches the property name, which keeps the managed value tied
        ''' to this property.
        ''' </summary>
        Private Shared ReadOnly _SalesSourceIdProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(GetType(SalesSourceReportPlatform), New PropertyInfo(Of String)("SalesSourceId"))
        Public Property SalesSourceId() As String
            Get
                Return GetProperty(_SalesSourceIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SalesSourceIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
                RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' The attribute names the DevExpress CheckEdit editor and the Filtering category for this
        ''' parameter.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering)> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Setting the inherited list value stores it as the source id string that GetReportData
        ''' sends to the procedure.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                SalesSourceId = value
            End Set
        End Property

#End Region

#Region " Constructor "

        Public Sub New()
            ' Checking rules in the constructor makes the broken-rule state match the defaults
            ' immediately.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " DataPortal "

        Public Overloads Shared Function GetReport(ByVal defaultTemplate As String) As SalesSourceReportPlatform
            Return GetObject("Sales Sources", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        Public Overrides Function GetReportData() As System.Data.DataSet
            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[SalesSources]")
                    ' The id string is sent as a table parameter and the flag as a plain value.
                    ' LoadDataSet gets the names Company and SalesSources, which code reading
                    ' tables by name depends on.
                    cmd.Parameters.AddTableParameter("@SalesSourceId", SalesSourceId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    Return LoadDataSet(cmd, New String() {"Company", "SalesSources"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
