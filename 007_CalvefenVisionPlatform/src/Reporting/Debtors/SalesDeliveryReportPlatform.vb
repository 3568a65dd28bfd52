Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.Debtors
    ''' <summary>
    ''' Sales Delivery report
    ''' </summary>
    <Serializable()>
    Public Class SalesDeliveryReportPlatform
        Inherits ReportingBusinessBase(Of SalesDeliveryReportPlatform)
        Implements ITransactionReporting

#Region " Business Properties & Methods "

#Region " Properties "

        ''' <summary>
        ''' The shared descriptor is registered once for the type, and the lambda names the property
        ''' it describes; the getter and setter below read and write the value through this
        ''' descriptor, not through a backing field.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        ''' <summary>
        ''' This implements ITransactionReporting, so code holding only the interface can set the
        ''' id. GetReportData sends whatever value is here when it runs, so set it first.
        ''' </summary>
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered the same way as TransactionId, but nothing in this class reads the value
        ''' back.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
        ''' <summary>
        ''' This is kept only to satisfy ITransactionReporting. Changing it leaves the report's data
        ''' unchanged.
        ''' </summary>
        Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(value As TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Public, unlike the credit and invoice reports, so this report can also be created with
        ''' New.
        ''' </summary>
        Public Sub New()


        End Sub

        ''' <summary>
        ''' Overloads Shared hides base methods of the same name only where the signature matches.
        ''' This overload fixes the report name to "Sales Delivery" and passes the caller's template
        ''' through unchanged.
        ''' </summary>
        Public Overloads Shared Function GetReport(defaultTemplate As String) As SalesDeliveryReportPlatform

            Return GetObject("Sales Delivery", defaultTemplate)

        End Function

        ''' <summary>
        ''' The data is built on each call from the current TransactionId, and nothing is cached
        ''' between calls.
        ''' </summary>
        Public Overrides Function GetReportData() As System.Data.DataSet

            ' The command is disposed before the company manager that owns its connection. Both
            ' are disposed only after LoadDataSet returns, so the data must be fully read inside
            ' these blocks.
            Using DataContext = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' The command is created on this manager's connection, so it cannot outlive the
                ' outer Using.
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(DataContext.Connection, "[rpt].[SalesDelivery]")

                    ' Only TransactionId is sent, as @SalesDeliveryId. TransactionType does not
                    ' affect the query.
                    cmd.Parameters.AddWithValue("@SalesDeliveryId", Me.TransactionId)

                    ' The DataSet is returned as loaded, with no ReceiptTable and no summary step.
                    ' GetParameters is not overridden, so TaxInvoiceDetailsReqdMinValue is not
                    ' added for this report.
                    Return LoadDataSet(cmd, _
                                           "Company", _
                                           "OrderCustomer",
                                           "Customer", _
                                           "InvoiceCustomer", _
                                           "Delivery", _
                                           "DeliveryLine", _
                                           "ProductTable", _
                                           "AccountTable", _
                                           "JobTable", _
                                           "ServiceRequestExpanded", _
                                           "ServiceItemExpanded", _
                                           "JobTransaction", _
                                           "SerialNumbersTable", _
                                           "LotNumbersTable", _
                                           "RecipeTable", _
                                           "MaterialTable", _
                                           "Pictures", _
                                           "BarcodeTable", _
                                           "ProductBinsExpanded")

                End Using
            End Using

        End Function

    End Class
End Namespace
