Imports System.Data.SqlClient

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Extensions

Imports Calvefen.Vision.Platform.Core.Security.Authorisation

Namespace Reporting.Common

    ''' <summary>
    ''' Report over priorities, filtered by the selected ids and an inactive switch.
    ''' </summary>
    <Serializable()> _
    Public Class PriorityListReportPlatform
        Inherits ReportingBusinessBase(Of PriorityListReportPlatform)


#Region " Business Properties "

        ''' <summary>
        ''' Builds the data for a priority list report as a CSLA-style business object. GetReport
        ''' obtains an instance by lookup name and template, and the host then fills PriorityId
        ''' through SourceList and IncludeInactive through its filtering control. GetReportData
        ''' reads both values at call time, runs a stored procedure on the platform connection and
        ''' returns its two result sets as named tables. Both properties must therefore be set
        ''' before GetReportData is called.
        ''' </summary>
        Private Shared ReadOnly _PriorityIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(PriorityListReportPlatform), New PropertyInfo(Of String)("PriorityId"))
        Public Property PriorityId() As String
            Get
                Return GetProperty(_PriorityIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PriorityIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered from a lambda, so the property name comes from IncludeInactive itself rather
        ''' than from a string literal as it does for PriorityId.
        ''' </summary>
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

        ''' <summary>
        ''' Exposes the flag to the report host as a CheckEdit control in the Filtering category.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 1, "")>
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get

            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

#End Region

#Region " Report Properties "

        ''' <summary>
        ''' The host's pick-list selection ends up in PriorityId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                ' Each assignment replaces the current PriorityId, and because this property is
                ' write-only, the value can be read back only through PriorityId.
                PriorityId = value
            End Set
        End Property

#End Region

#Region " Factory Methods "

        Public Shared Function GetReport(ByVal defaultTemplate As String) As PriorityListReportPlatform
            ' "Priorities" is the name given to the base lookup along with the default template.
            Return GetObject("Priorities", defaultTemplate)
        End Function

#End Region

        Public Overrides Function GetReportData() As System.Data.DataSet

            ' The nested Using blocks dispose the command and the connection manager even if
            ' LoadDataSet throws, and otherwise after the DataSet has been built.
            Using imanager As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = imanager.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[rpt].[PriorityList]"

                    ' Both parameters are always sent, so [rpt].[PriorityList] must declare
                    ' @PriorityId and @IncludeInactive.
                    command.Parameters.AddTableParameter("@PriorityId", PriorityId)
                    ' If IncludeInactive was never set, it is sent as False, the Boolean default.
                    command.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    ' Result tables are named Company and Priorities.
                    Return LoadDataSet(command, New String() {"Company", "Priorities"})
                End Using
            End Using

        End Function

    End Class

End Namespace
