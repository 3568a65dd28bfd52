' Describes the Approval Groups report and the filter values a caller sets on it: an approval
' group id string and an include-inactive flag. GetReport creates the object through the base
' GetObject, passing the report title and a template. SourceList feeds the caller's selection into
' ApprovalGroupId. GetReportData passes both values to the [rpt].[ApprovalGroupList] stored
' procedure and loads its result sets into a DataSet.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Creditors
    <Serializable()> _
    Public Class ApprovalGroupsReportPlatform
        Inherits ReportingBusinessBase(Of ApprovalGroupsReportPlatform)

#Region " Properties "

        Private Shared ReadOnly _ApprovalGroupIdProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.ApprovalGroupId)
        Public Property ApprovalGroupId As String
            Get
                Return GetProperty(_ApprovalGroupIdProperty)
            End Get
            Set(value As String)
                SetProperty(_ApprovalGroupIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' Marks the flag as a filtering parameter edited with a check box at position 0. The empty
        ''' final argument leaves out the SQL text that other report parameters use to turn selected
        ''' ids into codes.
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

        ''' <summary>
        ''' Write-only entry point: the caller's selection is copied into ApprovalGroupId unchanged.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                ApprovalGroupId = value
            End Set
        End Property

#Region " Factory Methods "

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ApprovalGroupsReportPlatform
            Return GetObject("Approval Groups", defaultTemplate)
        End Function

#End Region

        Public Overrides Function GetReportData() As DataSet

            Dim ds As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ApprovalGroupList]")

                    ' The id string goes through the AddTableParameter extension, while the flag
                    ' below goes through AddWithValue.
                    cmd.Parameters.AddTableParameter("@ApprovalGroupId", ApprovalGroupId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' Gives names for the four tables loaded into the DataSet. If the procedure's
                    ' result sets change, these names need to change with them.
                    ds = LoadDataSet(cmd, {"Company", "ApprovalGroup", "ApprovalGroupUser", "ApprovalGroupLimit"})
                End Using
            End Using

            Return ds
        End Function

    End Class
End Namespace
