' Holds the filter settings for the Departments report, built the same way as the Areas report but
' over departments. DepartmentId and IncludeInactive carry the filters, and SourceList writes an
' incoming list into DepartmentId. GetReportData passes both values to [rpt].[Departments] and
' returns the loaded DataSet. GetReport creates the object under the report name "Departments",
' and the constructor runs the rules once at creation.
Imports System.Security.Permissions
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Service
<Serializable()>
Public Class DepartmentReportPlatform
    Inherits ReportingBusinessBase(Of DepartmentReportPlatform)

#Region "Business Properties"

#Region "Departments"
    Private Shared ReadOnly _DepartmentIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepartmentId)

    Public Property DepartmentId As String
        Get
            Return GetProperty(_DepartmentIdProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DepartmentIdProperty, value)
        End Set
    End Property

#End Region

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    ''' <summary>
    ''' The attribute marks IncludeInactive as a Filtering parameter edited with a DevExpress
    ''' CheckEdit, with 0 as its last argument.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)>
    Public Property IncludeInactive() As Boolean
        Get
            Return GetProperty(_IncludeInactiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludeInactiveProperty, value)
        End Set
    End Property

#End Region

#Region "Source List"

    Public Overrides WriteOnly Property SourceList As String
        Set(ByVal value As String)
            ' A caller that supplies a source list is, in effect, setting the DepartmentId filter,
            ' because this setter stores nothing else.
            DepartmentId = value
        End Set
    End Property

#End Region

#Region "Factory Methods"

    Sub New()
        ' CheckRules runs every registered rule right away, so any broken rules show up before a
        ' caller changes a property.
        Me.ValidationRules.CheckRules()
    End Sub

    Public Shared Function GetReport(ByVal defaultTemplate As String) As DepartmentReportPlatform
        Return GetObject("Departments", defaultTemplate)
    End Function

#End Region

#Region "Report Data Access"

    Public Overrides Function GetReportData() As DataSet
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[Departments]")
                ' The parameter name must match the stored procedure's @DepartmentId; DepartmentId
                ' is passed unchanged as a string to AddTableParameter.
                cmd.Parameters.AddTableParameter("@DepartmentId", DepartmentId)
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                ' The DataSet is returned from inside the Using blocks, and VB still disposes the
                ' command and manager afterwards; the table names are Company and Department.
                Return LoadDataSet(cmd, "Company", "Department")
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
