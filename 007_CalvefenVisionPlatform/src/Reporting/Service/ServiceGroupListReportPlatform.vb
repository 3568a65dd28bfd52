' Collects the filters for the Service Groups list report and fetches its data. ServiceGroupId,
' which SourceList can also fill, and IncludeInactive are sent to the [rpt].[ServiceGroupList]
' stored procedure. The results are loaded into a DataSet with Company and ServiceGroup tables.
' GetReport creates the object under the report name "Service Groups".
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Service
<Serializable()>
Public Class ServiceGroupListReportPlatform
    Inherits ReportingBusinessBase(Of ServiceGroupListReportPlatform)

    ''' <summary>
    ''' This property is registered by passing the type and the name string "ServiceGroupId", not a
    ''' lambda, so the string must stay equal to the property name below; the compiler will not
    ''' catch a mismatch after a rename.
    ''' </summary>
    Private Shared ReadOnly _ServiceGroupIdProperty As PropertyInfo(Of String) = _
        RegisterProperty(GetType(ServiceGroupListReportPlatform), New PropertyInfo(Of String)("ServiceGroupId"))
    Public Property ServiceGroupId As String
        Get
            Return GetProperty(_ServiceGroupIdProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ServiceGroupIdProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)>
    Public Property IncludeInactive() As Boolean
        Get
            Return GetProperty(_IncludeInactiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IncludeInactiveProperty, value)
        End Set
    End Property

#Region "ReportBase"

    Public Overrides WriteOnly Property SourceList() As String
        Set(ByVal value As String)
            ServiceGroupId = value
        End Set
    End Property

    Public Overrides Function GetReportData() As System.Data.DataSet
        Dim reportDataSet As DataSet
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' The command is built directly from the connection rather than through
            ' CreateReportCommand, so the command type and procedure name have to be set here by
            ' hand.
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = System.Data.CommandType.StoredProcedure
                cmd.CommandText = "[rpt].[ServiceGroupList]"
                ' The stored procedure parameter is named @GroupId even though the property is
                ' ServiceGroupId.
                cmd.Parameters.AddTableParameter("@GroupId", ServiceGroupId)
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                reportDataSet = LoadDataSet(cmd, "Company", "ServiceGroup")
            End Using
        End Using
        ' The DataSet is held in a local and returned only after both Using blocks have closed, so
        ' the command and manager are already disposed when the caller gets it.
        Return reportDataSet
    End Function

#End Region

    Public Shared Function GetReport(ByVal defaultTemplate As String) As ServiceGroupListReportPlatform
        Return GetObject("Service Groups", defaultTemplate)
    End Function
End Class
End Namespace
