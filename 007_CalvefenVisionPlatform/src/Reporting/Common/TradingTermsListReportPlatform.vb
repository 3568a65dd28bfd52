' Supplies the data for the trading terms list report. GetReport obtains an instance for the
' Trading Terms report with the given template, and the inherited SourceList setter stores the
' selected ids in TradingTermId. GetReportData runs [rpt].[TradingTermList] with that value and
' returns the loaded DataSet.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Imports System.Data.SqlClient

Namespace Reporting.Common
    ''' <summary>
    ''' Trading terms selection
    ''' </summary>
    <Serializable()>
    Public Class TradingTermsListReportPlatform
        Inherits ReportingBusinessBase(Of TradingTermsListReportPlatform)

#Region " Business Methods "


        ''' <summary>
        ''' Registered with the property name as a string literal instead of a lambda, so renaming
        ''' the property does not update the text. The literal must be kept equal to TradingTermId
        ''' by hand, because CSLA uses it as the property's name for change notification and rules.
        ''' </summary>
        Private Shared ReadOnly _TradingTermIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(TradingTermsListReportPlatform), New PropertyInfo(Of String)("TradingTermId"))
        Public Property TradingTermId() As String
            Get
                Return GetProperty(_TradingTermIdProperty)
            End Get
            Set(value As String)
                SetProperty(_TradingTermIdProperty, value)
            End Set
        End Property

        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                Me.TradingTermId = value
            End Set
        End Property


        Public Shared Function GetReport(ByVal defaultTemplate As String) As TradingTermsListReportPlatform
            Return GetObject("Trading Terms", defaultTemplate)
        End Function


        Public Overrides Function GetReportData() As System.Data.DataSet

            Dim result As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[TradingTermList]")
                    ' The id text is passed to the AddTableParameter extension as a string, with
                    ' no conversion here.
                    cmd.Parameters.AddTableParameter("@TradingTermId", Me.TradingTermId)

                    result = Me.LoadDataSet(cmd, "Company", "TradingTermList")

                End Using
            End Using

            Return result

        End Function

#End Region

    End Class

End Namespace
