' Builds the Request Types report, which filters on a request-type id and an include-inactive flag
' held as CSLA managed properties. When the report data is requested, both values become
' parameters of the [rpt].[RequestTypes] stored procedure. The base class's SourceList hook feeds
' the id filter, so a caller-supplied list ends up in @RequestTypeId. GetReport creates an
' instance under a fixed report title and the given template.
#Region " Imports "

Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

#End Region

Namespace Reporting.Service

    <Serializable()>
    Public Class RequestTypeReportPlatform : Inherits ReportingBusinessBase(Of RequestTypeReportPlatform)

#Region " Private Fields "

        ''' <summary>
        ''' Registered through a lambda, so the managed property takes its name from RequestTypeId
        ''' itself; the getter and setter below go through this field rather than a backing
        ''' variable.
        ''' </summary>
        Private Shared ReadOnly _RequestTypeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RequestTypeId)
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

#End Region

#Region " Properites "

        Public Property RequestTypeId As String
            Get
                Return GetProperty(_RequestTypeIdProperty)
            End Get
            Set(value As String)
                SetProperty(_RequestTypeIdProperty, value)
            End Set
        End Property

        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering)>
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                RequestTypeId = value
            End Set
        End Property

#End Region

#Region " Constructors "

        Sub New()
            MyBase.New()
            ' Runs the validation rules once at construction, so the broken-rule state matches the
            ' initial property values before any edit.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Report-Specific Public Methods "

        Public Shared Function GetReport(ByVal defaultTemplate As String) As RequestTypeReportPlatform
            Return GetObject("Request Types", defaultTemplate)
        End Function

#End Region

#Region " Report Implementation"

        Public Overrides Function GetReportData() As DataSet
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The command and the connection manager are both disposed when their Using blocks
                ' end, and that includes leaving through the Return below.
                Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[RequestTypes]")
                    'Parameters
                    cm.Parameters.AddTableParameter("@RequestTypeId", RequestTypeId)
                    cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    Return LoadDataSet(cm, "Company", "RequestType")
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
