' Report business object for the status list report. SourceList writes the selected statuses into
' StatusId. GetReportData runs the [rpt].[StatusList] stored procedure with that string as a table
' parameter and returns the loaded data set. Unlike the other report objects here, it has no
' inactive filter and builds its command directly on the connection.
Imports System.Data.SqlClient

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Extensions

Imports Calvefen.Vision.Platform.Core.Security.Authorisation

Namespace Reporting.Common

    <Serializable()> _
    Public Class StatusListReportPlatform
        Inherits ReportingBusinessBase(Of StatusListReportPlatform)


#Region " Business Properties "

        ''' <summary>
        ''' Registered by a name string, so "StatusId" must be kept equal to the property name by
        ''' hand.
        ''' </summary>
        Private Shared ReadOnly _StatusIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(StatusListReportPlatform), New PropertyInfo(Of String)("StatusId"))
        Public Property StatusId() As String
            Get
                Return GetProperty(_StatusIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StatusIdProperty, value)
            End Set
        End Property

#End Region

#Region " Report Properties "

        ''' <summary>
        ''' Base report's hook for the chosen source; it only stores the value in StatusId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                StatusId = value
            End Set
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes the fixed name Statuses and the caller's default template to the inherited
        ''' GetObject.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As StatusListReportPlatform
            Return GetObject("Statuses", defaultTemplate)
        End Function

#End Region

        Public Overrides Function GetReportData() As System.Data.DataSet

            Using imanager As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The command is created on the connection and marked as a stored procedure here,
                ' rather than through ConnectionManager.CreateReportCommand as the sibling reports
                ' do.
                Using command As SqlCommand = imanager.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[rpt].[StatusList]"

                    ' The status ids go through the AddTableParameter extension unchanged.
                    command.Parameters.AddTableParameter("@StatusId", StatusId)
                    ' The result sets are named Company and Statuses; anything reading the data
                    ' set by table name depends on these.
                    Return LoadDataSet(command, New String() {"Company", "Statuses"})
                End Using
            End Using

        End Function

    End Class

End Namespace
