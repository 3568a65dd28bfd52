' Builds the data for printing a single sales credit. GetReportData calls [rpt].[SalesCredit] with
' the credit's TransactionId and loads the named result tables. ProcessPaymentData then writes a
' refund summary into the first Credit row before the DataSet is returned. The private constructor
' leaves the shared GetReport as the way to obtain an instance. GetParameters extends the
' inherited parameter dictionary with the TaxInvoiceDetailsReqdMinValue setting.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.Debtors
    ''' <summary>
    ''' Sales Credit report
    ''' </summary>
    <Serializable()>
    Public Class SalesCreditReportPlatform
        Inherits ReportingBusinessBase(Of SalesCreditReportPlatform)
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
        ''' Private, so callers obtain instances through GetReport rather than New.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Passes the fixed name "Sales Credit" and the caller's template to the inherited
        ''' GetObject.
        ''' </summary>
        Public Overloads Shared Function GetReport(defaultTemplate As String) As SalesCreditReportPlatform

            Return GetObject("Sales Credit", defaultTemplate)

        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet

            Using DataContext = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(DataContext.Connection, "[rpt].[SalesCredit]")

                    cmd.Parameters.AddWithValue("@SalesCreditId", Me.TransactionId)

                    Dim dset = LoadDataSet(cmd, _
                                           "Company", _
                                           "OrderCustomer", _
                                           "ReturnCustomer", _
                                           "Customer", _
                                           "Credit", _
                                           "CreditLine", _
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
                                           "MaterialTable", _
                                           "Pictures", _
                                           "ProductBinsExpanded")
                    ' Runs before the DataSet is returned because it edits the loaded Credit row
                    ' in place.
                    ProcessPaymentData(dset)
                    Return dset
                End Using
            End Using

        End Function

        ''' <summary>
        ''' Receipt Data
        ''' </summary>
        ''' <param name="ReportData">The report data.</param>
        Private Sub ProcessPaymentData(ByVal ReportData As DataSet)

            Dim sbReceiptsStrings As New StringBuilder
            ' Expects a ReceiptTable with Amount, PaymentType and PaymentTypeDescription columns;
            ' if the table is absent, Tables returns Nothing and the loop throws.
            For Each rowReceipt As DataRow In ReportData.Tables("ReceiptTable").Rows
                ' Null and zero amounts are skipped, and AndAlso keeps Convert.ToDecimal from ever
                ' seeing DBNull.
                If Not IsDBNull(rowReceipt.Item("Amount")) AndAlso Convert.ToDecimal(rowReceipt("Amount")) <> Decimal.Zero Then
                    ' Rows whose PaymentType text equals the member name of
                    ' PayProcessDefaultAccountType.Account are left out, so the column is compared
                    ' with the enum name as a string, not with its number.
                    If Convert.ToString(rowReceipt.Item("PaymentType")) <> [Enum].GetName(GetType(PayProcessDefaultAccountType), PayProcessDefaultAccountType.Account) Then
                        ' Each kept row adds one line; an amount of 1250 with description Cash
                        ' gives "1,250.00 refunded by Cash" under an English culture, because n2
                        ' uses two decimals and the current culture's group separator.
                        sbReceiptsStrings.AppendLine(String.Format("{0:n2} refunded by {1}", Convert.ToDecimal(rowReceipt.Item("Amount")), Convert.ToString(rowReceipt.Item("PaymentTypeDescription"))))
                    End If
                End If
            Next rowReceipt
            ' With no qualifying receipts, PaymentSummary keeps whatever LoadDataSet loaded;
            ' otherwise only the first Credit row gets the text, including the trailing line break
            ' from AppendLine.
            If sbReceiptsStrings.Length > 0 Then
                If ReportData.Tables("Credit").Rows.Count >= 1 Then
                    ReportData.Tables("Credit").Rows(0).Item("PaymentSummary") = sbReceiptsStrings.ToString
                End If
            End If

        End Sub

        ''' <summary>
        ''' Returns the base dictionary with one extra entry; Add throws ArgumentException if the
        ''' base already holds the TaxInvoiceDetailsReqdMinValue key.
        ''' </summary>
        Public Overrides Function GetParameters() As Dictionary(Of String, Object)

            Dim result As New Dictionary(Of String, Object)

            ' The dictionary created just above is replaced here by the one the base class
            ' returns.
            result = MyBase.GetParameters()
            result.Add("TaxInvoiceDetailsReqdMinValue", UserDefaultManager.GetManager.CM.TaxInvoiceDetailsReqdMinValue)

            Return result

        End Function

    End Class
End Namespace
