' Project list report that holds a project id filter and an include-inactive switch. It runs the
' [rpt].[ProjectList] stored procedure on a Platform company connection and returns a DataSet
' whose tables are labelled Company and ProjectList.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions


Namespace Reporting.Project

    <Serializable()>
    Public Class ProjectListReportPlatform
        Inherits ReportingBusinessBase(Of ProjectListReportPlatform)

        ''' <summary>
        ''' This is registered with an explicit owner type and the literal name "ProjectId" instead
        ''' of a lambda, so the string must stay equal to the property name if either is renamed.
        ''' </summary>
        Private Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(ProjectListReportPlatform), New PropertyInfo(Of String)("ProjectId"))
        Public Property ProjectId() As String
            Get
                Return GetProperty(_ProjectIdProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_ProjectIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A source list passed to the report becomes the ProjectId filter.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal Value As String)
                ProjectId = Value
            End Set

        End Property

        ''' <summary>
        ''' This factory passes the fixed title "Projects" and the caller's template to the base
        ''' GetObject.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As ProjectListReportPlatform
            Return GetObject("Projects", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet
            Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[ProjectList]")
                    ' ProjectId goes through AddTableParameter, while IncludeInactive is added as
                    ' a plain value. The command and the connection manager are both disposed when
                    ' the DataSet is returned.
                    cmd.Parameters.AddTableParameter("@ProjectId", ProjectId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    Dim tableNames As String() = New String() {"Company", "ProjectList"}
                    Return LoadDataSet(cmd, tableNames)
                End Using
            End Using
        End Function
    End Class
End Namespace
