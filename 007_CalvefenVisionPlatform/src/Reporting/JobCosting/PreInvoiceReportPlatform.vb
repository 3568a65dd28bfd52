' A report object that prints a single job pre-invoice, identified by the TransactionId it
' receives through ITransactionReporting. It loads seven named tables from [rpt].[PreInvoice],
' then condenses the non-account receipts into one text summary on the first invoice row.
' GetParameters extends the base parameter set with the company's minimum value for tax-invoice
' details.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Text

Namespace Reporting.JobCosting

  <Serializable()>
  Public Class PreInvoiceReportPlatform
    Inherits ReportingBusinessBase(Of PreInvoiceReportPlatform)
    Implements ITransactionReporting

#Region " Business Methods "
    Private Shared ReadOnly TransactionIdProperty As PropertyInfo(Of Integer) =
    RegisterProperty(Of Integer)(Function(d) d.TransactionId)
    Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
      Get
        Return GetProperty(TransactionIdProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(TransactionIdProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly TransactionTypeProperty As PropertyInfo(Of TransactionType) =
    RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)
    Public Property TransactionType() As TransactionType Implements ITransactionReporting.TransactionType
      Get
        Return GetProperty(TransactionTypeProperty)
      End Get
      Set(ByVal Value As TransactionType)
        SetProperty(TransactionTypeProperty, Value)
      End Set
    End Property
#End Region

#Region " Constructors "

    ''' <summary>
    ''' The constructor is private, so instances come only from GetReport via the base GetObject.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function GetReport(ByVal defaultTemplate As String) As PreInvoiceReportPlatform
      Return GetObject("Job PreInvoice", defaultTemplate)
    End Function

#End Region

#Region " Data Access "

    Public Overrides Function GetReportData() As DataSet

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[PreInvoice]")
          ' Only TransactionId reaches the procedure, as @PreInvoiceId. TransactionType is stored
          ' but not sent.
          cmd.Parameters.AddWithValue("@PreInvoiceId", TransactionId)
          Dim ds = LoadDataSet(cmd, "Company", "JobTable", "CustomerTable", "Invoice", "InvoiceLines", "ReceiptTable", "PicturesList")
          ' Must run after LoadDataSet, because it reads ReceiptTable and writes into Invoice by
          ' those table names.
          ProcessReceiptData(ds)
          Return ds
        End Using
      End Using
    End Function

    ''' <summary>
    ''' Builds one line per receipt and skips rows whose Amount is DBNull or exactly zero. Negative
    ''' amounts are kept. An Amount of 1234.5 paid by a type described as "Cash" gives "1,234.50
    ''' received by Cash" under a culture with comma grouping. The Amount, PaymentType and
    ''' PaymentTypeDescription columns must exist.
    ''' </summary>
    Private Sub ProcessReceiptData(ReportData As DataSet)

      Dim paymentStringBuilder As New StringBuilder()
      For Each paymentRecord As DataRow In ReportData.Tables("ReceiptTable").Rows
        If Not IsDBNull(paymentRecord("Amount")) AndAlso Convert.ToDecimal(paymentRecord("Amount")) <> 0 Then
          ' Compares PaymentType as a string with the enum member name "Account", so account-type
          ' receipts never appear in the summary.
          If Convert.ToString(paymentRecord("PaymentType")) <> [Enum].GetName(GetType(PayProcessDefaultAccountType), PayProcessDefaultAccountType.Account) Then
            paymentStringBuilder.AppendLine(String.Format("{0:n2} received by {1}", Convert.ToDecimal(paymentRecord("Amount")), Convert.ToString(paymentRecord("PaymentTypeDescription"))))
          End If
        End If
      Next

      ' ReceiptSummary is left untouched when no receipt qualified or the Invoice table has no
      ' rows. Only the first invoice row is written, and it must have a ReceiptSummary column.
      ' Each line ends with a line break, including the last one.
      If paymentStringBuilder.Length > 0 Then
        If (ReportData.Tables("Invoice").Rows.Count >= 1) Then
          ReportData.Tables("Invoice").Rows(0).Item("ReceiptSummary") = paymentStringBuilder.ToString()
        End If
      End If
    End Sub

    Public Overrides Function GetParameters() As Dictionary(Of String, Object)
      Dim parameters As New Dictionary(Of String, Object)
      ' The dictionary returned by the base replaces the one just created. Dictionary.Add throws
      ' if the base already supplied TaxInvoiceDetailsReqdMinValue.
      parameters = MyBase.GetParameters
      parameters.Add("TaxInvoiceDetailsReqdMinValue", Vision.Platform.Common.UserDefaultManager.GetManager.CM.TaxInvoiceDetailsReqdMinValue)

      Return parameters
    End Function
#End Region

  End Class

End Namespace
