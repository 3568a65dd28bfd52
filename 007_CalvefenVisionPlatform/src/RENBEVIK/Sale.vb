' Builds one general-ledger sales journal for a single store and day from a group of XML register
' records, as a child of a SaleList inside a TransactionImport. GetObject goes through the CSLA
' data portal to Child_Create. Child_Create first sets the base journal's header, then reconciles
' two summary records into taxable, GST-free and non-product sales, adjustment, cash over/short,
' bag deposit and EFT lines. A validation rule rejects a transaction number that another sale in
' the same parent list also uses. Tax code details, defaults and store account maps all come from
' the import passed to the factory.
Imports System.Linq
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace RENBEVIK

  <Serializable()> _
  Public NotInheritable Class Sale
    Inherits JournalBase(Of Sale)

#Region " System.Object "

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Used to pass back properties from the top level class
    ''' </summary>
    Protected Overrides ReadOnly Property RootParent() As TransactionImport
      Get
        ' Walks up through the owning SaleList; when the parent is missing or is not a SaleList,
        ' the result is Nothing.
        Dim p = TryCast(Me.Parent, SaleList)
        If p IsNot Nothing Then
          Return p.RootParent
        End If
        Return Nothing
      End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Rules Management "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' The base rules are registered first, and the duplicate check is then attached to
      ' TransactionNumber.
      ValidationRules.AddRule(Of Sale)(AddressOf ValidTransactionNumber, "TransactionNumber")
    End Sub

    ''' <summary>
    ''' The parent is cast to SaleList and searched for another item with the same
    ''' TransactionNumber, using Equals to exclude the target itself. A sale with no parent always
    ''' passes.
    ''' </summary>
    Private Shared Function ValidTransactionNumber(ByVal target As Sale, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing Then
        If (From obj In CType(target.Parent, SaleList) _
              Where obj.TransactionNumber = target.TransactionNumber AndAlso Not obj.Equals(target)).Any Then
          e.Description = String.Format("A transaction with '{0}' ready to be imported in this import is duplicated", target.TransactionNumber)
          Return False
        End If
      End If
      Return True
    End Function

#End Region

#Region " Factory Methods "

#Region " Constructors "

    ''' <summary>
    ''' Each group holds one store-day's records, and its key is a date string in DateFormat. The
    ''' receipts supply the DEPBAGDTLS bag elements. CreateChild forwards these same four arguments
    ''' to Child_Create.
    ''' </summary>
    Public Shared Function GetObject(ByVal Import As TransactionImport, _
                                     ByVal journal As System.Linq.IGrouping(Of String, XElement), _
                                     ByVal receipts As IEnumerable(Of XElement), ByVal DateFormat As String) As Sale

      Return Csla.DataPortal.CreateChild(Of Sale)(Import, journal, receipts, DateFormat)
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Kept private so instances are only made through GetObject and the data portal.
    ''' </summary>
    Private Sub New()
      ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads a <see cref="Sale" /> object on the server.
    ''' </summary>
    Private Sub Child_Create(ByVal Import As TransactionImport, _
                                     ByVal journal As System.Linq.IGrouping(Of String, XElement), _
                                     ByVal receipts As IEnumerable(Of XElement), ByVal DateFormat As String)

      ' The store comes from the first record's str_no. The key is parsed with no format provider,
      ' so the current culture applies. For example, store 12 with key K gives transaction number
      ' "SLJNL-12-K".
      MyBase.Child_Create(journal.First.@str_no, _
                          Date.ParseExact(journal.Key, DateFormat, Nothing), _
                          String.Format("SLJNL-{0}-{1}", journal.First.@str_no, journal.Key), _
                          String.Format("Sales for store: {0} on {1:d}", journal.First.@str_no, Date.ParseExact(journal.Key, DateFormat, Nothing)))
      ' Records with either code are counted together, and anything other than two throws. When
      ' this happens the header is already set but no lines are added.
      If journal.Count(Function(obj) obj.@appn_cd = "CSMA2510" OrElse _
                      obj.@appn_cd = "CSMA2511") <> 2 Then
        Throw New InvalidOperationException("Wrong number of records")
      Else

        'Calculate the value NOT allocated to the deposit bag when the cash register functionality was not used
        Dim firstrecord = journal.First(Function(obj) obj.@appn_cd = "CSMA2510")
        Dim secondrecord = journal.First(Function(obj) obj.@appn_cd = "CSMA2511")
        ' Only CSM01200 records with a nonzero cr_sls_amt are kept; each one later becomes its own
        ' customer credit line.
        Dim op_adjustments As List(Of XElement) = journal.Where(Function(obj) obj.@appn_cd = "CSM01200" AndAlso Decimal.Parse(obj.@cr_sls_amt) <> 0).ToList

        ' Every attribute named here must exist and parse as a decimal under the current culture,
        ' or Decimal.Parse throws.
        Dim DepositBagsTotal As Decimal = Decimal.Parse(firstrecord.@cls_readng) - _
                              Decimal.Parse(firstrecord.@op_readng_ovrd) + _
                              Decimal.Parse(secondrecord.@reg_insrt_forv_amt) - _
                              Decimal.Parse(secondrecord.@remv_prev_forv_amt) + _
                              Decimal.Parse(secondrecord.@remv_diff_forv_amt) + _
                              Decimal.Parse(firstrecord.@csh_ovrngs) - _
                              Decimal.Parse(firstrecord.@csh_rfnds) + _
                              Decimal.Parse(secondrecord.@eft_rfnd_amt) + _
                              Decimal.Parse(firstrecord.@adj_redm_gcert_amt) + _
                              Decimal.Parse(firstrecord.@tot_oth_recp_amt)

        ' The GST collected is grossed up to the taxable sales it implies, and that amount is
        ' removed from the bag total. Example: with a rate of 10, GST of 10 and a bag total of
        ' 150, the gross is 10*(1+100/10)=110, so this value is 40 and is posted as GST-free.
        ' TaxRate must be nonzero.
        Dim ProductSalesAmount_inclTax As Decimal = DepositBagsTotal - Decimal.Parse(secondrecord.@gst_cltd_amt) * (1 + 100 / Import.TaxableTaxCodeDetails.TaxRate)
        Dim nonProductSalesAmount As Decimal = Decimal.Parse(firstrecord.@non_prd_sls_amt)
        ' Continuing the example with non-product sales of 30 gives 150-40-30=80 in taxable
        ' product sales.
        Dim SalesAmountWithoutProductOrNonProductSalesTax As Decimal = DepositBagsTotal - ProductSalesAmount_inclTax - nonProductSalesAmount
        ' Extracts the tax contained in a tax-inclusive amount: 80*(1-100/110)=7.2727, which
        ' rounds to 7.27.
        Dim taxAmount As Decimal = _
          Decimal.Round(SalesAmountWithoutProductOrNonProductSalesTax * (1 - 100 / (Import.TaxableTaxCodeDetails.TaxRate + 100)), 2, MidpointRounding.AwayFromZero)
        ' The remainder of the GST collected is assigned to non-product sales, so 10-7.27=2.73.
        ' The two tax amounts therefore always sum to gst_cltd_amt.
        Dim NonProductSalesTaxAmount As Decimal = _
           Decimal.Parse(secondrecord.@gst_cltd_amt) - taxAmount

        'Calculate the journal line amounts
        Dim OtherReceiptsTotal As Decimal = Decimal.Parse(firstrecord.@tot_oth_recp_amt)
        Dim SalesAdjustmentTotal As Decimal = Decimal.Parse(firstrecord.@dy_adj_cr_sls_amt)
        Dim CashFloatDiffAmount As Decimal = Decimal.Parse(secondrecord.@dy_float_diff_amt)
        Dim CashOverShortAmount As Decimal = DepositBagsTotal _
              - Decimal.Parse(secondrecord.@eft_sls) _
              - Decimal.Parse(secondrecord.@eft_cshout_amt) _
              - Decimal.Parse(secondrecord.@dy_reim_pcsh_amt) _
              - Decimal.Parse(secondrecord.@petty_csh_gst_amt) _
              - SalesAdjustmentTotal _
              - CashFloatDiffAmount _
              + OtherReceiptsTotal
        ' Sums bag_amt over the DEPBAGDTLS children of the receipts. If there are no bags, the sum
        ' is 0.
        Dim DeferredSalesOtherRevenueAmount As Decimal = receipts.<DEPBAGDTLS>.Sum(Function(obj) Decimal.Parse(obj.@bag_amt))
        CashOverShortAmount -= DeferredSalesOtherRevenueAmount
        Dim EFTAmount As Decimal = Decimal.Parse(secondrecord.@eft_sls) _
                                    + Decimal.Parse(secondrecord.@eft_cshout_amt)
        ' All accounts below come from the store map selected by this journal's StoreNo.
        With Import.Defaults.StoreMaps.Store(StoreNo)
          ' Sales are posted as negative amounts, while adjustments, deposits and EFT are posted
          ' as positive ones. Each of these lines is added only when its amount is nonzero.
          If SalesAmountWithoutProductOrNonProductSalesTax <> 0 Then
            Lines.Add(JournalLine.GetObject(.AccountMaps.ProductSalesAccount, TransactionNumber, _
                        String.Format("Store: {0}, Product Sales - Taxable", StoreNo), _
                        -SalesAmountWithoutProductOrNonProductSalesTax, taxAmount, Import.TaxableTaxCodeDetails))
          End If
          'gst free goods
          If ProductSalesAmount_inclTax <> 0 Then
            ' Posted with zero tax under the non-taxable tax code.
            Lines.Add(JournalLine.GetObject(.AccountMaps.ProductSalesAccount, TransactionNumber, _
                        String.Format("Store: {0}, Product Sales - GST Free", StoreNo), _
                        -ProductSalesAmount_inclTax, 0, Import.NonTaxableTaxCodeDetails))
          End If
          If nonProductSalesAmount <> 0 Then
            Lines.Add(JournalLine.GetObject(.AccountMaps.NonProductSalesAccount, TransactionNumber, _
                        String.Format("Store: {0}, Non Product Sales", StoreNo), _
                        -nonProductSalesAmount, NonProductSalesTaxAmount, Import.TaxableTaxCodeDetails))
          End If
          ' The float difference, credit adjustments and cash over/short all go to the same
          ' expense account. Each one keeps the sign it was computed with.
          If CashFloatDiffAmount <> 0 Then
            Lines.Add(JournalLine.GetObject(.AccountMaps.CashOverShortExpenseAccount, TransactionNumber, _
                        String.Format("Store: {0}, Float Adjustment", StoreNo), _
                        CashFloatDiffAmount))
          End If
          If SalesAdjustmentTotal <> 0 Then
            Lines.Add(JournalLine.GetObject(.AccountMaps.CashOverShortExpenseAccount, TransactionNumber, _
                        String.Format("Store: {0}, Credit Adjustment", StoreNo), _
                        SalesAdjustmentTotal))
          End If
          ' Negated, because other receipts were added back into the over/short figure above.
          If OtherReceiptsTotal <> 0 Then
            Lines.Add(JournalLine.GetObject(.AccountMaps.CashOverShortExpenseAccount, TransactionNumber, _
                        String.Format("Store: {0}, Other Receipts", StoreNo), _
                        -OtherReceiptsTotal))
          End If
          If CashOverShortAmount <> 0 Then
            Lines.Add(JournalLine.GetObject(.AccountMaps.CashOverShortExpenseAccount, TransactionNumber, _
              String.Format("Store: {0}, Cash Over/Short", StoreNo), _
              CashOverShortAmount))
          End If

          'add credit adjustments, these are sent to the Cash Over / Short account
          op_adjustments.ForEach(Sub(obj)
                                   ' Each qualifying CSM01200 record gets its own line, labelled
                                   ' with its cr_cust_adr value.
                                   Me.Lines.Add(JournalLine.GetObject(.AccountMaps.CashOverShortExpenseAccount, TransactionNumber, _
                                           String.Format("Store: {0}, Customer Credit: {1}", StoreNo, obj.@cr_cust_adr), _
                                           Decimal.Parse(obj.@cr_sls_amt)))
                                 End Sub)

          ' The option picks both the target account (bag control or bank) and the detail (one
          ' line per bag or one total for the day). Any value not listed falls to Else, which
          ' posts a day total to the bank. The day-total lines are added even when the total is
          ' zero.
          Select Case Import.Defaults.BagDepositChoice
            Case Defaults.BagDepositOption.AccrueByBag
              receipts.<DEPBAGDTLS>.ToList.ForEach(Sub(obj)
                                                     Me.Lines.Add(JournalLine.GetObject(.BagControlAccount, TransactionNumber, _
                                                             String.Format("Store: {0}, Bag: {1}", StoreNo, obj.@dep_bag_no), _
                                                             Decimal.Parse(obj.@bag_amt)))
                                                   End Sub)
            Case Defaults.BagDepositOption.AccrueByDayTotal
              Lines.Add(JournalLine.GetObject(.BagControlAccount, TransactionNumber, _
                    String.Format("Store: {0}, Total of bags for day", StoreNo), _
                    receipts.<DEPBAGDTLS>.Sum(Function(obj) Decimal.Parse(obj.@bag_amt))))
            Case Defaults.BagDepositOption.DepositByBag
              receipts.<DEPBAGDTLS>.ToList.ForEach(Sub(obj)
                                                     Me.Lines.Add(JournalLine.GetObject(.BankAccount, TransactionNumber, _
                                                             String.Format("Store: {0}, Bag: {1}", StoreNo, obj.@dep_bag_no), _
                                                             Decimal.Parse(obj.@bag_amt)))
                                                   End Sub)
            Case Else
              Lines.Add(JournalLine.GetObject(.BankAccount, TransactionNumber, _
                          String.Format("Store: {0}, Total of deposits for day", StoreNo), _
                          receipts.<DEPBAGDTLS>.Sum(Function(obj) Decimal.Parse(obj.@bag_amt))))
          End Select

          ' Equals the EFT sales plus cashouts that were subtracted from cash over/short.
          If EFTAmount <> 0 Then
            Lines.Add(JournalLine.GetObject(.EFTAccount, TransactionNumber, _
                                            String.Format("Store: {0}, EFT Deposit", StoreNo), _
                                            EFTAmount))
          End If
        End With
      End If
    End Sub

#End Region

#End Region

  End Class

End Namespace
