' Holds the filter settings for the Areas report and turns them into report data. AreaId and
' IncludeInactive carry the filter values, and SourceList gives outside callers a way to fill
' AreaId. GetReportData sends both values to the [rpt].[Areas] stored procedure. Instances come
' from GetReport, which passes the report name and template to the base GetObject, and the
' constructor runs the validation rules so a new object starts with its rules already evaluated.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Service
<Serializable()>
Public Class AreaReportPlatform
    Inherits ReportingBusinessBase(Of AreaReportPlatform)

#Region "Business Properties"

#Region "Areas"
    Private Shared ReadOnly _AreaIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AreaId)

    Public Property AreaId As String
        Get
            Return GetProperty(_AreaIdProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_AreaIdProperty, value)
        End Set
    End Property


#End Region

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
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

    ''' <summary>
    ''' Setting a source list only fills the AreaId filter; the property has no getter, so the value
    ''' is read back through AreaId.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
        Set(ByVal value As String)
            AreaId = value
        End Set
    End Property

#End Region

#Region "Factory Methods"

    Sub New()
        Me.ValidationRules.CheckRules()
    End Sub

    Public Shared Function GetReport(ByVal defaultTemplate As String) As AreaReportPlatform
        Return GetObject("Areas", defaultTemplate)
    End Function

#End Region

#Region "Report Data Access"

    Public Overrides Function GetReportData() As DataSet
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[Areas]")
                ' AreaId goes to AddTableParameter as the raw string, while IncludeInactive is
                ' passed as a plain Boolean value.
                cmd.Parameters.AddTableParameter("@AreaId", AreaId)
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                ' Returning inside both Using blocks still disposes cmd and then mgr once
                ' LoadDataSet has produced the DataSet; Company and Area are the table names
                ' handed to it.
                Return LoadDataSet(cmd, "Company", "Area")
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
