Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting.Transaction

    <Serializable()>
    Public NotInheritable Class CRJobCostLine

        Inherits JobCostLine

        Implements IProductDetail

#Region " Properties "

        ''' <summary>
        ''' Gets the details object for the selected Account.
        ''' </summary>
        Public ReadOnly Property SupplierDetails As SupplierDetailInfo
            Get
                ' The supplier details are read from the cache by the Account id.
                Return DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(Account)
            End Get
        End Property

        Public Overrides ReadOnly Property CurrencyDetails() As CurrencyDetailInfo
            Get
                ' The line's currency is taken from the supplier's group.
                Return SupplierDetails.Group.Currency
            End Get
        End Property

        ''' <summary>
        ''' Gets the details object for the second Account.
        ''' </summary>
        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' The product details are read from the cache by Account2, which is 0 when no
                ' product is selected.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                'Ensure that a factor value is always returned.
                'If the selected unit of measure cannot be found for any rason, assume that the unit of measure factor should simply be one.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        'If a product is selecgted, return materials as the only valid cost category selection
        'For any other account, return the base selection.
        Public Overrides ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of BaseCostCategory)
            Get

                ' A line with a product may only be costed as materials.
                If Account2 <> 0 Then
                    Return New List(Of BaseCostCategory) From {BaseCostCategory.Materials}
                Else
                    Return MyBase.AllowedBaseCostCategories
                End If

            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Nothing is posted to the general ledger from this line. Posting happens through the
        ''' purchase transaction created in DoProcess.
        ''' </summary>
        Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList,
                                                      ByVal Postings As List(Of IPostGLTransactionLine))

            'No Ledger Postings will occur as a result of a job cost line account

        End Sub

        ''' <summary>
        ''' Job ledger postings come from the purchase document created in DoProcess, so adding them
        ''' here too would count the cost twice.
        ''' </summary>
        Protected Friend Overrides Sub AddJobLedgerPostings(ByVal Postings As List(Of IPostJCTransactionLine))

            'No job ledger postings take place for CR lines (postings take place at the source document which is CR)

        End Sub

        ''' <summary>
        ''' Adds lines to the source CR transaction based on the completed job transaction.
        ''' </summary>
        Public Overrides Sub DoProcess()

            ' Base processing runs before the purchase transaction is built.
            MyBase.DoProcess()

            'Add a new CR source transaction for every CR line on the job transaction.
            'Pick PurchaseInvoice or PurchaseCredit depending on sign of Quantity.
            'We know we are auto-creating a transaction from jobs, so mark flag as true in NewObject call.
            'We are simply measuring cost and expense against the job, not trying to replicate full credit transactions, so don't allow auto-load of defaults.
            Dim CRTransaction As IPurchaseTransaction
            ' Only a positive quantity produces an invoice. A zero or negative quantity produces a
            ' purchase credit.
            If Me.Quantity > 0 Then
                CRTransaction = PurchaseInvoice.NewObject(RootParent, True, False)
            Else
                CRTransaction = PurchaseCredit.NewObject(RootParent, True, False)
            End If

            'The transaction is transaction price exclusive for the Job Costing system due to the fact that all costs are imported in EX costs in to the job portion of the system.
            'This allows for freight / miscelleneous charges in addition to the FX cost of the lines transactions.
            'It's expected that the exchange rate on the POS transaction will affect the final job costs.
            CRTransaction.PriceEntryMode = TransactionPriceMode.[Exclusive]

            CRTransaction.Supplier = Me.Account

            'Assign header values.
            CRTransaction.Reference = Me.Reference
            ' Both the transaction and delivery dates follow the job transaction date.
            CRTransaction.TransactionDate = Me.RootParent.TransactionDate
            CRTransaction.DeliveryDate = Me.RootParent.TransactionDate

            ' Automatic numbering is switched off so the source transaction keeps the line's own
            ' number, assigned on the next line.
            If CRTransaction.UseAutomaticNumbering Then
                CRTransaction.IsAutomatic = False
            End If

            ' This number was already drawn from the generator, or entered by the user, when the
            ' job transaction was saved.
            CRTransaction.TransactionNumber = Me.TransactionNumber

            ' The rate is copied only for foreign exchange lines. Otherwise the new transaction
            ' keeps the rate it was created with.
            If Me.UseForeignExchange Then
                CRTransaction.ExchangeRate = Me.ExchangeRate
                CRTransaction.ExchangeRateIsFixed = Me.ExchangeRateIsFixed
            End If

            'Set up a line type at the source which matches the original line.
            'Set the account to the job being worked with and the product to the source account (if present).
            Dim CRTransactionLine As IPurchaseTransactionLine = CRTransaction.TransactionLines.AddNew(PurchaseLineType.JC, True)

            'There will always be a job account prsent as this is how linkage is already set up through this.Parent(JobCost)(Job).

            CRTransactionLine.Account = Me.RootParent.Job
            ' A product is set only when present.
            If Me.Account2 <> 0 Then CRTransactionLine.Account2 = Me.Account2

            'Set other details on the lines to be created.
            CRTransactionLine.Description = Me.Description

            CRTransactionLine.Notes = Me.Notes
            CRTransactionLine.CostCategory = Me.CostCategory

            'Copy notes to src txn line
            CRTransactionLine.Notes = Me.Notes

            If Me.CostCentre <> 0 Then CRTransactionLine.CostCentre = Me.CostCentre
            If Me.Stage <> 0 Then CRTransactionLine.Stage = Me.Stage

            CRTransactionLine.TaxCode = Me.TaxCode
            If CRTransaction.TransactionType = TransactionType.PurchaseInvoice Then
                'Don't allow entry of deliveries and backorders, GRV will be raised in any case.
                CRTransactionLine.QuantityInvoice = Me.Quantity
                ' For an invoice, the delivered and ordered quantities equal the invoiced
                ' quantity, so no back order is left.
                CRTransactionLine.QuantityDeliver = Me.Quantity
                CRTransactionLine.QuantityOrder = Me.Quantity
            Else
                'Credit and return the full quantity, with no back order.
                CRTransactionLine.QuantityCredit = Math.Abs(Me.Quantity)
                CRTransactionLine.QuantityReturn = Math.Abs(Me.Quantity)
                CRTransactionLine.QuantityBackOrder = 0
            End If

            ' These four values link the purchase line back to this job transaction and line.
            CRTransactionLine.SourceDocumentId = Me.RootParent.TransactionId
            CRTransactionLine.SourceLineId = Me.Id
            CRTransactionLine.SourceDocumentType = Me.RootParent.TransactionType.ToString
            CRTransactionLine.SourceDocumentNumber = Me.RootParent.TransactionNumber

            'The transaction engine expects everything to be on EX prices
            CRTransactionLine.CostExclusive = Math.Abs(Me.Cost)
            CRTransactionLine.Charge = Math.Abs(Me.Charge)

            'Refresh the delivery dates from details if the transaction is an invoice.
            'Other transaction types negate this operation.
            If CRTransaction.TransactionType = TransactionType.PurchaseInvoice _
            Then
                ' The cast holds because the invoice type was checked above.
                CType(CRTransaction, PurchaseInvoice).UpdateAllDeliveryDates()
            End If

            'Post the transactions
            CRTransaction = CType(CRTransaction.Process, IPurchaseTransaction)

        End Sub

        ''' <summary>
        ''' Updates the line CR transaction number only if the transaction has been posted and the transaction number has not already been changed.
        ''' </summary>
        ''' <param name="IsPosted"></param>
        ''' <remarks></remarks>
        Private Sub UpdateTransactionNumber(ByVal IsPosted As Boolean)

            ' Only the placeholder text is replaced, so a number the user typed is kept. A zero
            ' quantity matches neither branch and keeps the placeholder.
            If IsPosted AndAlso TransactionNumber = TransactionAutoNumber.GetDefaultText Then
                If Me.Quantity > 0 AndAlso TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseInvoice)) Then
                    LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(GetType(PurchaseInvoice)))
                ElseIf Me.Quantity < 0 AndAlso TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseCredit)) Then
                    LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(GetType(PurchaseCredit)))
                End If
            End If

        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' A protected constructor forces creation through the factory methods.
        ''' </summary>
        Protected Sub New()
            'Prevent Direct Creation
        End Sub

#End Region

#Region " Factory Methods "

        Protected Friend Overloads Shared Function NewObject() As CRJobCostLine

            Return DataPortal.CreateChild(Of CRJobCostLine)()

        End Function

        Protected Friend Overloads Shared Function GetObject(source As IJobTransactionLine) As CRJobCostLine

            ' A null source gives a blank new line.
            If source Is Nothing Then
                Return NewObject()
            Else
                Return DataPortal.CreateChild(Of CRJobCostLine)(source)
            End If

        End Function

        Protected Friend Overloads Shared Function GetObject(edr As ExtendedSafeDataReader) As CRJobCostLine

            ' The CR line type is passed to the fetch so the shared fetch logic knows the line
            ' type.
            Return DataPortal.FetchChild(Of CRJobCostLine)(edr, JobLineType.CR)

        End Function


#End Region

#Region " Validation Rules "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' The first matching case decides the result.
            Select Case True

                'Always allow entry of the following properties.
                Case propertyName.Equals(_UnitChargeProperty.Name),
                         propertyName.Equals(_UnitCostProperty.Name),
                         propertyName.Equals(_TaxCodeProperty.Name),
                         propertyName.Equals(_ReferenceProperty.Name),
                         propertyName.Equals(_CostCategoryProperty.Name)

                    Return True

                ' A zero quantity follows the invoice numbering rule here. The number is editable
                ' only when the matching document type has no auto generator.
                Case propertyName.Equals(_TransactionNumberProperty.Name) AndAlso Me.Quantity >= 0
                    Return Not (TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseInvoice)))


                Case propertyName.Equals(_TransactionNumberProperty.Name) AndAlso Me.Quantity < 0
                    Return Not (TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseCredit)))

                    'Allow entry of unit of measure when quantity entry can take place for a given product.
                Case propertyName.Equals(_UnitOfMeasureProperty.Name)

                    ' A unit of measure only applies once a product is selected.
                    Return (Me.Account2 <> 0)

                    'Allow entry of products that are not validated by anything in a base class.
                Case propertyName.Equals(_Account2Property.Name)

                    ' The product is always editable.
                    Return True

                Case Else

                    Return MyBase.CanWriteProperty(propertyName)

            End Select

        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            '---- Supervisory rules

            'Basic auto-complete and on-property event rules
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf ValueRequired, _AccountProperty, 0)
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf ValueRequired, _TransactionNumberProperty, 0)
            ' This runs at priority 1, after ValueRequired at priority 0, so the database lookup
            ' is skipped when the number is empty and an earlier rule has failed.
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf PreventDuplicateTransactionNumber, _TransactionNumberProperty, 1)
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf WarnOnDuplicateReference, _ReferenceProperty, 0)

            'Add in any rule that are needed to ensure that all related supplier details are updated.
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf UpdateSupplierRelatedProperties, _AccountProperty, 0)

            'Set up for fininalsise calls and pre-save calls
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf ReferenceRequired, _ReferenceProperty)

            'Also validate product cost as soon as cost category is changed.
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf CostCategoryChanged, _Account2Property, 3)

            'Only check for validity of product once account has lost focus.
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf ValidateProduct, _Account2Property, 0)

            'Only check stop purchase orders if a new stock quantity will be supplied.
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf CheckStopPurchaseOrder, _QuantityProperty, 5)

            '---- Product related rules (for splitting rules out only)

            'Add in any rule that are needed to ensure that all related product details are updated.
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)

            'Look up and set up the expected product cost.
            'The price should only need to be looked up if either the account changes,
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf UpdateProductCost, _Account2Property, 2)
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf UpdateProductCost, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf UpdateProductCost, _QuantityProperty, 3)
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf UpdateProductCost, _LocationProperty, 3)

            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf ValidateUnitOfMeasure, _UnitOfMeasureProperty, 1)

            ' Priority -1 puts the numbering rule ahead of the other quantity rules, so the number
            ' matches the new sign before the cost is repriced.
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf SetAutomaticNumberingText, _QuantityProperty, -1)

            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf CommonRules.ValidSupplier, _AccountProperty, 1)
            ValidationRules.AddRule(Of CRJobCostLine)(AddressOf MinimumOrderValidate, _CostProperty, 1)

            'Set up denormalised or dependent property calls
            ValidationRules.AddDependentProperty(_UnitCostProperty, _CostProperty)
            ' The reference rule depends on the supplier, so a change of account rechecks the
            ' reference.
            ValidationRules.AddDependentProperty(_AccountProperty, _ReferenceProperty)

            'Add in denormalised or dependent propeerty calls (keep product related rules under control of the product trigger.
            ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
            ' A product change reruns the quantity, location, unit of measure and cost category
            ' rules, including the repricing ones.
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _CostCategoryProperty)


            ' A location or unit change reprices through the quantity rules.
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityProperty)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityProperty)

        End Sub

        '---- Validation Rules
        Private Shared Function ReferenceRequired(target As CRJobCostLine, _
                                                e As RuleArgs) As Boolean

            ' Processed or detached lines are not rechecked.
            If target.RootParent Is Nothing OrElse target.RootParent.IsProcessed Then
                Return True
            End If

            If target.SupplierDetails.IsValid _
            AndAlso target.SupplierDetails.ReferenceRequired _
            AndAlso String.IsNullOrWhiteSpace(target.Reference) Then
                e.Description = "Reference requires a value"
                Return False
            End If

            Return True

        End Function
        Private Shared Function SetAutomaticNumberingText(target As CRJobCostLine, _
                                                        e As RuleArgs) As Boolean

            If target.RootParent Is Nothing OrElse target.RootParent.IsProcessed Then
                Return True
            End If

            ' BypassPropertyChecks lets this rule write TransactionNumber even when
            ' CanWriteProperty would refuse it because an auto generator is on. A zero quantity
            ' leaves the number untouched.
            Using target.BypassPropertyChecks

                If target.Quantity > 0 Then
                    If TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseInvoice)) Then
                        target.TransactionNumber = TransactionAutoNumber.GetDefaultText
                    Else
                        ' With no generator, a leftover placeholder is cleared so ValueRequired
                        ' forces the user to enter a real number.
                        If target.TransactionNumber = TransactionAutoNumber.GetDefaultText Then target.TransactionNumber = String.Empty
                    End If
                ElseIf target.Quantity < 0 Then
                    If TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseCredit)) Then
                        target.TransactionNumber = TransactionAutoNumber.GetDefaultText
                    Else
                        If target.TransactionNumber = TransactionAutoNumber.GetDefaultText Then target.TransactionNumber = String.Empty
                    End If
                End If

            End Using


            ' Writes made under BypassPropertyChecks do not run the property's rules, so the
            ' number's required and duplicate rules are rechecked here.
            target.CheckRules(_TransactionNumberProperty)

            Return True

        End Function

        Public Shared Function PreventDuplicateTransactionNumber(target As CRJobCostLine, _
                                                                 e As RuleArgs) As Boolean

            If target.ParentProcessed Then
                Return True
            End If

            If target.Quantity >= 0 Then
                'Do not check for the transaction number if it is set to automatic (has not been updated).
                If TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseInvoice)) AndAlso target.TransactionNumber.Equals(TransactionAutoNumber.GetDefaultText) Then
                    Return True
                End If

                'Get the db to check for the transaction number in db.
                e.Description = "A record with this value already exists"
                ' Only the constant table and column names are formatted into the SQL. The number
                ' itself is passed as a parameter.
                Return Not ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WITH (NOLOCK) WHERE {1} = @TransactionNumber", "[cr].[PurchaseInvoice]", "PurchaseInvoiceNumber"), _
                                                        "@TransactionNumber", target.TransactionNumber)
            Else
                'Do not check for the transaction number if it is set to automatic (has not been updated).
                If TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseCredit)) AndAlso target.TransactionNumber.Equals(TransactionAutoNumber.GetDefaultText) Then
                    Return True
                End If

                'Get the db to check for the transaction number in db.
                e.Description = "A record with this value already exists"
                Return Not ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WITH (NOLOCK) WHERE {1} = @TransactionNumber", "[cr].[PurchaseCredit]", "PurchaseCreditNumber"), _
                                                      "@TransactionNumber", target.TransactionNumber)
            End If

        End Function


        Public Shared Function UpdateSupplierRelatedProperties(target As CRJobCostLine, e As RuleArgs) As Boolean

            'Update the exchange rate on fetch if the currency is a non fixed currency as it may elave changed since last update.
            If target.RuleState = ValidationRuleState.OnFetch _
            AndAlso Not target.ParentProcessed _
            AndAlso Not target.CurrencyDetails.IsBaseCurrency _
            AndAlso Not target.ExchangeRateIsFixed _
            AndAlso target.CurrencyDetails.SellRate <> target.ExchangeRate _
            Then

                target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.SellRate)
                target.CheckRules(_ExchangeRateProperty)

            End If

            ' The defaults below come from RootParent, so they are skipped when the line is
            ' detached or while rules run in a non-normal state.
            If target.RuleState <> ValidationRuleState.Normal _
            OrElse target.RootParent Is Nothing Then
                Return True
            End If

            'Only do the following for new lines which have not been saved to the database.
            If target.FieldManager.IsFieldDirty(_AccountProperty) Then

                ' Supplier tax statuses other than these three leave the tax code as it is.
                Select Case target.SupplierDetails.TaxStatus

                    Case SupplierTaxStatus.Taxable
                        If target.SupplierDetails.TaxCode.IsValid Then
                            target.TaxCode = target.SupplierDetails.TaxCode.Id
                        Else
                            target.TaxCode = target.RootParent.Defaults.CR.TaxableTaxCode
                        End If
                    Case SupplierTaxStatus.Import
                        target.TaxCode = target.RootParent.Defaults.CR.ImportTaxCode
                    Case SupplierTaxStatus.NonTaxable
                        target.TaxCode = target.RootParent.Defaults.CR.NonTaxableTaxCode
                End Select

                'Update the exchange rate.
                If target.CurrencyDetails.IsValid Then
                    'Set the exchange rate to the selling rate for the supplier.
                    target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.SellRate)

                    ' A base currency rate is always fixed; a foreign one is not.
                    target.LoadProperty(_ExchangeRateIsFixedProperty, target.CurrencyDetails.IsBaseCurrency)
                Else
                    'If a currency is invalid, set the exchange rate to one.
                    target.LoadProperty(_ExchangeRateProperty, 1D)
                    target.LoadProperty(_ExchangeRateIsFixedProperty, False)
                End If

                target.CheckRules(_ExchangeRateProperty)

            End If

            Return True

        End Function


        Public Shared Function UpdateProductRelatedProperties(target As CRJobCostLine, e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.Normal Then
                Return True
            End If

            'Only do the following for new lines which have not been saved to the database.
            If target.FieldManager.IsFieldDirty(_Account2Property) Then

                'Set the job description.

                target.Description = target.ProductDetails.Description

                'The product might have multiple applicable units of measure.
                'Select the one which is the default buy unit of measure, or failing that, simply totake the smallest applicable unit of measure which can be used to buy the product with.
                Dim [Default] As ProductUnitOfMeasureDetailInfo = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) obj.CanBuy AndAlso obj.Base)
                ' Falls back to the last buyable unit when there is no buyable base unit.
                Dim UOM As ProductUnitOfMeasureDetailInfo = If([Default] IsNot Nothing, [Default], target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanBuy))

                'Set the default unit of measure.
                'If for some reason an account the allows for product entry has an unusual state, default the unit of measure to zero.
                target.LoadProperty(_UnitOfMeasureProperty, If(UOM Is Nothing, 0, UOM.Id))
                target.CheckRules(_UnitOfMeasureProperty)

                'The account has changed, default the cost code to 'Materials' on entry.
                target.SetDefaultCostCategory()

            End If

            Return True

        End Function

        Private Shared Function ValidateProduct(target As CRJobCostLine, e As RuleArgs) As Boolean

            ' With no product selected there is nothing to validate.
            If target.ProductDetails.Id = 0 Then
                Return True

            ElseIf Not CommonRules.ValidPurchaseProduct(target, e) _
            OrElse Not CommonRules.ValidJobProduct(target, e) Then

                Return False

            ElseIf target.ProductDetails.AllowTrackingOnStockIn _
            OrElse target.ProductDetails.AllowTrackingOnStockOut Then

                e.Description = "Products that require tracking are not currently supported"
                Return False

            End If

            Return True

        End Function

        Protected Shared Function CheckStopPurchaseOrder(target As CRJobCostLine, e As RuleArgs) As Boolean
            'Only check stop ordering if a new stock quantity will be supplied.
            'This line change will add stock and must therefore be checked.
            If target.Quantity > 0 AndAlso target?.ProductDetails.StopPurchaseOrders Then
                e.Description = "This product does not allow new purchase orders"
                Return False
            End If
            Return True
        End Function

        Private Shared Function ValidateUnitOfMeasure(target As CRJobCostLine, e As RuleArgs) As Boolean

            'Do not bother checking for a valid unit of measure in a job line is not able to auto-complete a product in the first place.
            If target.Account2 = 0 Then
                Return True

            Else

                Dim IsValid As Boolean = CommonRules.ValidUnitOfMeasure(target, e)

                'Validate against purchase entry rules for the selected product .
                If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanBuy) Then
                    e.Description = "A valid unit of measure that can be purchased by the product must be selected"
                    IsValid = False

                End If

                Return IsValid

            End If

        End Function

        Public Shared Function UpdateProductCost(target As CRJobCostLine, e As RuleArgs) As Boolean
            ' Cost is only looked up during normal editing, so fetched costs are not overwritten.
            If target.RuleState <> ValidationRuleState.Normal Then
                Return True
            End If

            'Only calculate cost if the product has been specified for the line.
            If target.Parent IsNot Nothing AndAlso target.Account2 <> 0 Then

                ' Quantity is converted to base units before pricing. For example, 3 units of a
                ' measure with factor 12 price as 36. The parent must be a JobCostLineList, or the
                ' cast throws.
                Dim Price As PricingEngine.PriceInfo = target.ProductDetails.GetPurchasePrice(target.SupplierDetails, CType(target.Parent, JobCostLineList).RootParent.TransactionDate, Math.Abs(target.Quantity * target.UnitOfMeasureFactor), target.UnitOfMeasure, target.UnitOfMeasureFactor, 4, target.ExchangeRate, target.TaxCode, False, target.Location)
                'Assume that the price here is always EX so as to allow for consistency with the line
                target.UnitCost = Price.ExclusiveUnitPrice * target.UnitOfMeasureFactor
            End If

            Return True
        End Function

        Private Shared Function MinimumOrderValidate(target As CRJobCostLine, e As RuleArgs) As Boolean

            ' This is the shortfall against the supplier minimum. For example, a minimum of 500
            ' and a cost of 350 leave 150 outstanding. A negative cost (a credit) is never
            ' checked.
            Dim _MinValue As Decimal = target.SupplierDetails.MinimumOrder - target.Cost

            If _MinValue > 0 AndAlso target.Cost >= 0 Then
                e.Description = $"The transaction requires another {_MinValue} to meet the expected amount of {target.SupplierDetails.MinimumOrder}."
                ' The shortfall is only a warning for users allowed to process below the minimum
                ' order, otherwise it is an error that blocks saving.
                If PurchaseTransactionExtendedSecurity.CanProcessBelowMinimumOrder Then
                    e.Severity = RuleSeverity.Warning
                Else
                    e.Severity = RuleSeverity.Error
                End If
                Return False
            End If

            Return True

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Create()

            ' New lines start with the invoice placeholder. The quantity rule switches it for
            ' credits.
            LoadProperty(_AccountTypeProperty, JobLineType.CR)

            If TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseInvoice)) Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
            End If

            MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(source As IJobTransactionLine)

            ' The line's own defaults are set before the base copies values from the source, so
            ' copied values override them.
            Child_Create()

            MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As JobLineType)
            OnFetch(edr, AccountType)
        End Sub

        ''' <summary>
        ''' The number is drawn only when saving a posted transaction, so the auto-number sequence
        ''' is not consumed by drafts.
        ''' </summary>
        Private Sub Child_Insert(parent As JobCost, IsPosted As Boolean)
            'Update the transaction only if it has already been posted and the user has not already updated the number.
            UpdateTransactionNumber(IsPosted)
            OnInsertUpdate(parent, IsPosted)
        End Sub
        Private Sub Child_Update(parent As JobCost, IsPosted As Boolean)
            'Update the transaction only if it has already been posted and the user has not already updated the number.
            UpdateTransactionNumber(IsPosted)
            OnInsertUpdate(parent, IsPosted)
        End Sub
        ''' <summary>
        ''' Deletion never draws a transaction number.
        ''' </summary>
        Private Sub Child_DeleteSelf(parent As JobCost, IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
