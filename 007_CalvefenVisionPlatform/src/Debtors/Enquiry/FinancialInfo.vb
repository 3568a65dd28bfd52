' Builds a read-only summary of one customer's financial position: trading terms, tax and bank
' details, the last transaction and receipt, outstanding items, aged balances and open orders.
' Another object in the same assembly obtains it through GetObject, which has the data portal run
' Child_Fetch. Child_Fetch makes one stored-procedure call and reads its result sets strictly in
' sequence: a header row, two outstanding-transaction lists, last transaction, last receipt, aged
' balances and outstanding orders. Each property is backed by a shared PropertyInfo field that
' Child_Fetch fills once with LoadProperty, and the getters only read those values.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security

Namespace Debtors.Enquiry

    ''' <summary>
    ''' Marked Serializable so the data portal can serialize the object when it moves between client
    ''' and server.
    ''' </summary>
    <Serializable()> _
    Public Class FinancialInfo
        Inherits CalvefenReadOnlyBase(Of FinancialInfo)

#Region " Business Methods "
        ''' <summary>
        ''' Id is filled from the customerId argument to Child_Fetch, not from a column. It is
        ''' loaded only when the header row exists, so with no row it stays at the Integer default
        ''' of 0.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Each public property needs one of these shared registrations, and the lambda ties the
        ''' field to its property. GetProperty and LoadProperty both go through this field, so a
        ''' property without one has nowhere to store its value.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property TradingTerm() As String
            Get
                ' Child_Fetch combines description and type as "Description (Type)", so the values
                ' "Net 30" and "Monthly" read as "Net 30 (Monthly)".
                Return GetProperty(_TradingTermProperty)
            End Get
        End Property
        Private Shared ReadOnly _TradingTermProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerm)

        Public ReadOnly Property PriceScale() As String
            Get
                Return GetProperty(_PriceScaleProperty)
            End Get
        End Property
        Private Shared ReadOnly _PriceScaleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriceScale)

        Public ReadOnly Property AccountingMethod() As String
            Get
                ' Holds the AccountingMethod column after the ToFriendlyName extension has
                ' converted it, not the raw stored text.
                Return GetProperty(_AccountingMethodProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountingMethod)

        Public ReadOnly Property TaxNumber() As String
            Get
                Return GetProperty(_TaxNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxNumber)

        Public ReadOnly Property PaymentDiscount() As Decimal
            Get
                Return GetProperty(_PaymentDiscountProperty)
            End Get
        End Property
        Private Shared ReadOnly _PaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PaymentDiscount)

        Public ReadOnly Property InterestRate() As Decimal
            Get
                Return GetProperty(_InterestRateProperty)
            End Get
        End Property
        Private Shared ReadOnly _InterestRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InterestRate)

        Public ReadOnly Property BankCode() As String
            Get
                Return GetProperty(_BankCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _BankCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankCode)

        Public ReadOnly Property BankName() As String
            Get
                Return GetProperty(_BankNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _BankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankName)
        Public ReadOnly Property BranchName() As String
            Get
                Return GetProperty(_BranchNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _BranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BranchName)

        Public ReadOnly Property BankAccountName() As String
            Get
                Return GetProperty(_BankAccountNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _BankAccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountName)

        Public ReadOnly Property BankAccountNumber() As String
            Get
                Return GetProperty(_BankAccountNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _BankAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountNumber)

        Public ReadOnly Property IBAN() As String
            Get
                Return GetProperty(_IBANProperty)
            End Get
        End Property
        Private Shared ReadOnly _IBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IBAN)

        Public ReadOnly Property SWIFT() As String
            Get
                Return GetProperty(_SWIFTProperty)
            End Get
        End Property
        Private Shared ReadOnly _SWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SWIFT)

        Public ReadOnly Property LastTransaction() As String
            Get
                Return GetProperty(_LastTransactionProperty)
            End Get
        End Property
        ''' <summary>
        ''' Registered with the friendly name "Last Transaction" and a default of "None". The
        ''' default is what callers see when the last-transaction result set is empty.
        ''' </summary>
        Private Shared ReadOnly _LastTransactionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastTransaction, "Last Transaction", "None")

        Public ReadOnly Property LastReceipt() As String
            Get
                Return GetProperty(_LastReceiptProperty)
            End Get
        End Property
        ''' <summary>
        ''' Defaults to "None" in the same way, for when the last-receipt result set returns no row.
        ''' </summary>
        Private Shared ReadOnly _LastReceiptProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastReceipt, "Last Receipt", "None")

        Public ReadOnly Property OutstandingsAsAt() As OutstandingTransactionInfoList
            Get
                Return GetProperty(_OutstandingsAsAtProperty)
            End Get
        End Property
        ''' <summary>
        ''' OutstandingsAsAt and Outstandings use the same list type but are filled from different
        ''' result sets, the second and third in read order. Changing which result set feeds which
        ''' property swaps their contents.
        ''' </summary>
        Private Shared ReadOnly _OutstandingsAsAtProperty As PropertyInfo(Of OutstandingTransactionInfoList) = RegisterProperty(Of OutstandingTransactionInfoList)(Function(c) c.OutstandingsAsAt)

        Public ReadOnly Property Outstandings() As OutstandingTransactionInfoList
            Get
                Return GetProperty(_OutstandingsProperty)
            End Get
        End Property
        Private Shared ReadOnly _OutstandingsProperty As PropertyInfo(Of OutstandingTransactionInfoList) = RegisterProperty(Of OutstandingTransactionInfoList)(Function(c) c.Outstandings)

        Public ReadOnly Property AgedBalances() As AgedBalanceInfoList
            Get
                Return GetProperty(_AgedBalancesProperty)
            End Get
        End Property
        Private Shared ReadOnly _AgedBalancesProperty As PropertyInfo(Of AgedBalanceInfoList) = RegisterProperty(Of AgedBalanceInfoList)(Function(c) c.AgedBalances)

        Public ReadOnly Property OutstandingOrders() As OutstandingOrderInfoList
            Get
                Return GetProperty(_OutstandingOrdersProperty)
            End Get
        End Property
        Private Shared ReadOnly _OutstandingOrdersProperty As PropertyInfo(Of OutstandingOrderInfoList) = RegisterProperty(Of OutstandingOrderInfoList)(Function(c) c.OutstandingOrders)

        Public ReadOnly Property TaxStatus() As String
            Get
                Return GetProperty(_TaxStatusProperty)
            End Get
        End Property
        Private Shared ReadOnly _TaxStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxStatus)

        Public ReadOnly Property TaxCode() As String
            Get
                ' Filled by CommonCommands.FormatCodeAndDescription from the TaxCode and
                ' TaxDescription columns, not from a single column.
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCode)

        Public ReadOnly Property PromptPaymentText() As String
            Get
                Return GetProperty(_PromptPaymentTextProperty)
            End Get
        End Property
        Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)

        Public ReadOnly Property PayeeReference() As String
            Get
                Return GetProperty(_PayeeReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _PayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeReference)

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor means instances can be created only through the data portal,
        ''' which then calls Child_Fetch.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Friend scope limits this to the assembly, where it is fetched as a child of another
        ''' object. FetchChild forwards customerId to Child_Fetch and does not check access, so
        ''' callers use CanAccess first where access matters.
        ''' </summary>
        Friend Shared Function GetObject(ByVal customerId As Integer) As FinancialInfo

            Return DataPortal.FetchChild(Of FinancialInfo)(customerId)

        End Function

        ''' <summary>
        ''' Checks the current principal's permission against the class's full type name. Renaming
        ''' or moving the class therefore changes the key being checked.
        ''' </summary>
        Public Shared Function CanAccess() As Boolean

            Return Principal.CurrentPrincipal.CanAccessObject(GetType(FinancialInfo).FullName)

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal customerId As Integer)

            ' Both Using blocks dispose the context and command even if a read throws partway
            ' through the result sets.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getCustomerFinancial]"
                    cmd.Parameters.AddWithValue("@CustomerId", customerId)
                    ' The processing date comes from the user default manager's system date, not
                    ' the machine clock. Outstanding and aged figures therefore follow that
                    ' configured date.
                    cmd.Parameters.AddWithValue("@ProcessingDate", UserDefaultManager.GetManager().CM.SystemDate)

                    ' All column reads, and the reader handed to the child lists, go through this
                    ' ExtendedSafeDataReader wrapper.
                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' With no header row, nothing is loaded and later result sets are never
                        ' read. Strings stay unset, the two "Last" properties fall back to "None",
                        ' and the child lists are never loaded.
                        If sdr.Read Then

                            With sdr

                                LoadProperty(_IdProperty, customerId)
                                ' Because String.Format is used, a missing type still produces
                                ' trailing parentheses, for example "Cash ()".
                                LoadProperty(_TradingTermProperty, String.Format("{0} ({1})", .GetString("TradingTermDescription"), .GetString("TradingTermType")))
                                LoadProperty(_PriceScaleProperty, .GetString("PriceScaleDescription"))
                                LoadProperty(_PaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                                LoadProperty(_TaxNumberProperty, .GetString("TaxNumber"))
                                LoadProperty(_AccountingMethodProperty, .GetString("AccountingMethod").ToFriendlyName)
                                LoadProperty(_InterestRateProperty, .GetDecimal("InterestRate"))
                                LoadProperty(_BankCodeProperty, .GetString("BankAccountBankBranchNumber"))
                                LoadProperty(_BankNameProperty, .GetString("BankAccountBankName"))
                                LoadProperty(_BranchNameProperty, .GetString("BankAccountBranchName"))
                                LoadProperty(_BankAccountNameProperty, .GetString("BankAccountAccountName"))
                                LoadProperty(_BankAccountNumberProperty, .GetString("BankAccountAccountNumber"))
                                LoadProperty(_IBANProperty, .GetString("IBAN"))
                                LoadProperty(_SWIFTProperty, .GetString("SWIFT"))
                                LoadProperty(_TaxStatusProperty, .GetString("TaxStatus"))
                                LoadProperty(_TaxCodeProperty, CommonCommands.FormatCodeAndDescription(.GetString("TaxCode"), .GetString("TaxDescription")))
                                LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))
                                LoadProperty(_PayeeReferenceProperty, .GetString("BankAccountPayeeReference"))

                                ' Each NextResult call moves to the next result set. This sequence
                                ' must match the order in which the stored procedure returns its
                                ' result sets; inserting or reordering a set there shifts every
                                ' later load here.
                                .NextResult()
                                ' The child list reads its rows from the shared reader itself, so
                                ' the reader is left on the current result set for the next
                                ' NextResult.
                                LoadProperty(_OutstandingsAsAtProperty, DataPortal.FetchChild(Of OutstandingTransactionInfoList)(sdr))

                                .NextResult()
                                LoadProperty(_OutstandingsProperty, DataPortal.FetchChild(Of OutstandingTransactionInfoList)(sdr))

                                .NextResult()
                                ' Only the first row of this result set is used. If there is no
                                ' row, LastTransaction keeps its "None" default.
                                If sdr.Read Then
                                    ' The amount is ForeignDebit minus ForeignCredit, so debit 150
                                    ' and credit 0 shows as 150 in currency format. The format
                                    ' uses the NumberFormat of the customer group's currency,
                                    ' looked up through CustomerDetailInfo.GetObject. The date
                                    ' uses the short-date pattern "d", giving text such as "INV123
                                    ' on 5/3/2020 for $150.00".
                                    LoadProperty(_LastTransactionProperty, String.Format("{0} on {1} for {2}",
                                                                                         .GetString("Reference"),
                                                                                         String.Format("{0:d}", .GetDateTime("TransactionDate")),
                                                                                         (.GetDecimal("ForeignDebit") - .GetDecimal("ForeignCredit")).ToString("c", CustomerDetailInfo.GetObject(customerId).Group.Currency.NumberFormat)))
                                End If

                                .NextResult()
                                If sdr.Read Then
                                    ' The subtraction is reversed compared with the last
                                    ' transaction, credit minus debit. A receipt posted as credit
                                    ' 200, debit 0 therefore reads as a positive 200 rather than
                                    ' -200.
                                    LoadProperty(_LastReceiptProperty, String.Format("{0} on {1} for {2}",
                                                                                         .GetString("Reference"),
                                                                                         String.Format("{0:d}", .GetDateTime("TransactionDate")),
                                                                                         (.GetDecimal("ForeignCredit") - .GetDecimal("ForeignDebit")).ToString("c", CustomerDetailInfo.GetObject(customerId).Group.Currency.NumberFormat)))
                                End If

                                .NextResult()
                                ' Aged balances come from the sixth result set, read by the child
                                ' list from the same reader.
                                LoadProperty(_AgedBalancesProperty, DataPortal.FetchChild(Of AgedBalanceInfoList)(sdr))

                                .NextResult()
                                ' Outstanding orders are read from the seventh and final result
                                ' set. Any result set the procedure adds after this one is not
                                ' read.
                                LoadProperty(_OutstandingOrdersProperty, DataPortal.FetchChild(Of OutstandingOrderInfoList)(sdr))

                            End With

                        End If
                    End Using

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
