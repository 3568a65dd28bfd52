Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Reporting.Inventory

    ''' <summary>
    ''' Marked Serializable so CSLA can copy the object across its data portal, as its business
    ''' objects must be.
    ''' </summary>
    <Serializable()> _
    Public Class StockTransferReportPlatform
        Inherits ReportingBusinessBase(Of StockTransferReportPlatform)

        Implements ITransactionReporting

#Region " Properties "

        ''' <summary>
        ''' Registering the PropertyInfo lets GetProperty and SetProperty keep the value in CSLA's
        ''' managed field storage; the lambda names the property it backs.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' GetReportData in this class never reads TransactionType; it is held for callers using
        ''' ITransactionReporting.
        ''' </summary>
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

        ''' <summary>
        ''' Private, so instances come only from GetReport, which loads the "Stock Transfer" report
        ''' with the given template.
        ''' </summary>
        Private Sub New()
            MyBase.New()

        End Sub

        ''' <summary>
        ''' The report name is always "Stock Transfer"; only the template comes from the caller, and
        ''' both go to GetObject.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As StockTransferReportPlatform

            Return GetObject("Stock Transfer", defaultTemplate)
        End Function

#End Region

#Region " Reporting "

        Public Overrides Function GetReportData() As System.Data.DataSet
            ' The nested Using blocks dispose the command and then the company manager, whether
            ' LoadDataSet returns or throws.
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[StockTransfer]")
                    ' An Integer never holds Nothing, so if TransactionId was never set the
                    ' procedure receives 0 rather than a null.
                    cmd.Parameters.AddWithValue("@StockTransferId", Me.TransactionId)

                    ' Ten result sets are named in order, so the procedure must return them in
                    ' this sequence. Bins arrive as separate From and To tables.
                    Return LoadDataSet(cmd, New String() {"Company", "Transfer", "TransferLine", "ProductTable", "JobTable", "ServiceRequestTable", "SerialNumberList", "LotNumberList", "ProductBinsFromExpanded", "ProductBinsToExpanded"})
                End Using
            End Using

        End Function
#End Region

    End Class

End Namespace
