Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Cashbook.Transaction

    ''' <summary>
    ''' The data of one bank transfer file: the batch values for the header and footer, and one
    ''' line per cashbook payment. Layout fields name these properties in brackets, e.g. [Payment].
    ''' </summary>
    <Serializable()>
    Public Class BankTransferData
        Inherits List(Of BankTransferDataLine)

        Public Property BankAccountId As Integer
        Public Property BatchReference As String
        Public Property BatchDate As Date
        Public Property HeaderRecordCount As Integer
        Public Property LineRecordCount As Integer
        Public Property FooterRecordCount As Integer

        Public ReadOnly Property LineCount As Integer
            Get
                Return Count
            End Get
        End Property

        Public ReadOnly Property TotalPayment As Decimal
            Get
                Return Me.Sum(Function(l) l.Payment)
            End Get
        End Property

        Public ReadOnly Property TotalDeposit As Decimal
            Get
                Return Me.Sum(Function(l) l.Deposit)
            End Get
        End Property

        ''' <summary>
        ''' The transfer lines of the bank account; when cashbookLines is given, only those lines.
        ''' </summary>
        Public Shared Function GetList(bankId As Integer, batchReference As String, batchDate As Date, cashbookLines As List(Of Integer)) As BankTransferData
            Dim result As New BankTransferData With {.BankAccountId = bankId, .BatchReference = batchReference, .BatchDate = batchDate}
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[getBankTransferData]"
                    cmd.Parameters.AddWithValue("@BankAccountId", bankId)
                    If cashbookLines IsNot Nothing Then cmd.Parameters.AddTableParameter("@TransferLines", cashbookLines)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            result.Add(New BankTransferDataLine(dr))
                        Loop
                    End Using
                End Using
            End Using
            Return result
        End Function

    End Class

    ''' <summary>
    ''' One payment line of a bank transfer file.
    ''' </summary>
    <Serializable()>
    Public Class BankTransferDataLine

        Public ReadOnly Property CashbookLineId As Integer
        Public ReadOnly Property TransactionDate As Date
        Public ReadOnly Property TransactionReference As String
        Public ReadOnly Property Payee As String
        Public ReadOnly Property PayeeReference As String
        Public ReadOnly Property Description As String
        Public ReadOnly Property Payment As Decimal
        Public ReadOnly Property Deposit As Decimal
        Public ReadOnly Property BankBranchNumber As String
        Public ReadOnly Property AccountNumber As String

        Friend Sub New(dr As ExtendedSafeDataReader)
            _CashbookLineId = dr.GetInteger("CashbookLineId")
            _TransactionDate = dr.GetDateTime("TransactionDate")
            _TransactionReference = dr.GetString("TransactionReference")
            _Payee = dr.GetString("Payee")
            _PayeeReference = dr.GetString("PayeeReference")
            _Description = dr.GetString("Description")
            _Payment = dr.GetDecimal("Payment")
            _Deposit = dr.GetDecimal("Deposit")
            _BankBranchNumber = dr.GetString("BankBranchNumber")
            _AccountNumber = dr.GetString("AccountNumber")
        End Sub

    End Class

End Namespace
