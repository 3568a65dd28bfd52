' Produces the stock take report. GetReport obtains an instance by a fixed report name and the
' caller's template. GetReportData runs the stock take report procedure for the transaction held
' in TransactionId and loads its results into a DataSet under the eight table names listed.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Reporting.Inventory

    <Serializable()> _
    Public Class StocktakeReportPlatform
        Inherits ReportingBusinessBase(Of StocktakeReportPlatform)

        Implements ITransactionReporting

#Region " Properties "

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(d) d.TransactionType)
        Public Property TransactionType() As Enumerations.TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(value As Enumerations.TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            MyBase.New()

        End Sub

        Public Shared Function GetReport(ByVal defaultTemplate As String) As StocktakeReportPlatform

            ' Delegates to the base GetObject with the fixed report name "Stock Take" and the
            ' caller's template.
            Return GetObject("Stock Take", defaultTemplate)

        End Function

#End Region

#Region " Reporting "

        Public Overrides Function GetReportData() As System.Data.DataSet
            ' The Return sits inside both Using blocks, so LoadDataSet finishes reading before the
            ' command and connection are disposed.
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[StockTake]")
                    cmd.Parameters.AddWithValue("@StockTakeId", Me.TransactionId)

                    Return LoadDataSet(cmd, New String() {"Company", "Stocktake", "StocktakeLine", "ProductTable", "LocationTable", "SerialNumberList", "LotNumberList", "ProductBinsExpanded"})
                End Using
            End Using
        End Function
#End Region

    End Class

End Namespace
