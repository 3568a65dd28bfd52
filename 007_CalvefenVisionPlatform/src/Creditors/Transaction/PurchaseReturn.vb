' Models a supplier return of received goods, job costs or services, including the ledger postings
' that reverse them. A return is built in one of two ways. A user edits one directly, or
' CreateReturn builds one from a purchase credit: it copies the header, adds a line for each
' source line with a nonzero return quantity, then processes it. Bulk edits such as ReturnAll
' switch off line list events, change every line, then raise a single Lines change so that
' OnChildChanged and the rules run once. Rule checks first lock every stock product on the return
' through a stored procedure. Saving goes through stored procedures, and posting also updates the
' source purchase order and archives custom fields.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Transaction


    ''' <summary>
    ''' Serializable so the object graph, lines included, can be copied across the CSLA data portal.
    ''' </summary>
    <Serializable()> _
    Public Class PurchaseReturn
        Inherits PurchaseTransaction(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine)

#Region " Fields and Properties "

        ''' <summary>
        ''' Builds a new list on every read. It holds only PurchaseOrder when the licence includes
        ''' purchase orders, and is empty otherwise.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes() As Generic.List(Of Core.Enumerations.TransactionType)
            Get
                Dim AllowedTypes As New Generic.List(Of Core.Enumerations.TransactionType)()
                If Licensing.LicenseRights.ModuleRights.HasPurchaseOrders Then
                    AllowedTypes.Add(Core.Enumerations.TransactionType.PurchaseOrder)
                End If
                Return AllowedTypes

            End Get
        End Property

        Public Overrides ReadOnly Property TransactionType() As Core.Enumerations.TransactionType
            Get
                Return Core.Enumerations.TransactionType.PurchaseReturn
            End Get
        End Property

        ''' <summary>
        ''' Returning True lets lines carry Tracking, which AddNewReturnLine copies from the source
        ''' line when it is writable.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowsTracking As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Runs the base postings first, then adds postings for each line by its kind. Stock lines
        ''' (IC and SP) go to AutoPostings, job-detail and service lines go to Postings, and a line
        ''' matching none of these kinds adds nothing.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As Core.Transaction.AutoPostingList, ByVal Postings As Generic.List(Of Core.Transaction.IPostGLTransactionLine))
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)
            For Each line As PurchaseReturnLine In Lines
                If TypeOf line Is ICPurchaseReturnLine OrElse TypeOf line Is SPPurchaseReturnLine Then
                    ' Get Details objects for line and purchase order
                    Dim ProductDetails As Inventory.ProductDetailInfo = DirectCast(line, Inventory.Transaction.IProductDetail).ProductDetails
                    ' The `?.` after TryCast gives Nothing when the line is not of that class, so
                    ' LocationDetails can be Nothing. It is only read in the non-product-group
                    ' branch below.
                    Dim LocationDetails As Inventory.LocationDetailInfo = If(line.AccountType = PurchaseLineType.SP, TryCast(line, SPPurchaseReturnLine)?.LocationDetails, TryCast(line, ICPurchaseReturnLine)?.LocationDetails)
                    ' Set default values for when costing by location
                    Dim AccrualId As Integer = 0
                    Dim InventoryId As Integer = 0
                    Dim POQtyAccrualId As Integer = 0
                    ' The three control accounts come from the product's group when the product
                    ' posts by group, and from the line's location otherwise.
                    If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                        AccrualId = ProductDetails.Group.PurchasesAccrualControl.Id
                        InventoryId = ProductDetails.Group.InventoryControl.Id
                        POQtyAccrualId = ProductDetails.Group.CostOfPurchaseControl.Id
                    Else
                        AccrualId = LocationDetails.PurchasesAccrualControl.Id
                        InventoryId = LocationDetails.InventoryControl.Id
                        POQtyAccrualId = LocationDetails.CostOfPurchaseControl.Id
                    End If

                    ' Products that are not diminishing stock get no stock postings from this
                    ' method.
                    If ProductDetails.IsDiminishingStock Then
                        ' Every amount below is multiplied by this sign, so a line with a negative
                        ' base quantity swaps which side each account is posted to.
                        Dim SignuedMultiple As Integer = If(line.BaseQuantity >= 0D, 1, -1)
                        Dim StockValueDifference As Decimal? = If(line.AccountType = PurchaseLineType.SP, TryCast(line, SPPurchaseReturnLine)?.BaseStockValueDifference, TryCast(line, ICPurchaseReturnLine)?.BaseStockValueDifference)
                        ' A missing stock value difference (Nothing) counts as zero.
                        Dim StockDifference As Decimal = StockValueDifference.GetValueOrDefault()
                        ' With BaseStockValue 100 and StockDifference 10, AccrualAmount is 90,
                        ' POQtyAccrualAmount is 100 and CostQtyAmount is 10. The accrual and cost
                        ' postings (90 + 10) then balance the inventory posting of 100.
                        Dim AccrualAmount As Decimal = line.BaseStockValue - StockDifference ' Amount to reverse from Purchases Accrual Control account, -ve if extra charge
                        Dim POQtyAccrualAmount As Decimal = line.BaseStockValue
                        Dim CostQtyAmount As Decimal = StockDifference

                        ' With no source order line, the accrual is left alone and the whole stock
                        ' value goes to the cost-of-purchase account, for example 100 against an
                        ' inventory posting of 100.
                        If line.SourceOrderLineId = 0 Then
                            ' Return to stock has bypassed original PO
                            AccrualAmount = 0D
                            CostQtyAmount = POQtyAccrualAmount
                        ElseIf line.SourceOrderLineId <> 0 AndAlso line.QuantityNetDelivered - line.QuantityReturn = line.QuantityNetInvoiced Then
                            ' Everything already invoiced, ensure all accrual amount reversed out
                            AccrualAmount = -ProductDetails.GetPurchaseAccrualBalance(line.SourceOrderLineId) * SignuedMultiple
                            ' Applies when net delivered minus returned equals net invoiced. The
                            ' accrual amount is set to clear the order line's remaining accrual
                            ' balance, and cost takes the rest of the stock value. For example, a
                            ' balance of -30 with sign 1 gives AccrualAmount 30 and CostQtyAmount
                            ' 100 - 30 = 70.
                            CostQtyAmount = line.BaseStockValue - AccrualAmount
                        End If

                        ' The accrual and cost accounts receive their amounts in the second
                        ' argument and inventory in the third, so the three postings balance when
                        ' AccrualAmount + CostQtyAmount equals BaseStockValue.
                        AutoPostings.Add(Core.Transaction.GLPosting.NewObject(AccrualId, AccrualAmount * SignuedMultiple, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                        AutoPostings.Add(Core.Transaction.GLPosting.NewObject(InventoryId, 0, POQtyAccrualAmount * SignuedMultiple, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                        AutoPostings.Add(Core.Transaction.GLPosting.NewObject(POQtyAccrualId, CostQtyAmount * SignuedMultiple, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                        ' Records the accrual movement against the source order line, so a later
                        ' GetPurchaseAccrualBalance call for that line reflects this return. A
                        ' line with no source order passes id 0 and amount 0.
                        ProductDetails.UpdatePurchaseAccrualBalance(line.SourceOrderLineId, AccrualAmount * SignuedMultiple, True)
                    End If

                ElseIf TypeOf line Is JobCosting.Transaction.IJobDetail Then
                    ' Create auto postings to the Job Costing Module
                    Dim JobDetailLine As JobCosting.Transaction.IJobDetail = DirectCast(line, JobCosting.Transaction.IJobDetail)

                    'adjust the postings by any stock that has already been posted to JobCosting
                    Dim AdjustedCost As Decimal = 0
                    ' Only the quantity returned beyond what was already credited is costed. For
                    ' example, unit cost 12.50, return 5 and historically credited 2 give 12.50 ×
                    ' 3 = 37.50, rounded to the base currency's decimals with midpoints away from
                    ' zero. Otherwise AdjustedCost stays 0 and zero-value postings are still
                    ' added.
                    If Math.Abs(line.QuantityReturn) > Math.Abs(line.HistoricalQuantityCredited) Then
                        AdjustedCost = Decimal.Round(line.BaseUnitCostExclusiveWithDiscount * (line.QuantityReturn - line.HistoricalQuantityCredited), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    End If

                    ' The posting method picks the work-in-progress account pair. Each case posts
                    ' the same amount in opposite columns so the pair balances, and a posting
                    ' method not listed adds no postings.
                    Select Case JobDetailLine.JobDetails.PostingMethod
                        Case JobPostByMethod.JobGroup
                            Postings.Add(Core.Transaction.GLPosting.NewObject(JobDetailLine.JobDetails.GroupDetails.WorkInProgressControl.Id, 0, AdjustedCost, line.Description, TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                            Postings.Add(Core.Transaction.GLPosting.NewObject(JobDetailLine.JobDetails.GroupDetails.ClosingWorkInProgressControl.Id, AdjustedCost, 0, line.Description, TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                        Case JobPostByMethod.Stage
                            ' Stage details are loaded separately for each line from the line's
                            ' Stage id.
                            Dim StageDetails As JobCosting.StageDetailInfo = JobCosting.StageDetailInfo.GetObject(line.Stage)

                            Postings.Add(Core.Transaction.GLPosting.NewObject(StageDetails.WorkInProgressControl.Id, 0, AdjustedCost, line.Description, TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                            Postings.Add(Core.Transaction.GLPosting.NewObject(StageDetails.ClosingWorkInProgressControl.Id, AdjustedCost, 0, line.Description, TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                        Case JobPostByMethod.CostCentre
                            ' Cost centre details are loaded for each line from the line's
                            ' CostCentre id.
                            Dim CostCentreDetails As JobCosting.CostCentreDetailInfo = JobCosting.CostCentreDetailInfo.GetObject(line.CostCentre)

                            Postings.Add(Core.Transaction.GLPosting.NewObject(CostCentreDetails.WorkInProgressControl.Id, 0, AdjustedCost, line.Description, TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                            Postings.Add(Core.Transaction.GLPosting.NewObject(CostCentreDetails.ClosingWorkInProgressControl.Id, AdjustedCost, 0, line.Description, TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                    End Select
                ElseIf TypeOf line Is SVPurchaseReturnLine Then
                    Dim ServiceDetailLine As SVPurchaseReturnLine = DirectCast(line, SVPurchaseReturnLine)
                    Dim Amount As Decimal = 0

                    ' Service lines take their work-in-progress accounts from the group of the
                    ' service request's service item.
                    Dim Details As Service.ServiceGroupDetailInfo = ServiceDetailLine.ServiceRequestDetails.ServiceItem.ServiceGroup

                    'adjust the postings by any stock that has already been posted to JobCosting
                    If Math.Abs(line.QuantityReturn) > Math.Abs(line.HistoricalQuantityCredited) Then
                        ' Same excess-over-credited rule as job lines. For example, 4 returned
                        ' with 4 already credited leaves Amount at 0.
                        Amount = Decimal.Round(line.BaseUnitCostExclusiveWithDiscount * (line.QuantityReturn - line.HistoricalQuantityCredited), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    End If

                    ' Create Postings for Credit
                    Postings.Add(Core.Transaction.GLPosting.NewObject(Details.WorkInProgressControl.Id, 0, Amount, line.Description, TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))
                    ' The closing account gets the amount in the opposite column to the
                    ' work-in-progress posting, keeping the pair balanced.
                    Postings.Add(Core.Transaction.GLPosting.NewObject(Details.ClosingWorkInProgressControl.Id, Amount, 0, line.Description, TransactionNumber, Reference, TransactionDate, TransactionType, line.Project))

                End If
            Next

        End Sub

        ''' <summary>
        ''' Re-checks the Lines rules only when list events are on and the change came from the line
        ''' list. The bulk methods below turn events off, so they trigger one check through
        ''' PropertyHasChanged instead of one per line.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is PurchaseReturnLineList Then
                CheckRules(CalvefenTransactionBase(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine)._LinesProperty)

            End If
        End Sub

        ''' <summary>
        ''' Short name the base class uses where a compact transaction label is needed.
        ''' </summary>
        Protected Overrides Function GetShortTransactionName() As String
            Return "Return"
        End Function


#Region " Create Returns "

        ''' <summary>
        ''' Collects the distinct product ids of the stock lines into a one-column table: Account
        ''' for IC lines and Account2 for SP lines. It passes that table to the locking procedure
        ''' before running the base rule checks. A return with no stock lines still sends an empty
        ''' table.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()
            Dim Products As New DataTable()
            Products.Columns.Add("ProductId", GetType(Integer))

            ' If business rules have been broken then lock transaction and all products still being processed
            For Each ProductId As Integer In (
                From obj As IPurchaseTransactionLine In Lines _
                Where obj.AccountType = PurchaseLineType.IC OrElse obj.AccountType = PurchaseLineType.SP _
                Select (If(obj.AccountType = PurchaseLineType.IC, obj.Account, obj.Account2)) _
                Distinct
            )
                ' Distinct keeps a product that appears on several lines to one row in the table.
                Products.Rows.Add(ProductId)
            Next

            Core.Data.ScalarCommand.ExecuteNonQuery("[ic].[lockProductProcessing]", _
                New Generic.Dictionary(Of String, Object) From {{"@Products", Products}}, False)

            ' The base checks run only after the lock call has returned.
            MyBase.DoCheckRulesWithLocking()
        End Sub

        ''' <summary>
        ''' Sets each line's return quantity to its net delivered quantity. ToList iterates over a
        ''' snapshot, and the Finally block restores events and raises one Lines change even if a
        ''' setter throws.
        ''' </summary>
        Public Sub ReturnAll()
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(Sub(line) line.QuantityReturn = line.QuantityNetDelivered)
            Finally
                Lines.RaiseListChangedEvents = True
                MyBase.PropertyHasChanged(PurchaseReturn._LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the smaller of invoiced and delivered, compared by magnitude using the sign of
        ''' the ordered quantity.
        ''' </summary>
        Public Sub ReturnAllInvoiced()
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(Sub(line)
                                         ' return all invoiced
                                         Dim LineSign As Integer = If(line.QuantityOrdered < 0D, -1, 1)
                                         If (line.QuantityNetInvoiced * LineSign) <= (line.QuantityNetDelivered * LineSign) Then
                                             line.QuantityReturn = line.QuantityNetInvoiced
                                         Else
                                             line.QuantityReturn = line.QuantityNetDelivered
                                         End If
                                     End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                MyBase.PropertyHasChanged(PurchaseReturn._LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Clears each line's back order. If zero breaks an error rule on QuantityBackOrder, it
        ''' falls back to a computed value instead.
        ''' </summary>
        Public Sub ClearBackOrderQtys()
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(Sub(line)
                                         With line
                                             .QuantityBackOrder = 0D
                                             If line.BrokenRulesCollection.Any(Function(p) p.Property = "QuantityBackOrder" AndAlso p.Severity = Csla.Validation.RuleSeverity.Error) Then
                                                 ' When return >= back-ordered, this works out to
                                                 ' QuantityReturn (10 back-ordered, 12 returned gives
                                                 ' 12). Otherwise it is back-ordered minus returned
                                                 ' (10 back-ordered, 4 returned gives 6).
                                                 .QuantityBackOrder = .QuantityBackOrdered - If(.QuantityReturn >= .QuantityBackOrdered, -(.QuantityReturn - .QuantityBackOrdered), .QuantityReturn)
                                             End If
                                         End With
                                     End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                MyBase.PropertyHasChanged(PurchaseReturn._LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing when the credit is Nothing or none of its lines has a nonzero return
        ''' quantity. Otherwise it builds, fills and processes a new return.
        ''' </summary>
        Public Shared Sub CreateReturn(ByVal Transaction As Creditors.Transaction.PurchaseCredit)
            ' Check that parent transaction exists and has lines for receival
            If Transaction IsNot Nothing _
            AndAlso Transaction.Lines.Cast(Of IPurchaseTransactionLine).Count(Function(obj) obj.QuantityReturn <> 0D) > 0 Then

                ' The header is filled in before any lines are added, because AddNewReturnLine
                ' reads the return's PriceEntryMode.
                Dim NewReturn As PurchaseReturn = CreatePurchaseReturnHeader(Transaction)

                ' Turn off Lines.RaiseListChangedEvents
                Try
                    ' Events stay off while lines are added, so rules and change notices do not
                    ' fire for each added line.
                    NewReturn.Lines.RaiseListChangedEvents = False
                    For Each OrderLine As IPurchaseTransactionLine In Transaction.Lines
                        ' Create lines
                        If OrderLine.QuantityReturn <> 0D Then
                            ' Create return line
                            PurchaseReturn.AddNewReturnLine(NewReturn, OrderLine)
                        End If
                    Next
                Finally
                    NewReturn.Lines.RaiseListChangedEvents = True
                    ' Raised after events are re-enabled, so one Lines change covers all the added
                    ' lines.
                    NewReturn.PropertyHasChanged(PurchaseReturn._LinesProperty.Name)
                End Try

                ' Save return header after child list events have been enabled so that FieldManager.UpdateChildren
                ' is called
                NewReturn = NewReturn.Process

            End If

        End Sub

        Private Shared Function CreatePurchaseReturnHeader(ByVal Transaction As Creditors.Transaction.IPurchaseTransaction) As Creditors.Transaction.PurchaseReturn
            Dim NewReturn As PurchaseReturn = Creditors.Transaction.PurchaseReturn.NewObject(Transaction, True, False)
            With NewReturn
                ' Ensure that extended properties are copied from original transaction
                .ExtendedProperties.CopyExtendedProperties(Transaction)
                .AutoGeneratedTransaction = True

                .OrderSupplier = Transaction.OrderSupplier

                .Reference = Transaction.Reference

                .AnalysisCode = Transaction.AnalysisCode
                .Project = Transaction.Project
                .TransactionDate = Transaction.TransactionDate
                .Notes = Transaction.Notes
                .DeliveryInstructions = Transaction.DeliveryInstructions
                .PriceEntryMode = Transaction.PriceEntryMode

                ' Retain Tran number of original transaction if not Automatic
                If Not .IsAutomatic Then
                    ' When the return's numbering is automatic, the number is assigned on first
                    ' save in OnInsertUpdate instead.
                    .TransactionNumber = Transaction.TransactionNumber
                End If

                ' Set ExchangeRate to rate of original transaction if not in base currency
                If Transaction.CurrencyDetails.IsValid AndAlso Not Transaction.CurrencyDetails.IsBaseCurrency Then
                    ' Bypass PropertyId checks to ExchangeRate values will not be scaled down if OrderCurrencyDetails.Decimals < 4 
                    Using NewReturn.BypassPropertyChecks
                        ' When the source is in base currency or has invalid currency details, the
                        ' return keeps its own exchange rate settings.
                        .ExchangeRateIsFixed = Transaction.ExchangeRateIsFixed
                        .ExchangeRate = Transaction.ExchangeRate
                    End Using
                End If
            End With

            Return NewReturn

        End Function

        ''' <summary>
        ''' Adds a line of the same AccountType and copies the fields that type uses. Source
        ''' document links are copied for JC and JS lines only when they came from a job cost.
        ''' Project is copied for every type except JC.
        ''' </summary>
        Private Shared Function AddNewReturnLine(ByVal [return] As PurchaseReturn, ByVal line As IPurchaseTransactionLine) As IPurchaseTransactionLine
            Dim NewLine As IPurchaseTransactionLine = [return].Lines.AddNew(line.AccountType, True)

            ' Ensure that extended properties are copied from original transaction
            NewLine.ExtendedProperties.CopyExtendedProperties(line)

            ' Copy primary account
            NewLine.Account = line.Account

            Select Case NewLine.AccountType
                Case PurchaseLineType.IC
                    ' IC lines carry the product in Account, with Location and UnitOfMeasure.
                    NewLine.Location = line.Location
                    NewLine.UnitOfMeasure = line.UnitOfMeasure

                Case PurchaseLineType.JC
                    NewLine.CostCentre = line.CostCentre
                    NewLine.CostCategory = line.CostCategory
                    NewLine.Stage = line.Stage
                    ' JC line from Purchase Order can only be a Job
                    If line.SourceDocumentType = "JobCost" Then
                        NewLine.SourceLineId = line.SourceLineId
                        NewLine.SourceDocumentId = line.SourceDocumentId
                        NewLine.SourceDocumentNumber = line.SourceDocumentNumber
                        NewLine.SourceDocumentType = line.SourceDocumentType
                    End If

                Case PurchaseLineType.JS
                    ' JS lines copy Account2 as well as the job fields and unit of measure.
                    NewLine.Account2 = line.Account2
                    NewLine.CostCentre = line.CostCentre
                    NewLine.CostCategory = line.CostCategory
                    NewLine.Stage = line.Stage
                    NewLine.UnitOfMeasure = line.UnitOfMeasure
                    If line.SourceDocumentType = "JobCost" Then
                        ' JS can create JobCost line on the supplier invoice
                        NewLine.SourceLineId = line.SourceLineId
                        NewLine.SourceDocumentId = line.SourceDocumentId
                        NewLine.SourceDocumentNumber = line.SourceDocumentNumber
                        NewLine.SourceDocumentType = line.SourceDocumentType
                    End If

                Case PurchaseLineType.SV
                    ' SV lines copy Account2 and unit of measure but no location.
                    NewLine.Account2 = line.Account2
                    NewLine.UnitOfMeasure = line.UnitOfMeasure

                Case PurchaseLineType.SP
                    ' SP lines copy Account2 and Location, matching how DoCheckRulesWithLocking
                    ' and AddGeneralLedgerPostings read SP lines.
                    NewLine.Account2 = line.Account2
                    NewLine.Location = line.Location
                    NewLine.UnitOfMeasure = line.UnitOfMeasure

            End Select

            NewLine.AnalysisCode = line.AnalysisCode
            NewLine.Description = line.Description
            NewLine.DiscountPercentage = line.DiscountPercentage
            NewLine.Notes = line.Notes
            ' JC lines skip Project; every other type copies it from the source.
            If NewLine.AccountType <> PurchaseLineType.JC Then
                NewLine.Project = line.Project
            End If
            ' Note that Sales Prices are not carried forward to returns
            NewLine.QuantityReturn = line.QuantityReturn
            ' The back order and source order ids are copied so that posting can link the return
            ' to the original order lines.
            NewLine.QuantityBackOrder = line.QuantityBackOrder
            NewLine.SourceOrderId = line.SourceOrderId
            NewLine.SourceOrderLineId = line.SourceOrderLineId
            NewLine.TaxCode = line.TaxCode

            ' The price mode of these lines matches the price mode of the source transaction
            If [return].PriceEntryMode = TransactionPriceMode.Exclusive Then
                ' Only the unit cost for the return's price mode is set from the source line.
                NewLine.UnitCostExclusive = line.UnitCostExclusive
            Else
                NewLine.UnitCostInclusive = line.UnitCostInclusive
            End If

            ' Re-Calculate Charge for Component lines after adding new lines to transaction
            If NewLine.AccountType = PurchaseLineType.JS OrElse NewLine.AccountType = PurchaseLineType.JC OrElse NewLine.AccountType = PurchaseLineType.SV Then
                ' Rescales the source charge per unit to the new line's quantity. For example,
                ' charge 50 over quantity 10 with a new quantity of 4 gives 20.
                NewLine.Charge = (line.Charge.SafeDivide(line.Quantity) * NewLine.Quantity)
            End If

            ' Copy Tracking
            If TypeOf line Is ITrackingTransactionLine AndAlso TypeOf NewLine Is ITrackingTransactionLine Then
                Dim SourceLine As ITrackingTransactionLine = DirectCast(line, ITrackingTransactionLine)
                ' Tracking is copied only when the source allows writing Tracking and has a value.
                ' The new line is given the result of Clone().
                If DirectCast(SourceLine, Csla.Core.BusinessBase).CanWriteProperty("Tracking") AndAlso SourceLine.Tracking IsNot Nothing Then
                    DirectCast(NewLine, ITrackingTransactionLine).Tracking = SourceLine.Tracking.Clone()
                End If
            End If

            Return NewLine

        End Function

#End Region

#Region " Business and Validation Rules "

        ''' <summary>
        ''' Adds, on top of the base rules: duplicate checks on automatic and manual numbers, a
        ''' block on deleting lines after processing, a check that at least one line exists, a
        ''' duplicate-reference warning for each supplier, and the supplier follow-up rule.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Runs the shared auto-number duplicate check against the PurchaseReturnNumber column
            ' of the purchase return table.
            ValidationRules.AddRule(Of PurchaseReturn, Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs)(
                AddressOf Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed,
                New Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs(
                CalvefenTransactionBase(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine)._TransactionNumberProperty,
                PurchaseTransaction(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine)._IdProperty.Name,
                CalvefenTransactionBase(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine)._IsAutomaticProperty.Name,
                "[cr].[PurchaseReturn]", "PurchaseReturnNumber", "PurchaseReturnId", Nothing))

            ' Registered at priority 1, so under CSLA ordering it runs after the priority 0 rules
            ' on TransactionNumber.
            ValidationRules.AddRule(Of PurchaseReturn)(AddressOf PreventDuplicateTransactionNumber, CalvefenTransactionBase(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine)._TransactionNumberProperty, 1)
            ValidationRules.AddRule(Of PurchaseReturn)(AddressOf PreventDeleteOfProcessedLines, CalvefenTransactionBase(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine)._LinesProperty)
            ValidationRules.AddRule(Of PurchaseReturn)(AddressOf MustHaveAtLeastOneItem, CalvefenTransactionBase(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine)._LinesProperty)

            ' Checks Reference against other returns for the same supplier, keyed by SupplierId.
            ValidationRules.AddRule(Of PurchaseReturn, Validation.CommonRules.NoDuplicateReferenceAllowedArgs)(AddressOf Validation.CommonRules.WarnOnDuplicateReference, _
                New Validation.CommonRules.NoDuplicateReferenceAllowedArgs(PurchaseReturn._ReferenceProperty, PurchaseReturn._OrderSupplierProperty, _
                    "[cr].[PurchaseReturn]", "PurchaseReturnId", "SupplierId", "Reference", _
                    GetType(PurchaseReturn).Name.ToFriendlyName(), Nothing))

            ' Rerun whenever OrderSupplier is checked, and used to keep InvoiceSupplier in step
            ' with it.
            ValidationRules.AddRule(Of PurchaseReturn)(AddressOf OrderSupplierUpdated, PurchaseReturn._OrderSupplierProperty, 0)

        End Sub

        ''' <summary>
        ''' Sets InvoiceSupplier to the order supplier's head office, or to the order supplier
        ''' itself when the head office is 0, and then checks that property's rules. It acts only
        ''' when RuleState is 0 and never breaks.
        ''' </summary>
        Private Shared Function OrderSupplierUpdated(ByVal target As PurchaseReturn,
                                                     ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> 0 Then
                Return True
            End If

            ' Set InvoiceSupplier to HeadOffice of OrderSupplier
            If target.OrderSupplierDetails.HeadOffice <> 0 Then
                ' LoadProperty sets the value without running the normal change handling, so
                ' CheckRules is called by hand straight after.
                target.LoadProperty(PurchaseReturn._InvoiceSupplierProperty, target.OrderSupplierDetails.HeadOffice)
                target.CheckRules(PurchaseReturn._InvoiceSupplierProperty)
            Else
                target.LoadProperty(PurchaseReturn._InvoiceSupplierProperty, target.OrderSupplier)
                target.CheckRules(PurchaseReturn._InvoiceSupplierProperty)
            End If

            Return True

        End Function


        ''' <summary>
        ''' Breaks once the return is processed and any line has been deleted from the list.
        ''' </summary>
        Private Shared Function PreventDeleteOfProcessedLines(ByVal target As PurchaseReturn, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed AndAlso target.Lines.ContainsDeleted Then
                e.Description = "Cannot delete lines after return has been processed"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' For new returns, when neither returns nor purchase orders use the auto generator,
        ''' rejects a number already used as a purchase order number. In every other case Ok stays
        ''' True.
        ''' </summary>
        Private Shared Function PreventDuplicateTransactionNumber(ByVal target As PurchaseReturn, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim Ok As Boolean = True
            Dim RuleDescription As String = String.Empty

            If target.IsNew AndAlso Not Common.TransactionAutoNumber.UseAutoGenerator(target.GetType) AndAlso Not Common.TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseOrder)) Then
                'Check if Return Number does not already exist as a Purchase Order Number
                Ok = Validation.CommonRules.NoDuplicatesAllowed(
                    target, New Validation.CommonRules.NoDuplicatesAllowedArgs(
                        CalvefenTransactionBase(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine)._TransactionNumberProperty,
                         "[cr].[PurchaseOrder]", "PurchaseOrderNumber", "PurchaseOrderId", Nothing))
                RuleDescription = "Purchase Order"
            End If

            ' When the check did not run, RuleDescription is empty. The message is only shown when
            ' Ok is False.
            e.Description = String.Format("A {0} with this value already exists",
                                          RuleDescription)
            Return Ok
        End Function

#End Region

#End Region

#Region " Data Access "


        ''' <summary>
        ''' Private so instances come only from the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Looks up the id for a return number with a parameterised query, then loads the return
        ''' through the base GetObject. It throws DoesNotExistException when no row matches.
        ''' </summary>
        Public Shared Overloads Function [GetObject](ByVal sourceObject As Core.Transaction.ITransaction, ByVal transactionNumber As String) As Transaction.PurchaseReturn

            Dim id As Integer? = Core.Data.ScalarCommand.Execute(Of Integer?)(
                String.Format("SELECT {0} FROM {1}" & vbCrLf & "                                                    WHERE {2} = @TransactionNumber",
                                                "PurchaseReturnId", "[cr].[PurchaseReturn]",
                                                "PurchaseReturnNumber"),
                                "@TransactionNumber", transactionNumber)

            If id.HasValue Then
                Return CalvefenTransactionBase(Of PurchaseReturn, PurchaseReturnLineList, PurchaseReturnLine).GetObject(sourceObject, id.Value)
            Else
                Throw New Calvefen.Vision.Platform.Core.Exception.DoesNotExistException(GetType(PurchaseReturn))
            End If

        End Function

        ''' <summary>
        ''' A new return starts with an empty line list.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            ' Add a child for Lines
            LoadProperty(PurchaseReturn._LinesProperty, Transaction.PurchaseReturnLineList.NewList)

        End Sub

        ''' <summary>
        ''' Reads the header from the first result set of the procedure, then the lines from the
        ''' second. It throws DoesNotExistException when the header row is missing.
        ''' </summary>
        Protected Overrides Sub OnFetch(ByVal Id As Integer)

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cr].[getPurchaseReturn]"

                    command.Parameters.AddWithValue("@PurchaseReturnId", Id)

                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        If Not dr.Read Then
                            Throw New Core.Exception.DoesNotExistException(GetType(PurchaseReturn))

                        Else
                            With dr
                                LoadProperty(PurchaseReturn._IdProperty, .GetInteger("PurchaseReturnId"))
                                LoadProperty(PurchaseReturn._TransactionNumberProperty, .GetString("PurchaseReturnNumber"))
                                ' IsAutomatic comes from the current numbering setting, not from
                                ' the stored row.
                                If UseAutomaticNumbering() Then
                                    LoadProperty(PurchaseReturn._IsAutomaticProperty, True)
                                End If
                                LoadProperty(PurchaseReturn._OrderSupplierProperty, .GetInteger("OrderSupplierId"))
                                LoadProperty(PurchaseReturn._InvoiceSupplierProperty, .GetInteger("InvoiceSupplierId"))
                                LoadProperty(PurchaseReturn._ReferenceProperty, .GetString("Reference"))
                                LoadProperty(PurchaseReturn._DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                                LoadProperty(PurchaseReturn._TransactionDateProperty, .GetDateTime("TransactionDate"))
                                LoadProperty(PurchaseReturn._AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                                LoadProperty(PurchaseReturn._ProjectProperty, .GetInteger("ProjectId"))
                                LoadProperty(PurchaseReturn._LocationProperty, .GetInteger("LocationId"))
                                LoadProperty(PurchaseReturn._NotesProperty, .GetString("Notes"))
                                LoadProperty(PurchaseReturn._ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                                LoadProperty(PurchaseReturn._ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                                LoadProperty(PurchaseReturn._DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                                If .GetBoolean("TaxInclusive") Then
                                    LoadProperty(PurchaseReturn._PriceEntryModeProperty, Core.Enumerations.TransactionPriceMode.Inclusive)
                                Else
                                    LoadProperty(PurchaseReturn._PriceEntryModeProperty, Core.Enumerations.TransactionPriceMode.Exclusive)
                                End If
                                ' Posted rows are marked processed, which is the state
                                ' PreventDeleteOfProcessedLines checks for.
                                If .GetBoolean("IsPosted") Then MarkProcessed()

                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                ' Moves to the lines result set. The lines are built after the
                                ' header so that they get the return's CurrencyDetails.
                                .NextResult()
                                LoadProperty(PurchaseReturn._LinesProperty, Transaction.PurchaseReturnLineList.GetList(dr, Me.CurrencyDetails))

                            End With

                        End If

                    End Using

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' On a post, the purchase order is updated before the header is saved. After the save, the
        ''' return is logged, the id is taken from the output parameter, the child lines are saved,
        ''' and, when posting, order quantities are reduced and custom fields archived.
        ''' </summary>
        Protected Overrides Sub OnInsertUpdate(ByVal IsPosted As Boolean)

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                If IsAutomatic AndAlso IsNew Then
                    ' New automatic returns get the next number just before the first save.
                    LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetNext([GetType]))
                End If

                If IsPosted Then
                    Transaction.PurchaseOrder.UpdateOrder(Me)
                End If

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergePurchaseReturn]"

                    ' Sends the current Id and receives the stored id back, which is how a new
                    ' return gets its id.
                    Dim IdParameter As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@PurchaseReturnId", Me.Id)
                    IdParameter.Direction = ParameterDirection.InputOutput

                    ' Sends the current time and reads back whatever the procedure returns as the
                    ' modified time.
                    Dim lastModifiedParameter As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    lastModifiedParameter.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@PurchaseReturnNumber", TransactionNumber)
                    cmd.Parameters.AddWithValue("@OrderSupplierId", OrderSupplier)
                    cmd.Parameters.AddWithValue("@InvoiceSupplierId", InvoiceSupplier)
                    cmd.Parameters.AddWithValue("@Reference", Reference)
                    cmd.Parameters.AddWithValue("@DeliveryInstructions", DeliveryInstructions)
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
                    cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@IsPosted", IsPosted)
                    cmd.Parameters.AddWithValue("@TaxInclusive", Me.PriceEntryMode = Core.Enumerations.TransactionPriceMode.Inclusive)
                    cmd.Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    cmd.Parameters.AddWithValue("@LocationId", Location)
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    ' BaseTotal goes in as @Total and the foreign-currency Total goes in as
                    ' @ForeignTotal.
                    cmd.Parameters.AddWithValue("@Total", BaseTotal)
                    cmd.Parameters.AddWithValue("@ForeignTotal", Total)
                    cmd.Parameters.AddWithValue("@CurrencyId", CurrencyDetails.Id)
                    cmd.Parameters.AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
                    cmd.Parameters.AddWithValue("@ExchangeRate", ExchangeRate)
                    cmd.Parameters.AddWithValue("@AutoGenerated", AutoGeneratedTransaction)
                    cmd.Parameters.AddWithValue("@DiscountPercentage", DiscountPercentage)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)

                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    If IsPosted Then
                        ' Batch and sequence numbers are only sent when posting.
                        cmd.Parameters.AddWithValue("@BatchNo", BatchNo)
                        cmd.Parameters.AddWithValue("@SequenceNo", SequenceNo)
                    End If

                    cmd.ExecuteNonQuery()

                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    _LastModifiedDateTime = Convert.ToDateTime(lastModifiedParameter.Value)

                    If IsPosted Then
                        Admin.ApplicationLog.WriteEntry(Convert.ToInt32(IdParameter.Value), Me.GetType, ApplicationLogAction.Process)
                    Else
                        ' Me.IsNew is read here, and again in the next step, to tell an insert
                        ' from an update.
                        Admin.ApplicationLog.WriteEntry(Convert.ToInt32(IdParameter.Value), Me.GetType, If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                    End If

                    If Me.IsNew Then
                        ' New returns take their id from the output parameter, and the created
                        ' fields copy the just-set modified fields.
                        LoadProperty(PurchaseReturn._IdProperty, Convert.ToInt32(IdParameter.Value))
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                    ' Child lines are saved after the header id is loaded, and the posting flag is
                    ' passed down to them.
                    FieldManager.UpdateChildren(Me, IsPosted)

                    If IsPosted Then
                        If Not Me.AutoGeneratedTransaction Then
                            ' Reduce Quantity on Order Header
                            Transaction.PurchaseOrder.UpdateQuantities(Me)
                        End If

                        ' The archive name is the TransactionType enum name, for example
                        ' PurchaseReturn for the header and PurchaseReturnLine for each line.
                        Core.ExtendedProperties.ExtendedPropertyList.ArchiveCustomFields(Me, [Enum].GetName(GetType(Core.Enumerations.TransactionType), Me.TransactionType))
                        For Each line As PurchaseReturnLine In Lines
                            Core.ExtendedProperties.ExtendedPropertyList.ArchiveCustomFields(line, String.Format("{0}Line", [Enum].GetName(GetType(Core.Enumerations.TransactionType), Me.TransactionType)))
                        Next
                    End If
                End Using
            End Using
        End Sub


        ''' <summary>
        ''' Writes the delete log entry before running the delete procedure for the given id.
        ''' </summary>
        Protected Overrides Sub OnDelete(ByVal Id As Integer)

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Admin.ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Delete)

                Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cr].[deletePurchaseReturn]"

                    With command
                        .Parameters.AddWithValue("@PurchaseReturnId", Id)
                        .ExecuteNonQuery()
                    End With

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
