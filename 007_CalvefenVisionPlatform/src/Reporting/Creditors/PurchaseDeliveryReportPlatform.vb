Imports Csla

Namespace Reporting.Creditors


    ''' <summary>
    ''' Printable purchase delivery document for a single transaction, identified through
    ''' ITransactionReporting.
    ''' </summary>
    <Serializable()> _
    Public Class PurchaseDeliveryReportPlatform
        Inherits ReportingBusinessBase(Of PurchaseDeliveryReportPlatform)
        Implements ITransactionReporting

#Region "Business Properties & Methods"

        ''' <summary>
        ''' Registers TransactionId as a managed property, so its value lives in the base class's
        ''' property store and not in a backing field.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registers TransactionType in the same property store as TransactionId.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Core.Enumerations.TransactionType) = RegisterProperty(Of Core.Enumerations.TransactionType)(Function(d) d.TransactionType)
        ''' <summary>
        ''' GetReportData never reads this value; it is held only to fulfil ITransactionReporting.
        ''' </summary>
        Public Property TransactionType() As Core.Enumerations.TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal value As Core.Enumerations.TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#Region " Report Code "

        ''' <summary>
        ''' The constructor is private, so instances come only from GetReport.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Does not set TransactionId, so the caller assigns it on the returned object before any
        ''' data is loaded.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As PurchaseDeliveryReportPlatform

            ' Hands the fixed report name and the caller's default template to the inherited
            ' GetObject, which builds the instance.
            Return GetObject("Purchase Delivery", defaultTemplate)

        End Function

        Public Overrides Function GetReportData() As DataSet
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' The command targets the [rpt].[PurchaseDelivery] stored procedure over the
                ' connection of the platform company manager opened just above.
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[PurchaseDelivery]")
                    cmd.Parameters.AddWithValue("@PurchaseDeliveryId", Me.TransactionId)
                    ' Compared with the credit report, this list has Delivery and DeliveryLine in
                    ' place of Credit and CreditLine, plus an extra BarcodeTable; LoadDataSet
                    ' finishes before the Using blocks dispose the command and connection.
                    Return LoadDataSet(cmd, {"Company", "OrderSupplierTable", "InvoiceSupplierTable", "Delivery", "DeliveryLine", "ProductTable", "AccountTable", "SerialNumbersTable", "LotNumbersTable", _
                                                "JobTable", "Pictures", "FixedAssetTable", "BarcodeTable", "ProductBinsExpanded"})
                End Using
            End Using

        End Function

#End Region

    End Class


End Namespace
