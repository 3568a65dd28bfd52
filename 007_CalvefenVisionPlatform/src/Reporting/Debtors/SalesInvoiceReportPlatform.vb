' Builds the data for printing a single sales invoice. GetReportData runs [rpt].[SalesInvoice] for
' the invoice's TransactionId and loads its result sets under fixed table names.
' ProcessReceiptData then folds the non-account receipts into a text summary on the first Invoice
' row. Instances come only from the shared GetReport, because the constructor is private.
' GetParameters adds the TaxInvoiceDetailsReqdMinValue setting to the inherited parameters so the
' report can use it alongside the data.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.Debtors
    ''' <summary>
    ''' Sales Invoice report
    ''' </summary>
    <Serializable()>
    Public Class SalesInvoiceReportPlatform
        Inherits ReportingBusinessBase(Of SalesInvoiceReportPlatform)
        Implements ITransactionReporting

#Region " Business Properties & Methods "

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

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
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
        ''' Private constructor; use GetReport to create the object.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Supplies the report name "Sales Invoice" together with the template to the inherited
        ''' GetObject.
        ''' </summary>
        Public Overloads Shared Function GetReport(defaultTemplate As String) As SalesInvoiceReportPlatform

            Return GetObject("Sales Invoice", defaultTemplate)

        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet

            Using DataContext = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(DataContext.Connection, "[rpt].[SalesInvoice]")

                    cmd.Parameters.AddWithValue("@SalesInvoiceId", Me.TransactionId)

                    ' ProcessReceiptData reads the tables named ReceiptTable and Invoice from this
                    ' list, so renaming either breaks the summary step.
                    Dim dset = LoadDataSet(cmd, _
                                           "Company", _
                                           "OrderCustomer", _
                                           "DeliveryCustomer", _
                                           "Customer", _
                                           "Invoice", _
                                           "InvoiceLine", _
                                           "ReceiptTable", _
                                           "ProductTable", _
                                           "AccountTable", _
                                           "SerialNumbersTable", _
                                           "LotNumbersTable", _
                                           "JobTable", _
                                           "JobTransaction", _
                                           "ServiceRequestExpanded", _
                                           "ServiceItemExpanded", _
                                           "ServiceTransactionExpanded", _
                                           "MeterBillingLineExpanded", _
                                           "RecipeTable", _
                                           "MaterialTable", _
                                           "Pictures", _
                                           "BarcodeTable", _
                                           "ProductBinsExpanded")
                    ' Called while the DataSet is still local, so the ReceiptSummary it writes is
                    ' part of what the caller receives.
                    ProcessReceiptData(dset)
                    Return dset
                End Using
            End Using

        End Function

        ''' <summary>
        ''' Receipt Data
        ''' </summary>
        ''' <param name="ReportData">The report data.</param>
        Private Sub ProcessReceiptData(ByVal ReportData As DataSet)

            Dim sbReceiptsStrings As New StringBuilder
            ' Needs ReceiptTable with Amount, PaymentType and PaymentTypeDescription columns; a
            ' missing column makes Item throw ArgumentException.
            For Each rowReceipt As DataRow In ReportData.Tables("ReceiptTable").Rows
                ' A DBNull or zero Amount is ignored, and the DBNull test comes first so the
                ' decimal conversion never meets a null.
                If Not IsDBNull(rowReceipt.Item("Amount")) AndAlso Convert.ToDecimal(rowReceipt("Amount")) <> Decimal.Zero Then
                    ' Receipts whose PaymentType string matches the name of
                    ' PayProcessDefaultAccountType.Account are excluded from the summary.
                    If Convert.ToString(rowReceipt.Item("PaymentType")) <> [Enum].GetName(GetType(PayProcessDefaultAccountType), PayProcessDefaultAccountType.Account) Then
                        ' For example, an amount of 80.5 described as Card yields "80.50 received
                        ' by Card" followed by a line break; n2 formatting follows the current
                        ' culture.
                        sbReceiptsStrings.AppendLine(String.Format("{0:n2} received by {1}", Convert.ToDecimal(rowReceipt.Item("Amount")), Convert.ToString(rowReceipt.Item("PaymentTypeDescription"))))
                    End If
                End If
            Next rowReceipt
            ' An empty builder leaves ReceiptSummary as loaded, and when the Invoice table has no
            ' rows the text is dropped; only row 0 is ever written.
            If sbReceiptsStrings.Length > 0 Then
                If ReportData.Tables("Invoice").Rows.Count >= 1 Then
                    ReportData.Tables("Invoice").Rows(0).Item("ReceiptSummary") = sbReceiptsStrings.ToString
                End If
            End If

        End Sub

        ''' <summary>
        ''' Adds TaxInvoiceDetailsReqdMinValue, read from the user default manager's CM when this
        ''' method is called, to the base parameters; a duplicate key from the base would make Add
        ''' throw.
        ''' </summary>
        Public Overrides Function GetParameters() As Dictionary(Of String, Object)

            Dim result As New Dictionary(Of String, Object)

            result = MyBase.GetParameters()
            result.Add("TaxInvoiceDetailsReqdMinValue", UserDefaultManager.GetManager.CM.TaxInvoiceDetailsReqdMinValue)

            Return result

        End Function

    End Class
End Namespace
