' Supplies the data for the schedule list report from the [rpt].[ScheduleList] stored procedure.
' The inherited SourceList setter stores the selected ids in ScheduleId. IncludeInactive is a
' separate filter that the report parameter UI can show as a check box. GetReportData passes both
' values to the procedure and returns the loaded DataSet.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient
Namespace Reporting.Common
    ''' <summary>
    ''' Schedule selection, with filters for active and inactive permutations.
    ''' </summary>
    <Serializable()>
    Public Class ScheduleListReportPlatform
        Inherits ReportingBusinessBase(Of ScheduleListReportPlatform)


#Region " Business Methods "

        Private Shared ReadOnly _ScheduleIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ScheduleId)
        Public Property ScheduleId() As String
            Get
                Return GetProperty(_ScheduleIdProperty)
            End Get
            Set(value As String)
                SetProperty(_ScheduleIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' The attribute names the editor control type as a string and places it in the Filtering
        ''' category. Until it is set, the managed Boolean reads False.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Write-only: whatever the base class assigns as the source list becomes ScheduleId, and
        ''' the value can only be read back through ScheduleId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                Me.ScheduleId = value
            End Set
        End Property

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ScheduleListReportPlatform
            Return GetObject("Schedules", defaultTemplate)
        End Function


        Public Overrides Function GetReportData() As DataSet

            Dim result As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ScheduleList]")
                    cmd.Parameters.AddTableParameter("@ScheduleId", Me.ScheduleId)
                    ' AddWithValue infers a bit parameter from the Boolean, so False sends 0 and
                    ' True sends 1.
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)

                    result = Me.LoadDataSet(cmd, "Company", "ScheduleList")
                End Using
            End Using

            Return result

        End Function

#End Region

    End Class

End Namespace
