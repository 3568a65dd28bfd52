' Represents one purchase-invoice line of a service action, tying a supplier (Account), a product
' (Account2) and a unit of measure to the action and turning the line's base-currency totals into
' general ledger postings. Detail objects for the supplier, product and unit are looked up lazily
' and reloaded whenever their key changes. The registered rules both validate and cascade: a
' supplier change resets the exchange rate and tax code, a product change picks a default
' purchasable unit, and that unit drives the cost lookup, which drives the tax calculation. Most
' rules stop early once the parent is processed, and several act only in the Normal rule state so
' that fetch and update do not overwrite stored values.
Option Strict On
Option Explicit On

Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Service.Transaction

    ''' <summary>
    ''' Purchase Invoice Service Action Line Object.
    ''' </summary>
    <Serializable()> _
    Public Class PIServiceActionLine : Inherits ServiceActionLine
        Implements Inventory.Transaction.IProductDetail

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Cached supplier lookup for Account. Comparing the cached Id with Account on every read
        ''' means a changed supplier is reloaded on the next access, with no explicit invalidation.
        ''' </summary>
        Public ReadOnly Property SupplierDetails() As SupplierDetailInfo
            Get
                If Not FieldManager.FieldExists(_SupplierDetailsProperty) OrElse ReadProperty(_SupplierDetailsProperty).Id <> Account Then LoadProperty(_SupplierDetailsProperty, SupplierDetailInfo.GetObject(Account))
                Return GetProperty(_SupplierDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _SupplierDetailsProperty As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(GetType(PIServiceActionLine), New PropertyInfo(Of SupplierDetailInfo)("SupplierDetails"))

        ''' <summary>
        ''' Cached product lookup for Account2, reloaded whenever Account2 differs from the cached
        ''' Id; this is also the product exposed through IProductDetail.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                If Not FieldManager.FieldExists(_ProductDetailsProperty) OrElse ReadProperty(_ProductDetailsProperty).Id <> Account2 Then LoadProperty(_ProductDetailsProperty, Inventory.ProductDetailInfo.GetObject(Account2))
                Return GetProperty(_ProductDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductDetailsProperty As PropertyInfo(Of Inventory.ProductDetailInfo) = RegisterProperty(Of Inventory.ProductDetailInfo)(GetType(PIServiceActionLine), New PropertyInfo(Of Inventory.ProductDetailInfo)("ProductDetails"))

        ''' <summary>
        ''' Cached lookup for the selected unit of measure, refreshed whenever UnitOfMeasure
        ''' changes.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureDetails() As Inventory.UnitOfMeasureDetailInfo
            Get
                If Not FieldManager.FieldExists(_UnitOfMeasureDetailsProperty) OrElse ReadProperty(_UnitOfMeasureDetailsProperty).Id <> UnitOfMeasure Then
                    LoadProperty(_UnitOfMeasureDetailsProperty, Inventory.UnitOfMeasureDetailInfo.GetObject(UnitOfMeasure))
                End If
                Return GetProperty(_UnitOfMeasureDetailsProperty)
            End Get
        End Property
        Private Shared ReadOnly _UnitOfMeasureDetailsProperty As PropertyInfo(Of Inventory.UnitOfMeasureDetailInfo) = RegisterProperty(Of Inventory.UnitOfMeasureDetailInfo)(GetType(PIServiceActionLine), New PropertyInfo(Of Inventory.UnitOfMeasureDetailInfo)("UnitOfMeasureDetails"))

        ''' <summary>
        ''' The factor comes from the product's own unit list, so it follows both Account2 and
        ''' UnitOfMeasure. UpdateProductCost uses it to convert between the selected unit and the
        ''' product's pricing.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

#End Region

#Region "Account Methods"

        ''' <summary>
        ''' Adds three postings after the base postings. The creditors control is credited BaseCost
        ''' + BaseTax, and the tax control and purchases account are debited BaseTax and BaseCost.
        ''' For example, BaseCost 100 and BaseTax 15 give a credit of 115 against debits of 15 +
        ''' 100, so the entries balance. CurrencyId is passed as 0 on all three.
        ''' </summary>
        Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))

            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)

            Dim TransactionDate As Date = Me.RootParent.TransactionDate
            Dim TransactionType As TransactionType = Me.RootParent.TransactionType
            Dim CurrencyId As Integer = 0

            'CONTROL ACCOUNT POSTING - CREDIT
            AutoPostings.Add(GLPosting.NewObject(SupplierDetails.Group.CreditorsControl.Id, 0, BaseCost + BaseTax, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, CurrencyId))

            'CONTROL ACCOUNT POSTING - TAX - DEBIT
            AutoPostings.Add(GLPosting.NewObject(SupplierDetails.Group.TaxOnInvoiceControl.Id, BaseTax, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, CurrencyId))

            'PURCHASES ACCOUNT POSTING - DEBIT
            AutoPostings.Add(GLPosting.NewObject(Me.RootParent.ServiceItemDetails.ServiceGroup.PurchasesControl.Id, BaseCost, 0, "AUTOPOSTING", Me.RootParent.TransactionNumber, "", Me.RootParent.TransactionDate, TransactionType.ServiceAction, 0))
        End Sub

#End Region

#Region "Validation"

#Region "Business Properties - CanWriteProperty"

        ''' <summary>
        ''' Enforces the editing order: a product can be chosen only once a supplier is set, and a
        ''' unit only once a product is set. Every value field is locked once the parent is
        ''' processed.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            Select Case propertyName
                Case _Account2Property.Name
                    Return Not ParentProcessed AndAlso Me.Account <> 0

                Case _UnitOfMeasureProperty.Name
                    Return Not ParentProcessed AndAlso Me.Account2 <> 0

                Case _UnitCostProperty.Name, _CostProperty.Name
                    Return Not ParentProcessed

                Case _TaxCodeProperty.Name, _TaxProperty.Name, _ReferenceProperty.Name
                    Return Not (ParentProcessed)

                ' The transaction number is editable only when auto-numbering for PurchaseInvoice
                ' is off, whatever the processed state.
                Case _TransactionNumberProperty.Name
                    Return _
                        Not TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseInvoice))
            End Select


            ' Any property not handled above falls back to the base rules.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

        'Methods that are executed to check if the object's property states
        ' satsfy certain business logic and identify what needs to be performed

#Region " AddBusinessRules "

        ''' <summary>
        ''' Check rules use the default priority and run before the priority-5 rules, which change
        ''' other properties. The cascades form a chain: Account updates the exchange rate and tax
        ''' code, Account2 updates the unit, cost and tax code, a unit or location change updates
        ''' the cost, and every tax input recalculates the tax.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Validation business rules associated with this class

            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf IsValidSupplier, _AccountProperty)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf IsValidProduct, _Account2Property)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf IsValidUoM, _UnitOfMeasureProperty)

            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf ValueRequired, _TransactionNumberProperty)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf ReferenceRequired, _ReferenceProperty)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf PreventDuplicateTransactionNumber, _TransactionNumberProperty)

            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf UpdateSupplierRelatedProperties, _AccountProperty, 5)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf UpdateTaxCodeRelatedProperties, _AccountProperty, 5)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 5)

            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf UpdateProductCost, _Account2Property, 5)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf UpdateProductCost, _UnitOfMeasureProperty, 5)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf UpdateProductCost, _LocationProperty, 5)

            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf UpdateTaxCodeRelatedProperties, _Account2Property, 5)
            ' Tax code validation uses the shared common rule rather than a method of this class.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidTaxCode, _TaxCodeProperty)

            'When the Tax Code, Quantity, Cost, Unit Cost or Exchange Rate changes the Tax needs to be calculated
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf CalculateTax, _TaxCodeProperty, 5)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf CalculateTax, _QuantityProperty, 5)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf CalculateTax, _CostProperty, 5)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf CalculateTax, _UnitCostProperty, 5)
            ValidationRules.AddRule(Of PIServiceActionLine)(AddressOf CalculateTax, _ExchangeRateProperty, 5)

            ' Re-runs the Reference rules when the supplier changes, because whether a reference
            ' is required depends on the supplier.
            ValidationRules.AddDependentProperty(_AccountProperty, _ReferenceProperty)

        End Sub

#Region "Rule Methods"

        ''' <summary>
        ''' Fails only when the supplier exists, requires a reference, and the reference is empty or
        ''' whitespace; any other case passes.
        ''' </summary>
        Private Shared Function ReferenceRequired(ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean
            If (target.ParentProcessed) Then Return True

            If target.SupplierDetails.IsValid AndAlso target.SupplierDetails.ReferenceRequired AndAlso _
                String.IsNullOrWhiteSpace(target.Reference) Then
                e.Description = "Reference requires a value"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Skips the check while the number still holds the auto-number placeholder text set in
        ''' Child_Create. Otherwise it queries the purchase invoice table for the same number, so a
        ''' line clashes with existing purchase invoices rather than with other service lines.
        ''' </summary>
        Public Shared Function PreventDuplicateTransactionNumber(ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean
            If (target.ParentProcessed) Then Return True

            If (TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseInvoice)) AndAlso target.TransactionNumber.Equals(TransactionAutoNumber.GetDefaultText())) Then Return True

            ' The description is set before the query, but it is only reported when RecordExists
            ' returns true and the rule fails.
            e.Description = "A record with this value already exists"
            Return Not (ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WITH (NOLOCK) WHERE {1} = @TransactionNumber", "[cr].[PurchaseInvoice]", "PurchaseInvoiceNumber"), "@TransactionNumber", target.TransactionNumber))
        End Function

        ''' <summary>
        ''' Chooses the tax code from the supplier's tax status. A taxable supplier uses the
        ''' product's purchases tax code if it is non-zero, otherwise the supplier's own valid tax
        ''' code, otherwise the taxable default from the root parent. Import and non-taxable
        ''' suppliers use their defaults. Any other status leaves TaxCode unchanged. The rule acts
        ''' only in the Normal state and only while the parent is unprocessed.
        ''' </summary>
        Public Shared Function UpdateTaxCodeRelatedProperties( _
            ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.Normal OrElse target.ParentProcessed Then Return True

            Select Case target.SupplierDetails.TaxStatus

                Case SupplierTaxStatus.Taxable
                    Select Case target.ProductDetails.PurchasesTaxCodeId
                        Case Is <> 0
                            target.TaxCode = target.ProductDetails.PurchasesTaxCodeId
                        Case Else
                            target.TaxCode = If(target.SupplierDetails.TaxCode.IsValid, target.SupplierDetails.TaxCode.Id, target.RootParent.Defaults.CR.TaxableTaxCode)
                    End Select


                Case SupplierTaxStatus.Import
                    target.TaxCode = target.RootParent.Defaults.CR.ImportTaxCode

                Case SupplierTaxStatus.NonTaxable
                    target.TaxCode = target.RootParent.Defaults.CR.NonTaxableTaxCode

            End Select

            Return True
        End Function

        ''' <summary>
        ''' Keeps the exchange rate in line with the currency's sell rate. LoadProperty raises no
        ''' rule checks, so CheckRules is called explicitly afterwards to let CalculateTax and the
        ''' other exchange-rate rules run.
        ''' </summary>
        Public Shared Function UpdateSupplierRelatedProperties( _
            ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean

            ' On fetch, an unprocessed foreign-currency line whose rate is not fixed picks up the
            ' current sell rate if it has moved.
            If target.RuleState = ValidationRuleState.OnFetch AndAlso Not target.ParentProcessed AndAlso _
                Not target.CurrencyDetails.IsBaseCurrency AndAlso Not target.ExchangeRateIsFixed AndAlso _
                target.CurrencyDetails.SellRate <> target.ExchangeRate Then
                target.LoadProperty(Of Decimal)(_ExchangeRateProperty, target.CurrencyDetails.SellRate)
                target.CheckRules(_ExchangeRateProperty)
            End If

            If (target.RuleState = ValidationRuleState.Normal AndAlso target.RootParent IsNot Nothing) Then

                ' After a supplier edit, the rate is reset from the currency. It is fixed only
                ' when the currency is the base currency, and it falls back to 1 and unfixed when
                ' the currency is invalid.
                If target.FieldManager.IsFieldDirty(_AccountProperty) Then

                    If target.CurrencyDetails.IsValid Then
                        target.LoadProperty(Of Decimal)(_ExchangeRateProperty, target.CurrencyDetails.SellRate)
                        target.LoadProperty(Of Boolean)(_ExchangeRateIsFixedProperty, target.CurrencyDetails.IsBaseCurrency)
                    Else
                        target.LoadProperty(Of Decimal)(_ExchangeRateProperty, 1)
                        target.LoadProperty(Of Boolean)(_ExchangeRateIsFixedProperty, False)
                    End If

                    target.CheckRules(_ExchangeRateProperty)
                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Skips validation only when there is a parent and it is processed; otherwise the supplier
        ''' must exist and be active.
        ''' </summary>
        Private Shared Function IsValidSupplier(ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.Parent IsNot Nothing AndAlso target.ParentProcessed Then Return True

            'Check that the supplier is valid
            If Not target.SupplierDetails.IsValid Then
                e.Description = "The supplier must actually exist."
                Return False
            End If

            If Not target.SupplierDetails.Active Then
                e.Description = "The supplier must be active"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' After a product edit, copies the product description and picks a default unit. The first
        ''' purchasable base unit wins; failing that, the last purchasable unit in list order is
        ''' used, and with none the unit is 0. For example, with Bottle (base, can buy) and Carton
        ''' (can buy), Bottle is chosen; if Bottle cannot be bought, Carton is chosen.
        ''' </summary>
        Public Shared Function UpdateProductRelatedProperties( _
            ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.Normal Then
                If target.FieldManager.IsFieldDirty(_Account2Property) Then

                    target.Description = target.ProductDetails.Description

                    'Select UoM
                    'Select the lowest UoM, i.e. bottle as oppose to a carton
                    Dim defaultUOM = (From obj In target.ProductDetails.ProductUnitOfMeasures
                                      Where obj.CanBuy AndAlso obj.Base).FirstOrDefault
                    defaultUOM = If(defaultUOM IsNot Nothing, defaultUOM, (From obj In target.ProductDetails.ProductUnitOfMeasures
                                  Where obj.CanBuy).LastOrDefault)
                    ' The unit is loaded without raising rules, so CheckRules is called to run
                    ' IsValidUoM and UpdateProductCost for the new unit.
                    target.LoadProperty(_UnitOfMeasureProperty, If(defaultUOM Is Nothing, 0, defaultUOM.Id))
                    target.CheckRules(_UnitOfMeasureProperty)

                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Applies the shared product check first, then rejects products that track stock in or
        ''' out.
        ''' </summary>
        Private Shared Function IsValidProduct(ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.Parent IsNot Nothing AndAlso target.ParentProcessed Then Return True

            'First use the common product validation function...
            If Not Validation.CommonRules.ValidProduct(target, e) Then Return False

            'Then do any specific validations
            If (target.ProductDetails.AllowTrackingOnStockIn OrElse target.ProductDetails.AllowTrackingOnStockOut) Then
                e.Description = "Products that require tracking are not currently supported"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' With no product selected the unit is not checked. Otherwise the unit must exist, belong
        ''' to the product and be purchasable, checked in that order so the most specific message is
        ''' reported.
        ''' </summary>
        Private Shared Function IsValidUoM(ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.Parent IsNot Nothing AndAlso target.ParentProcessed Then Return True
            If target.Account2 = 0 Then Return True

            If Not target.UnitOfMeasureDetails.IsValid Then
                e.Description = "A valid unit of measure must be selected"
                Return False
            End If

            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"
                Return False
            End If

            If Not target.ProductDetails.ProductUnitOfMeasures.Any( _
                Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanBuy) Then
                e.Description = "A valid unit of measure that can be purchased by the product must be selected"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Looks up the purchase price for the supplier, the transaction date and the quantity
        ''' expressed in the product's units, then scales it back to the selected unit. For example,
        ''' Quantity 2 with a factor of 12 asks for 24, and an exclusive unit price of 1.50 gives a
        ''' UnitCost of 18.00. The cost is only set in the Normal state, with a parent present and a
        ''' product chosen.
        ''' </summary>
        Public Shared Function UpdateProductCost( _
            ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.Normal Then

                If target.Parent IsNot Nothing AndAlso target.Account2 <> 0 Then
                    Dim pi = target.ProductDetails.GetPurchasePrice(target.SupplierDetails, target.RootParent.TransactionDate, Math.Abs(target.Quantity * target.UnitOfMeasureFactor), _
                         target.UnitOfMeasure, target.UnitOfMeasureFactor, 4, target.ExchangeRate, target.TaxCode, False, target.Location)

                    ' UnitCost is assigned through the property rather than loaded, so its own
                    ' rules, including CalculateTax, follow.
                    target.UnitCost = pi.ExclusiveUnitPrice * target.UnitOfMeasureFactor
                End If


            End If

            Return True
        End Function

        ''' <summary>
        ''' Tax is recalculated twice, each time rounded to the decimals of its currency: first on
        ''' Quantity × UnitCost in the line currency, then on Quantity × BaseUnitCost in the base
        ''' currency. For example, 3 × 10.00 gives 30.00 exclusive before tax. The rule is skipped
        ''' on update and whenever Tax is not writable, which is the case once the parent is
        ''' processed.
        ''' </summary>
        Protected Shared Function CalculateTax(
            ByVal target As PIServiceActionLine, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnUpdate) OrElse Not target.CanWriteProperty(_TaxProperty.Name) Then Return True

            Dim Decimals As Integer = target.CurrencyDetails.Decimals

            target.vTaxResult = TaxEngine.CalculateExclusiveTax(target.Quantity * target.UnitCost, target.TaxCode, target.CurrencyDetails.Decimals)
            ' Tax is loaded rather than set so that writing it does not re-trigger rules.
            ' vTaxResult is left holding the base-currency result.
            target.LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)

            target.vTaxResult = TaxEngine.CalculateExclusiveTax(target.Quantity * target.BaseUnitCost, target.TaxCode, target.BaseCurrencyDetails.Decimals)
            target.LoadProperty(_BaseTaxProperty, target.vTaxResult.TotalTax)

            Return True
        End Function

#End Region

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from the DataPortal factory methods below.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        Protected Friend Shared Function NewObject() As PIServiceActionLine
            Return DataPortal.CreateChild(Of PIServiceActionLine)()
        End Function

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean) As PIServiceActionLine
            Return DataPortal.FetchChild(Of PIServiceActionLine)(edr, IsPosted)
        End Function

        ''' <summary>
        ''' A missing source yields a blank new line instead of a copy.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal source As IServiceActionLine) As PIServiceActionLine
            If (source Is Nothing) Then Return DataPortal.CreateChild(Of PIServiceActionLine)()
            Return DataPortal.CreateChild(Of PIServiceActionLine)(source)
        End Function

#End Region

#Region " Child Create Methods"

        ''' <summary>
        ''' Marks the line as a PI line before base initialisation. When auto-numbering is on, it
        ''' seeds the transaction number with the placeholder text that
        ''' PreventDuplicateTransactionNumber accepts.
        ''' </summary>
        Protected Overloads Sub Child_Create()

            LoadProperty(_LineTypeProperty, ServiceLineType.PI)

            ' Set Default value on transaction number for text box watermarker
            If TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseInvoice)) Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText())

            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Defaults are applied first, so the values the base copies from the source are applied
        ''' after them.
        ''' </summary>
        Protected Overloads Sub Child_Create(ByVal source As ServiceActionLine)
            Child_Create()

            MyBase.Child_Create(source)
        End Sub

#End Region

#Region " Child CRUD Methods"

        ''' <summary>
        ''' Insert and update share one persistence path, and both pass the posted flag on.
        ''' </summary>
        Public Overloads Sub Child_Insert(ByVal Parent As ServiceAction, ByVal IsPosted As Boolean)
            OnInsertUpdate(Parent, IsPosted)
        End Sub

        Public Overloads Sub Child_Update(ByVal Parent As ServiceAction, ByVal IsPosted As Boolean)
            OnInsertUpdate(Parent, IsPosted)
        End Sub

        ''' <summary>
        ''' Deletion passes only the parent; the posted flag is not used.
        ''' </summary>
        Public Overloads Sub Child_DeleteSelf(ByVal Parent As ServiceAction, ByVal IsPosted As Boolean)
            OnDeleteSelf(Parent)
        End Sub

#End Region

    End Class

End Namespace
