' Supplies the data for the analysis code list report. GetReport obtains an instance for the
' Analysis Codes report with the given template, and the inherited SourceList setter stores the
' selected ids in the AnalysisCodeId managed property. GetReportData then runs the
' [rpt].[AnalysisCodeList] stored procedure with that value and returns the loaded DataSet.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient

Namespace Reporting.Common

    <Serializable()>
    Public Class AnalysisCodeListReportPlatform
        Inherits ReportingBusinessBase(Of AnalysisCodeListReportPlatform)

#Region " Business Methods "

        ''' <summary>
        ''' Registered as a CSLA managed property, so GetProperty and SetProperty go through the
        ''' field manager, which raises property change notification on set.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeId)
        Public Property AnalysisCodeId() As String
            Get
                Return GetProperty(_AnalysisCodeIdProperty)
            End Get
            Set(value As String)
                SetProperty(_AnalysisCodeIdProperty, value)
            End Set
        End Property

        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                Me.AnalysisCodeId = value
            End Set
        End Property

        Public Shared Function GetReport(ByVal defaultTemplate As String) As AnalysisCodeListReportPlatform
            Return GetObject("Analysis Codes", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet

            Dim result As DataSet

            ' The connection manager and the command are both disposed when these blocks end. The
            ' result is still usable afterwards because a DataSet keeps its rows in memory once
            ' loaded.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[AnalysisCodeList]")
                    cmd.Parameters.AddTableParameter("@AnalysisCodeId", Me.AnalysisCodeId.ToString)

                    result = Me.LoadDataSet(cmd, "Company", "AnalysisCode")

                End Using
            End Using

            Return result

        End Function

#End Region

    End Class

End Namespace
