' Builds the data set for a costed invoice report on one transaction and adds a receipt summary
' text to the invoice header. Instances come only from GetReport, because the constructor is
' private. GetReportData runs the `[rpt].[CostedInvoice]` procedure and names its result sets. It
' then calls ProcessReceiptData, which reads the loaded receipt rows and writes a combined text
' into the first invoice row. GetParameters adds a tax-invoice threshold value to the parameters
' the base class supplies.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Reporting.JobCosting

    <Serializable>
    Public Class CostedInvoiceReportPlatform
        Inherits ReportingBusinessBase(Of CostedInvoiceReportPlatform)
        Implements ITransactionReporting


#Region " Business Properties "

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Public Property TransactionId() As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = _
            RegisterProperty(Of Enumerations.TransactionType)(Function(d) d.TransactionType)
        Public Property TransactionType() As Enumerations.TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(value As Enumerations.TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

#End Region

#Region " Invariants "

        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Passes the report name "Costed Invoice" and the caller's template to the base GetObject,
        ''' which supplies the instance.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As CostedInvoiceReportPlatform

            Return GetObject("Costed Invoice", defaultTemplate)

        End Function

#End Region

#Region " Data Methods "

        Public Overrides Function GetReportData() As System.Data.DataSet

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = _
                    ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[CostedInvoice]")
                    ' TransactionId is sent as the costed invoice key, so it must be set before
                    ' this call.
                    cmd.Parameters.AddWithValue("@CostedInvoiceId", TransactionId)

                    ' The names are given to the procedure's result sets in order, and
                    ' ProcessReceiptData finds its tables by the names "ReceiptTable" and
                    ' "CostedInvoice".
                    Dim ds As DataSet = LoadDataSet(cmd, New String() {"Company", "CustomerTable", "JobTable", "CostedInvoice", "CostedInvoiceLine", "ReceiptTable", "PicturesList", "SerialNumbersTable", "LotNumbersTable"})

                    ProcessReceiptData(ds)

                    Return ds
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Writes one line per receipt row that has a non-null, non-zero Amount and whose
        ''' PaymentType is not the name of the Account member. For example, an Amount of 1234.5 with
        ''' description Cash gives "1,234.50 received by Cash" under a culture that uses comma
        ''' grouping.
        ''' </summary>
        Private Sub ProcessReceiptData(ReportData As DataSet)

            Dim sb As New System.Text.StringBuilder

            For Each row As DataRow In ReportData.Tables("ReceiptTable").Rows
                If Not IsDBNull(row("Amount")) AndAlso Convert.ToDecimal(row("Amount")) <> 0 _
                    AndAlso Convert.ToString(row("PaymentType")) <> _
                    System.Enum.GetName(GetType(Enumerations.PayProcessDefaultAccountType), _
                    Enumerations.PayProcessDefaultAccountType.Account) Then
                    sb.AppendLine(String.Format("{0:n2} received by {1}", _
                                    Convert.ToDecimal(row("Amount")), Convert.ToString(row("PaymentTypeDescription"))))
                End If
            Next

            ' The summary is written only when at least one line was built and a header row
            ' exists. Otherwise ReceiptSummary keeps its loaded value, and AppendLine leaves a
            ' trailing newline.
            If sb.Length > 0 AndAlso ReportData.Tables("CostedInvoice").Rows.Count >= 1 Then
                ReportData.Tables("CostedInvoice").Rows(0)("ReceiptSummary") = sb.ToString
            End If

        End Sub

        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)

            Dim Params As Dictionary(Of String, Object) = MyBase.GetParameters
            ' Dictionary.Add throws if the base parameters already hold this key.
            Params.Add("TaxInvoiceDetailsReqdMinValue", Platform.Common.UserDefaultManager.GetManager.CM.TaxInvoiceDetailsReqdMinValue)
            Return Params

        End Function
#End Region

    End Class

End Namespace
