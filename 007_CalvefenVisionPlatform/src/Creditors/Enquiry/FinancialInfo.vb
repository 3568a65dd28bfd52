' Loads a read-only snapshot of one supplier's financial details: trading terms, banking, tax,
' last activity, outstanding items, aged balances and open orders. A parent object calls
' GetObject, and the data portal routes that call to Child_Fetch. Child_Fetch runs a single stored
' procedure and walks its result sets in a fixed order, storing each value with LoadProperty into
' the registered properties that the public getters return. CanAccess lets callers check the
' current user's permission for this type before fetching.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands

Namespace Creditors.Enquiry
   ''' <summary>
   ''' Marked Serializable so the CSLA data portal can move the object between tiers. Every property
   ''' is read-only and is set only during Child_Fetch.
   ''' </summary>
   <Serializable()> _
   Public Class FinancialInfo : Inherits CalvefenReadOnlyBase(Of FinancialInfo)

#Region " Properties and Methods "

#Region " Properties "

      ''' <summary>
      ''' Each field registers a managed property with CSLA, and each getter reads its value back
      ''' through GetProperty. Properties with no default registered read as the type default
      ''' (Nothing or zero) until loaded.
      ''' </summary>
      Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
      Private Shared ReadOnly _TradingTermProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerm)
      Private Shared ReadOnly _PaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PaymentDiscount)
      Private Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxNumber)
      Private Shared ReadOnly _AccountingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountingMethod)
      Private Shared ReadOnly _BankCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankCode)
      Private Shared ReadOnly _BankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankName)
      Private Shared ReadOnly _BranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BranchName)
      Private Shared ReadOnly _BankAccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountName)
      Private Shared ReadOnly _BankAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountNumber)
      Private Shared ReadOnly _BankAccountPayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountPayeeReference)
      Private Shared ReadOnly _IBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IBAN)
      Private Shared ReadOnly _SWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SWIFT)
      ''' <summary>
      ''' The friendly name and the default "None" are registered here, so LastTransaction reads
      ''' "None" whenever its result set returns no row and LoadProperty is skipped.
      ''' </summary>
      Private Shared ReadOnly _LastTransactionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastTransaction, "Last Transaction", "None")
      ''' <summary>
      ''' Like LastTransaction, this shows "None" when its result set is empty.
      ''' </summary>
      Private Shared ReadOnly _LastReceiptProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastReceipt, "Last Receipt", "None")
      ''' <summary>
      ''' OutstandingsAsAt and Outstandings share a list type but are filled from two different
      ''' result sets, in that order.
      ''' </summary>
      Private Shared ReadOnly _OutstandingsAsAtProperty As PropertyInfo(Of OutstandingTransactionInfoList) = RegisterProperty(Of OutstandingTransactionInfoList)(Function(c) c.OutstandingsAsAt)
      Private Shared ReadOnly _OutstandingsProperty As PropertyInfo(Of OutstandingTransactionInfoList) = RegisterProperty(Of OutstandingTransactionInfoList)(Function(c) c.Outstandings)
      Private Shared ReadOnly _AgedBalancesProperty As PropertyInfo(Of AgedBalanceInfoList) = RegisterProperty(Of AgedBalanceInfoList)(Function(c) c.AgedBalances)
      Private Shared ReadOnly _OutstandingOrdersProperty As PropertyInfo(Of OutstandingOrderInfoList) = RegisterProperty(Of OutstandingOrderInfoList)(Function(c) c.OutstandingOrders)
      Private Shared ReadOnly _TaxStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxStatus)
      Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCode)
      Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)
      Private Shared ReadOnly _MinimumOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumOrder)
      Private Shared ReadOnly _MinimumFreeFreightOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumFreeFreightOrder)

      ''' <summary>
      ''' Holds the supplierId passed to the fetch rather than a column from the result set.
      ''' </summary>
      Public Overrides ReadOnly Property Id() As Integer
         Get
            Return GetProperty(_IdProperty)
         End Get
      End Property

      Public ReadOnly Property TradingTerm() As String
         Get
            Return GetProperty(_TradingTermProperty)
         End Get
      End Property
      Public ReadOnly Property PaymentDiscount() As Decimal
         Get
            Return GetProperty(_PaymentDiscountProperty)
         End Get
      End Property
      Public ReadOnly Property TaxNumber() As String
         Get
            Return GetProperty(_TaxNumberProperty)
         End Get
      End Property
      Public ReadOnly Property AccountingMethod() As String
         Get
            Return GetProperty(_AccountingMethodProperty)
         End Get
      End Property

      Public ReadOnly Property BankCode() As String
         Get
            Return GetProperty(_BankCodeProperty)
         End Get
      End Property
      Public ReadOnly Property BankName() As String
         Get
            Return GetProperty(_BankNameProperty)
         End Get
      End Property
      Public ReadOnly Property BranchName() As String
         Get
            Return GetProperty(_BranchNameProperty)
         End Get
      End Property
      Public ReadOnly Property BankAccountName() As String
         Get
            Return GetProperty(_BankAccountNameProperty)
         End Get
      End Property
      Public ReadOnly Property BankAccountNumber() As String
         Get
            Return GetProperty(_BankAccountNumberProperty)
         End Get
      End Property
      Public ReadOnly Property BankAccountPayeeReference() As String
         Get
            Return GetProperty(_BankAccountPayeeReferenceProperty)
         End Get
      End Property

      Public ReadOnly Property IBAN() As String
         Get
            Return GetProperty(_IBANProperty)
         End Get
      End Property
      Public ReadOnly Property SWIFT() As String
         Get
            Return GetProperty(_SWIFTProperty)
         End Get
      End Property

      Public ReadOnly Property LastTransaction() As String
         Get
            Return GetProperty(_LastTransactionProperty)
         End Get
      End Property
      Public ReadOnly Property LastReceipt() As String
         Get
            Return GetProperty(_LastReceiptProperty)
         End Get
      End Property

      Public ReadOnly Property OutstandingsAsAt() As OutstandingTransactionInfoList
         Get
            Return GetProperty(_OutstandingsAsAtProperty)
         End Get
      End Property
      Public ReadOnly Property Outstandings() As OutstandingTransactionInfoList
         Get
            Return GetProperty(_OutstandingsProperty)
         End Get
      End Property
      Public ReadOnly Property AgedBalances() As AgedBalanceInfoList
         Get
            Return GetProperty(_AgedBalancesProperty)
         End Get
      End Property
      Public ReadOnly Property OutstandingOrders() As OutstandingOrderInfoList
         Get
            Return GetProperty(_OutstandingOrdersProperty)
         End Get
      End Property

      Public ReadOnly Property TaxStatus() As String
         Get
            Return GetProperty(_TaxStatusProperty)
         End Get
      End Property
      Public ReadOnly Property TaxCode() As String
         Get
            Return GetProperty(_TaxCodeProperty)
         End Get
      End Property
      Public ReadOnly Property PromptPaymentText() As String
         Get
            Return GetProperty(_PromptPaymentTextProperty)
         End Get
      End Property
      Public ReadOnly Property MinimumOrder() As Decimal
         Get
            Return GetProperty(_MinimumOrderProperty)
         End Get
      End Property
      Public ReadOnly Property MinimumFreeFreightOrder() As Decimal
         Get
            Return GetProperty(_MinimumFreeFreightOrderProperty)
         End Get
      End Property

#End Region

#Region " Methods "

      ''' <summary>
      ''' Passes this class's full type name to the current principal's CanAccessObject, so access
      ''' rules are keyed by that name.
      ''' </summary>
      Public Shared Function CanAccess() As Boolean
         Return Security.Principal.CurrentPrincipal().CanAccessObject(GetType(FinancialInfo).FullName)
      End Function

#End Region

#End Region

#Region " Data Access "

#Region " Constructors "

      ''' <summary>
      ''' The private constructor forces creation through the data portal via GetObject.
      ''' </summary>
      Private Sub New()
         ' Prevent Direct Creation
      End Sub

#End Region

#Region " Fetch "

      ''' <summary>
      ''' Friend, so only code in the same assembly, typically a parent business object, can create
      ''' it. FetchChild runs Child_Fetch in the current context with the same supplierId.
      ''' </summary>
      Friend Shared Function GetObject(ByVal supplierId As Integer) As FinancialInfo
         Return DataPortal.FetchChild(Of FinancialInfo)(supplierId)
      End Function

      ''' <summary>
      ''' Reads the result sets strictly in sequence. The header row comes first, then outstandings
      ''' as at, outstandings, last transaction, last receipt, aged balances and outstanding orders.
      ''' If the header read finds no row, nothing is loaded: strings stay Nothing, decimals zero,
      ''' lists Nothing, and the last-activity texts stay "None".
      ''' </summary>
      Private Sub Child_Fetch(ByVal supplierId As Integer)
         ' The manager and command are disposed by the Using blocks once every result set has been
         ' consumed, so child lists must finish reading before this method returns.
         Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
               cmd.CommandType = CommandType.StoredProcedure
               cmd.CommandText = "[cr].[getSupplierFinancial]"
               cmd.Parameters.AddWithValue("@SupplierId", supplierId)
               ' The processing date is the company's system date from the user defaults, not the
               ' machine clock.
               cmd.Parameters.AddWithValue("@ProcessingDate", UserDefaultManager.GetManager().CM.SystemDate)
               ' The reader is wrapped in ExtendedSafeDataReader, and all column reads below go
               ' through that wrapper.
               Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                  ' Only the first header row is used; any further rows in that set are ignored
                  ' because NextResult moves past them.
                  If dr.Read Then
                     With dr
                        LoadProperty(_IdProperty, supplierId)
                        ' Combines two columns, e.g. description "30 Days" and type "Nett" give
                        ' "30 Days (Nett)".
                        LoadProperty(_TradingTermProperty, String.Format("{0} ({1})", .GetString("TradingTermDescription"), .GetString("TradingTermType")))
                        LoadProperty(_TaxNumberProperty, .GetString("TaxNumber"))
                        LoadProperty(_PaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                        LoadProperty(_AccountingMethodProperty, .GetString("AccountingMethod"))

                        ' The bank code shown is the bank/branch number column.
                        LoadProperty(_BankCodeProperty, .GetString("BankAccountBankBranchNumber"))
                        LoadProperty(_BankNameProperty, .GetString("BankAccountBankName"))
                        LoadProperty(_BranchNameProperty, .GetString("BankAccountBranchName"))
                        LoadProperty(_BankAccountNameProperty, .GetString("BankAccountAccountName"))
                        LoadProperty(_BankAccountNumberProperty, .GetString("BankAccountAccountNumber"))
                        LoadProperty(_BankAccountPayeeReferenceProperty, .GetString("BankAccountPayeeReference"))
                        LoadProperty(_IBANProperty, .GetString("IBAN"))
                        LoadProperty(_SWIFTProperty, .GetString("SWIFT"))

                        LoadProperty(_TaxStatusProperty, .GetString("TaxStatus"))
                        ' Code and description are joined by the shared CommonCommands formatter,
                        ' so tax codes display the same way as elsewhere.
                        LoadProperty(_TaxCodeProperty, CommonCommands.FormatCodeAndDescription(.GetString("TaxCodeCode"), .GetString("TaxCodeDescription")))
                        LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))
                        LoadProperty(_MinimumOrderProperty, .GetDecimal("MinimumOrder"))
                        LoadProperty(_MinimumFreeFreightOrderProperty, .GetDecimal("MinimumFreeFreightOrder"))

                        ' Each NextResult advances to the procedure's next result set. Adding,
                        ' removing or reordering sets in the procedure shifts every later load
                        ' onto the wrong data.
                        .NextResult()

                        ' The child list is handed the same reader positioned at this result set
                        ' and reads its rows itself.
                        LoadProperty(_OutstandingsAsAtProperty, DataPortal.FetchChild(Of OutstandingTransactionInfoList)(dr))

                        .NextResult()

                        LoadProperty(_OutstandingsProperty, DataPortal.FetchChild(Of OutstandingTransactionInfoList)(dr))

                        'get last transaction date
                        .NextResult()
                        ' Only the newest row matters here. The procedure is expected to return it
                        ' first, since only one Read is made.
                        If dr.Read Then
                           ' Formats "reference on date for amount", with the amount as
                           ' ForeignCredit minus ForeignDebit. For example, reference INV100 with
                           ' credit 150 and debit 0 gives "INV100 on <short date> for 150.00" in
                           ' the currency format of the supplier's group. That format comes from a
                           ' separate SupplierDetailInfo fetch for the same supplier.
                           LoadProperty(_LastTransactionProperty, String.Format("{0} on {1} for {2}", .GetString("Reference"), String.Format("{0:d}", .GetDateTime("TransactionDate")), (.GetDecimal("ForeignCredit") - .GetDecimal("ForeignDebit")).ToString("c", SupplierDetailInfo.GetObject(supplierId).Group.Currency.NumberFormat)))
                        End If

                        'get last receipt date
                        .NextResult()
                        If dr.Read Then
                           ' Same layout as the last transaction, but the amount is ForeignDebit
                           ' minus ForeignCredit. A receipt with debit 200 and credit 0 therefore
                           ' shows as a positive 200 rather than -200.
                           LoadProperty(_LastReceiptProperty, String.Format("{0} on {1} for {2}", .GetString("Reference"), String.Format("{0:d}", .GetDateTime("TransactionDate")), (.GetDecimal("ForeignDebit") - .GetDecimal("ForeignCredit")).ToString("c", SupplierDetailInfo.GetObject(supplierId).Group.Currency.NumberFormat)))
                        End If

                        ' Moves past the last-receipt set even when it had no row, keeping the
                        ' aged balances aligned with their own result set.
                        .NextResult()

                        ' Aged balances come from the set after the last receipt, loaded by their
                        ' own child list from the shared reader.
                        LoadProperty(_AgedBalancesProperty, DataPortal.FetchChild(Of AgedBalanceInfoList)(dr))

                        .NextResult()

                        ' Outstanding orders are the final result set; anything the procedure
                        ' returned after this would be ignored.
                        LoadProperty(_OutstandingOrdersProperty, DataPortal.FetchChild(Of OutstandingOrderInfoList)(dr))

                     End With
                  End If
               End Using
            End Using
         End Using
      End Sub

#End Region

#End Region

   End Class
End Namespace
