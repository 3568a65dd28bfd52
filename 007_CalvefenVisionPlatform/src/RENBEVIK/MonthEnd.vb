' Builds month-end general ledger journals for one store from imported XML: end-of-month
' inventory, wastage and promotion write-offs, and labour projections. Each Friend factory works
' out a journal date and passes its arguments to the matching Child_Create overload through the
' CSLA data portal. Each overload first calls the inherited Child_Create with store, date,
' transaction number and description, then adds lines whose accounts come from the store's entry
' in the import defaults. A validation rule rejects a transaction number that another journal in
' the same parent list already uses.
Imports Csla

Namespace RENBEVIK
<Serializable()> _
Public NotInheritable Class MonthEnd
    Inherits JournalBase(Of MonthEnd)

    ''' <summary>
    ''' Reaches the import through the owning MonthEndList; the null-conditional gives Nothing when
    ''' the parent is missing or is not a MonthEndList.
    ''' </summary>
    Protected Overrides ReadOnly Property RootParent() As TransactionImport
        Get
            Return TryCast(Parent, MonthEndList)?.RootParent
        End Get
    End Property

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Ties the duplicate check to TransactionNumber, so it is rechecked whenever that property
        ' changes.
        ValidationRules.AddRule(Of MonthEnd)(AddressOf ValidTransactionNumber, "TransactionNumber")
    End Sub

    ''' <summary>
    ''' Passes when there is no parent; otherwise assumes the parent is a MonthEndList and fails if
    ''' any sibling other than this instance has the same transaction number. Equals with an Object
    ''' argument keeps the instance itself out of the comparison.
    ''' </summary>
    Private Shared Function ValidTransactionNumber(ByVal target As MonthEnd, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If Not target.Parent Is Nothing AndAlso DirectCast(target.Parent, MonthEndList).Any(Function(obj) obj.TransactionNumber = target.TransactionNumber AndAlso Not obj.Equals(DirectCast(target, Object))) Then
            e.Description = String.Format("A transaction with '{0}' ready to be imported in this import is duplicated", target.TransactionNumber)
            Return False
        End If
        Return True
    End Function

#Region " Factory Methods "

    ''' <summary>
    ''' The group key starts with a four-digit year and a two-digit month, giving the first day of
    ''' that month. The query takes the first period starting after that day. A normal journal is
    ''' dated the day before, the last day of the period holding the key's month. A reversal is
    ''' dated on the next period's first day.
    ''' </summary>
    Friend Shared Function GetInventoryJournal(ByVal Import As TransactionImport, ByVal journal As IGrouping(Of String, XElement), ByVal IsReversal As Boolean) As MonthEnd
        Dim JournalDate As Date = New Date(Integer.Parse(journal.Key.Substring(0, 4)), Integer.Parse(journal.Key.Substring(4, 2)), 1)

        JournalDate = Core.Data.ScalarCommand.Execute(Of Date)("SELECT TOP 1 StartDate FROM [gl].[Period] WHERE StartDate > @TransDate ORDER BY PeriodId ASC", _
                                                               "@TransDate", JournalDate)

        JournalDate = If(IsReversal, JournalDate, JournalDate.AddDays(-1))
        Return DataPortal.CreateChild(Of MonthEnd)(Import, journal, IsReversal, JournalDate)
    End Function

    ''' <summary>
    ''' Date parsing is left to Child_Create, which reads the group key with DateFormat.
    ''' </summary>
    Friend Shared Function GetWastageAndPromoJournal(ByVal Import As TransactionImport, ByVal journal As IGrouping(Of String, XElement), ByVal DateFormat As String) As MonthEnd
        Return DataPortal.CreateChild(Of MonthEnd)(Import, journal, DateFormat)
    End Function

    ''' <summary>
    ''' Only the first detail's week-ending date sets the date, so an empty details sequence throws.
    ''' The period lookup and the reversal offset work as in GetInventoryJournal.
    ''' </summary>
    Friend Shared Function GetLabourProjectionJournal(ByVal Import As TransactionImport, ByVal StoreNo As String, ByVal details As IEnumerable(Of XElement), ByVal DateFormat As String, ByVal IsReversal As Boolean) As MonthEnd
        Dim JournalDate As Date = Date.ParseExact(details.First().@wkend_dt, DateFormat, Nothing)

        JournalDate = Core.Data.ScalarCommand.Execute(Of Date)("SELECT TOP 1 StartDate FROM [gl].[Period] WHERE StartDate > @TransDate ORDER BY PeriodId ASC", _
                                                               "@TransDate", JournalDate)

        JournalDate = If(IsReversal, JournalDate, JournalDate.AddDays(-1))
        Return DataPortal.CreateChild(Of MonthEnd)(Import, StoreNo, details, IsReversal, JournalDate)
    End Function

    ''' <summary>
    ''' Private so that instances come only from the factories through the data portal.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The transaction number is "M", then R or E, then "IJNL-", the store, "-", the group key and
    ''' the two-digit day. For example, store 123, key K, a normal journal dated on the 31st gives
    ''' "MEIJNL-123-K31". The reversal's different letter and day keep its number apart from the
    ''' original's.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal Import As TransactionImport, ByVal journal As IGrouping(Of String, XElement), ByVal IsReversal As Boolean, ByVal JournalDate As Date)
        Child_Create(journal.First().@str_no, JournalDate, _
                     String.Format("M{0}IJNL-{1}-{2}{3}", If(IsReversal, "R", "E"), journal.First().@str_no, _
                                   journal.Key, JournalDate.ToString("dd")), String.Format("EOM Inv Journal{0} store: {1} on {2:d}", If(IsReversal, " Rev", ""), _
                                                                                           journal.First().@str_no, JournalDate))

        ' The multiplier reverses the sign of every amount, so a reversal journal undoes the
        ' original line for line.
        Dim IsReversalMultiplier As Integer = If(IsReversal, -1, 1)
        Dim IsReversalSuffix As String = If(IsReversal, " Reversal", "")

        ' StoreNo here is the inherited member, read after the inherited Child_Create call above
        ' has received the store number.
        With Import.Defaults.StoreMaps.Store(StoreNo).AccountMaps
            For Each e As XElement In journal
                Dim Amount As Decimal = Decimal.Parse(e.@end_inv_amt) * IsReversalMultiplier
                Dim SummaryAccount As GeneralLedger.AccountDetailInfo = Nothing, ItemAccount As GeneralLedger.AccountDetailInfo = Nothing
                Dim Description As String = ""

                ' An inventory class not listed here leaves both accounts Nothing. The element is
                ' then skipped by the check below rather than failing.
                Select Case e.@inv_class
                    Case "F"
                        SummaryAccount = .FoodCostAccount
                        ItemAccount = .InventoryFoodSuppliesAccount
                        Description = String.Format("Store: {0}, EOM Food Inventory{1}", StoreNo, IsReversalSuffix)
                    Case "P"
                        SummaryAccount = .PaperCostAccount
                        ItemAccount = .InventoryPaperSuppliesAccount
                        Description = String.Format("Store: {0}, EOM Paper Inventory{1}", StoreNo, IsReversalSuffix)
                    Case "S"
                        SummaryAccount = .OperatingSuppliesExpenseAccount
                        ItemAccount = .InventoryOperatingSuppliesAccount
                        Description = String.Format("Store: {0}, EOM Operating Sup. Inventory{1}", StoreNo, IsReversalSuffix)
                    Case "G"
                        SummaryAccount = .PromotionExpenseAccount
                        ItemAccount = .InventoryPromotionalSuppliesAccount
                        Description = String.Format("Store: {0}, EOM Promotion Inventory{1}", StoreNo, IsReversalSuffix)
                    ' Classes E and T post to the same office supplies pair.
                    Case "E", "T"
                        SummaryAccount = .OfficeExpenseAccount
                        ItemAccount = .InventoryOfficeSuppliesAccount
                        Description = String.Format("Store: {0}, EOM Office Sup. Inventory{1}", StoreNo, IsReversalSuffix)
                    Case "H"
                        SummaryAccount = .HappyMealPromotionExpenseAccount
                        ItemAccount = .InventoryHappyMealSuppliesAccount
                        Description = String.Format("Store: {0}, EOM Happy Meal Inventory{1}", StoreNo, IsReversalSuffix)
                    Case "N"
                        SummaryAccount = .NonProductCostAccount
                        ItemAccount = .InventoryNonProductSuppliesAccount
                        Description = String.Format("Store: {0}, EOM Non Product Inventory{1}", StoreNo, IsReversalSuffix)
                End Select

                ' Zero amounts and unmapped classes add no lines. Each pair nets to zero: an
                ' amount of 500 puts -500 on the cost account and 500 on the inventory account. A
                ' reversal gives +500 and -500.
                If Amount <> 0 AndAlso Not SummaryAccount Is Nothing AndAlso Not ItemAccount Is Nothing Then
                    Lines.Add(JournalLine.GetObject(SummaryAccount, TransactionNumber, Description, -Amount))
                    Lines.Add(JournalLine.GetObject(ItemAccount, TransactionNumber, Description, Amount))
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' No reversal variant: the date is the group key parsed with DateFormat, and the transaction
    ''' number is "MEPJNL", the store, "-" and the raw key.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal Import As TransactionImport, ByVal journal As IGrouping(Of String, XElement), ByVal DateFormat As String)
        Child_Create(journal.First().@str_no, Date.ParseExact(journal.Key, DateFormat, Nothing), _
                     String.Format("MEPJNL{0}-{1}", journal.First().@str_no, journal.Key), _
                     String.Format("EOM Waste Promo Journal store: {0} on {1:d}", journal.First().@str_no, _
                                   Date.ParseExact(journal.Key, DateFormat, Nothing)))

        ' Each call below sums one attribute over every element in the group. A missing or
        ' non-numeric attribute makes Decimal.Parse throw and stops the whole journal. A total of
        ' zero adds nothing.
        With Import.Defaults.StoreMaps.Store(StoreNo).AccountMaps
            'Promo Waste w/off	Charges: Food Promotion Expense Account 
            '                   Credits: Food Cost Account
            AddWastageAndPromoJournalLinePair(.PromotionExpenseAccount, .FoodCostAccount, _
                                              String.Format("Store: {0}, EOM Food/Promo W/Off", StoreNo), _
                                              journal.Sum(Function(j) Decimal.Parse(j.@cmptd_prm_fd)))

            'Completed food Waste w/off  	Charges: Food Waste Cost Account
            '                               Credits: Food Cost Account
            AddWastageAndPromoJournalLinePair(.WasteCostAccount, .FoodCostAccount, _
                                              String.Format("Store: {0}, EOM Food/Completed W/Off", StoreNo), _
                                              journal.Sum(Function(j) Decimal.Parse(j.@cmptd_wst_cst_fd)))

            'Raw food Waste w/off  	Charges: Food Waste Cost Account
            '                               Credits: Food Cost Account
            AddWastageAndPromoJournalLinePair(.WasteCostAccount, .FoodCostAccount, _
                                              String.Format("Store: {0}, EOM Food/Raw Waste W/Off", StoreNo), _
                                              journal.Sum(Function(j) Decimal.Parse(j.@raw_wst_cst_fd)))

            'Police food Promo w/off  	Charges: Office Expense Account 
            '                               Credits: Food Cost Account
            AddWastageAndPromoJournalLinePair(.OfficeExpenseAccount, .FoodCostAccount, _
                                              String.Format("Store: {0}, EOM Food/Police Promo W/Off", StoreNo), _
                                              journal.Sum(Function(j) Decimal.Parse(j.@police_prm_fd)))

            'Promo Paper Waste w/off	Charges: Food Promotion Expense Account 
            '                           Credits: Paper Cost Account
            AddWastageAndPromoJournalLinePair(.PromotionExpenseAccount, .PaperCostAccount, _
                                              String.Format("Store: {0}, EOM Paper/Promo W/Off", StoreNo), _
                                              journal.Sum(Function(j) Decimal.Parse(j.@cmptd_prm_ppr)))

            'Completed paper Waste w/off  	Charges: Food Waste Cost Account
            '                               Credits: Paper Cost Account
            AddWastageAndPromoJournalLinePair(.WasteCostAccount, .PaperCostAccount, _
                                              String.Format("Store: {0}, EOM Paper/Completed W/Off", StoreNo), _
                                              journal.Sum(Function(j) Decimal.Parse(j.@cmptd_wst_cst_ppr)))

            'Raw paper Waste w/off  	Charges: Food Waste Cost Account
            '                               Credits: Paper Cost Account
            AddWastageAndPromoJournalLinePair(.WasteCostAccount, .PaperCostAccount, _
                                              String.Format("Store: {0}, EOM Paper/Raw Waste W/Off", StoreNo), _
                                              journal.Sum(Function(j) Decimal.Parse(j.@raw_wst_cst_ppr)))

            'Police paper Promo w/off  	Charges: Office Expense Account 
            '                               Credits: Paper Cost Account
            AddWastageAndPromoJournalLinePair(.OfficeExpenseAccount, .PaperCostAccount, _
                                              String.Format("Store: {0}, EOM Paper/Police Promo W/Off", StoreNo), _
                                              journal.Sum(Function(j) Decimal.Parse(j.@police_prm_ppr)))
        End With
    End Sub

    ''' <summary>
    ''' Account1 gets the amount and Account2 its negation, so every pair nets to zero; a zero total
    ''' adds no lines.
    ''' </summary>
    Private Sub AddWastageAndPromoJournalLinePair(ByVal Account1 As GeneralLedger.AccountDetailInfo, ByVal Account2 As GeneralLedger.AccountDetailInfo, _
                                                  ByVal Description As String, ByVal Amount As Decimal)
        If Amount <> 0 Then
            Lines.Add(JournalLine.GetObject(Account1, TransactionNumber, Description, Amount))
            Lines.Add(JournalLine.GetObject(Account2, TransactionNumber, Description, -Amount))
        End If
    End Sub

    ''' <summary>
    ''' The transaction number uses the first detail's week-ending text as it appears in the XML,
    ''' not the period-adjusted JournalDate. The store number is the parameter, which shadows the
    ''' inherited member.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal Import As TransactionImport, ByVal StoreNo As String, ByVal details As IEnumerable(Of XElement), ByVal IsReversal As Boolean, ByVal JournalDate As Date)
        Child_Create(StoreNo, JournalDate, _
                     String.Format("M{0}LJNL{1}-{2}", If(IsReversal, "R", "E"), StoreNo, details.First().@wkend_dt), _
                     String.Format("EOM Lab Proj Journal{0} store: {1} on {2:d}", If(IsReversal, " Rev", ""), StoreNo, JournalDate))

        Dim IsReversalMultiplier As Integer = If(IsReversal, -1, 1)
        ' One description is shared by every crew line and by the control line.
        Dim AccountDescription As String = If(IsReversal, String.Format("Store: {0}, EOM Crew Labour Reversal", StoreNo), _
                                              String.Format("Store: {0}, EOM Crew Labour", StoreNo))
        Dim StoreMaps As StoreMapInfo = Import.Defaults.StoreMaps.Store(StoreNo)

        For Each line As XElement In details
            ' Each line is rounded to cents before the sign is applied. For example, 3 hours at
            ' 10.105 gives 30.315, which rounds away from zero to 30.32, or -30.32 for a reversal.
            ' Summing rounded lines can differ from rounding the total.
            Dim Amount As Decimal = Decimal.Round(Decimal.Parse(line.@crw_hrs) _
                                                  * Decimal.Parse(line.@avg_hrly_rte), 2, MidpointRounding.AwayFromZero) _
                                * IsReversalMultiplier
            ' Lines with zero hours or a zero rate are dropped.
            If Amount <> 0 Then
                Lines.Add(JournalLine.GetObject(StoreMaps.AccountMaps.CrewLabourExpenseAccount, TransactionNumber, AccountDescription, Amount))
            End If
        Next

        ' The net of Credit minus Debit over every line in Lines at this point goes to the store's
        ' labour control account. This keeps the journal from being one-sided. If the crew lines
        ' already net to zero, no control line is added.
        Dim BalanceAmount As Decimal = Lines.Sum(Function(obj) obj.Credit - obj.Debit)
        If BalanceAmount <> 0 Then
            Lines.Add(JournalLine.GetObject(StoreMaps.LabourControlAccount, TransactionNumber, AccountDescription, BalanceAmount))
        End If
    End Sub

#End Region

End Class
End Namespace
