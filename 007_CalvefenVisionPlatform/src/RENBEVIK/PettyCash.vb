' Builds one petty cash journal from a group of XML petty cash records for a single store and
' date. Each record is split into a taxable line and a non-taxable line on the expense account its
' major account number maps to. A final line goes to the store's petty cash control account,
' offsetting the net of all the lines. A validation rule flags a transaction number that a sibling
' in the same PettyCashList already uses.
Imports System.Xml.Linq
Imports Csla

Namespace RENBEVIK
  <Serializable>
  Public NotInheritable Class PettyCash
    Inherits JournalBase(Of PettyCash)

    Protected Overrides ReadOnly Property RootParent As TransactionImport
      Get
        ' Returns Nothing when the parent is not a PettyCashList.
        Return TryCast(Parent, PettyCashList)?.RootParent
      End Get
    End Property

#Region " Permissions "

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of PettyCash)(AddressOf ValidTransactionNumber, "TransactionNumber")
    End Sub

    ''' <summary>
    ''' The rule fails when another entry in the parent list, one that is not this object by Equals,
    ''' has the same TransactionNumber. An object with no parent always passes.
    ''' </summary>
    Private Shared Function ValidTransactionNumber(target As PettyCash, e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing Then
        Dim parent = CType(target.Parent, PettyCashList)
        If parent.Any(Function(obj) obj.TransactionNumber = target.TransactionNumber AndAlso Not (obj.Equals(target))) Then
          e.Description = $"A transaction with '{target.TransactionNumber}' ready to be imported in this import is duplicated"
          Return False
        Else
          Return True
        End If
      Else
        Return True
      End If
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The group key is the date string, which is parsed with DateFormat. The grouped elements
    ''' supply the store number and the amounts.
    ''' </summary>
    Public Shared Function GetObject(Import As TransactionImport, journal As IGrouping(Of String, XElement), DateFormat As String) As PettyCash
      Return DataPortal.CreateChild(Of PettyCash)(Import, journal, DateFormat)
    End Function

    Private Sub New()
      ' Require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    Private Overloads Sub Child_Create(Import As TransactionImport, journal As IGrouping(Of String, XElement), DateFormat As String)
      ' The store number comes from the first element. The transaction number follows the pattern
      ' PCJNL-store-key, so a key that cannot be parsed with DateFormat throws here.
      Child_Create(journal.First.@str_no,
                   Date.ParseExact(journal.Key, DateFormat, Nothing),
                   $"PCJNL-{journal.First.@str_no}-{journal.Key}",
                   $"Petty Cash for store:{journal.First.@str_no} on {Date.ParseExact(journal.Key, DateFormat, Nothing):d}")

      Dim StoreMap = Import.Defaults.StoreMaps.Store(StoreNo)

      For Each e In journal
        ' Decimal.Parse throws when either attribute is missing or not numeric.
        Dim NetExpense = Decimal.Parse(e.@net_petty_csh)
        Dim GSTAmount = Decimal.Parse(e.@gst_petty_csh)
        ' The GST amount is grossed back up to the expense it was charged on. With GST 10 and a
        ' rate of 10, GSTExpense is 100. A net of 150 then leaves 50 non-taxable, and the taxable
        ' amount is 110. A TaxRate of zero throws DivideByZeroException.
        Dim GSTExpense = GSTAmount * 100 / Import.TaxableTaxCodeDetails.TaxRate
        Dim NonTaxableAmount = NetExpense - GSTExpense
        Dim TaxableAmount = GSTExpense + GSTAmount

        Dim accountToDebit As Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo = Nothing
        Dim accountDescription As String = ""

        ' A major account number matching none of these cases leaves accountToDebit Nothing, so
        ' that record adds no lines.
        Select Case e.@maj_acct_no
          Case "07001"
            accountToDebit = StoreMap.AccountMaps.FoodCostAccount
            accountDescription = $"Store: {StoreNo}, Food"
          Case "07415"
            accountToDebit = StoreMap.AccountMaps.RepairsAndMaintenanceExpenseAccount
            accountDescription = $"Store: {StoreNo}, Paper"
          Case "07420"
            accountToDebit = StoreMap.AccountMaps.OperatingSuppliesExpenseAccount
            accountDescription = $"Store: {StoreNo}, Operating Supplies"
          Case "07425"
            accountToDebit = StoreMap.AccountMaps.PromotionExpenseAccount
            accountDescription = $"Store: {StoreNo}, Promotion"
          Case "07437"
            accountToDebit = StoreMap.AccountMaps.OutsideServicesExpenseAccount
            accountDescription = $"Store: {StoreNo}, Outside Services"
          Case "07455"
            accountToDebit = StoreMap.AccountMaps.OfficeExpenseAccount
            accountDescription = $"Store: {StoreNo}, Office Expenses"
          Case "07440"
            accountToDebit = StoreMap.AccountMaps.LinenExpenseAccount
            accountDescription = $"Store: {StoreNo}, Linen"
        End Select

        If TaxableAmount <> 0 Then
          If Not accountToDebit Is Nothing Then
            ' The negated taxable amount goes on the line, with the GST amount carried alongside
            ' at the taxable tax code.
            Lines.Add(JournalLine.GetObject(accountToDebit,
                                            TransactionNumber,
                                            accountDescription,
                                            -TaxableAmount,
                                            GSTAmount,
                                            Import.TaxableTaxCodeDetails))
          End If
        End If
        If NonTaxableAmount <> 0 Then
          If Not accountToDebit Is Nothing Then
            ' The non-taxable remainder is posted with zero tax at the non-taxable tax code.
            Lines.Add(JournalLine.GetObject(accountToDebit,
                                            TransactionNumber,
                                            accountDescription,
                                            -NonTaxableAmount,
                                            0,
                                            Import.NonTaxableTaxCodeDetails))
          End If
        End If
      Next

      ' This is the net of Debit minus Credit across all lines added so far. When it is non-zero,
      ' the negated value is posted to the control account.
      Dim pettyCashBalancingValue = Lines.Sum(Function(obj) obj.Debit - obj.Credit)

      If pettyCashBalancingValue <> 0 Then
        Lines.Add(JournalLine.GetObject(StoreMap.PettyCashControlAccount,
                                        TransactionNumber,
                                        $"Store: {StoreNo}, Petty Cash - Bank",
                                        -pettyCashBalancingValue))
      End If
      StoreMap = Nothing
    End Sub

#End Region

  End Class
End Namespace
