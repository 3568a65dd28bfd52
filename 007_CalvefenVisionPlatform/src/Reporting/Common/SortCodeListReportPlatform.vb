' Supplies the data for the sort code list report. GetReport obtains an instance for the Sort
' Codes report with the given template, and the inherited SourceList setter stores the selected
' ids in SortCodeId. GetReportData runs [rpt].[SortCodeList] with that value and returns the
' loaded DataSet.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient

Namespace Reporting.Common


    <Serializable()>
    Public Class SortCodeListReportPlatform
        Inherits ReportingBusinessBase(Of SortCodeListReportPlatform)


#Region " Business Methods "

        ''' <summary>
        ''' Registered as a CSLA managed property. The lambda ties the registration to the
        ''' SortCodeId property, so a rename of the property keeps the registration in step.
        ''' </summary>
        Private Shared ReadOnly _SortCodeIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeId)
        Public Property SortCodeId() As String
            Get
                Return GetProperty(_SortCodeIdProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodeIdProperty, value)
            End Set
        End Property

        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                Me.SortCodeId = value
            End Set
        End Property

        Public Shared Function GetReport(ByVal defaultTemplate As String) As SortCodeListReportPlatform
            Return GetObject("Sort Codes", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet

            Dim result As DataSet

            ' The DataSet is assigned inside the Using blocks and returned after the command and
            ' the connection manager are disposed. This works because a DataSet keeps its rows
            ' after its source closes.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[SortCodeList]")
                    cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCodeId.ToString)

                    result = Me.LoadDataSet(cmd, "Company", "SortCode")

                End Using
            End Using

            Return result

        End Function
#End Region

    End Class

End Namespace
