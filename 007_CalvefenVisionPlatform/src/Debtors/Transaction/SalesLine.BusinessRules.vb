' Registers the validation and calculation rules for a sales transaction line and holds the shared
' rule methods they call. Each registered property first gets guard rules at negative priorities,
' which run before the ordinary rules. These guards set StopProcessing to skip the rest of a
' property's rules when there is no root parent, when a new line has no account yet, or when a
' processed document is being re-saved without relevant edits. The rules then recalculate tax and
' unit charges, check quantities, dates and accounts, and may swap in a replacement product or
' default the tax code.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Debtors.Customer
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction
	Partial Public MustInherit Class SalesLine(Of T As SalesLine(Of T))
		Inherits CalvefenGeneralBusinessBase(Of T)

        ''' <summary>
        ''' Rule priority sets the order, and lower numbers run first, so the guards at -5 and -4
        ''' can halt a property's remaining rules before the calculations at -1 and 0 or the account
        ''' checks at 1 to 15 run.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Every registered property gets both guards, so no rule runs on a line without a root
            ' parent or on a new line whose Account is still 0.
            For Each p In FieldManager.GetRegisteredProperties()
                ValidationRules.AddRule(Of T)(AddressOf PreventValidationRulesWhenProcessed, p, -5)
                ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWithoutParentOrAccount, p, -4)
            Next

            ' These lookup properties also get the dirty guard, so untouched lookups on a
            ' processed document are not revalidated against records that may have changed since.
            ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _AccountProperty, -4)
            ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _Account2Property, -4)
            ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _UnitOfMeasureProperty, -4)
            ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _LocationProperty, -4)
            ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _AnalysisCodeProperty, -4)
            ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _ProjectProperty, -4)
            ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _SalesRepresentativeProperty, -4)
            ValidationRules.AddRule(Of T)(AddressOf IgnoreRulesWhenNotDirty, _TaxCodeProperty, -4)

            ' Tax is recalculated from either charge total, and the unit charges are rederived at
            ' -1 from the unit or total charges, so a change to any one of them brings the others
            ' into line.
            ValidationRules.AddRule(Of T)(AddressOf CalculateTax, _ChargeInclusiveProperty)
            ValidationRules.AddRule(Of T)(AddressOf CalculateTax, _ChargeExclusiveProperty)
            ValidationRules.AddRule(Of T)(AddressOf CalculateUnitCharge, _UnitChargeExclusiveProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf CalculateUnitCharge, _UnitChargeInclusiveProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf CalculateUnitCharge, _ChargeExclusiveProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf CalculateUnitCharge, _ChargeInclusiveProperty, -1)

            ' The tax code is checked at -1, before CalculateTax runs at the default priority, so
            ' tax is worked out after the code has been validated.
            ValidationRules.AddRule(Of T)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidTaxCode, _TaxCodeProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf CalculateTax, _TaxCodeProperty)
            ValidationRules.AddRule(Of T)(AddressOf CalculateTax, _DiscountPercentageProperty)

            ValidationRules.AddRule(Of T)(AddressOf ProjectRequired, _ProjectProperty)
            ValidationRules.AddRule(Of T)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
            ValidationRules.AddRule(Of T)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)

            ValidationRules.AddRule(Of T)(AddressOf UpdatePricingMethod, _UnitChargeExclusiveProperty)
            ValidationRules.AddRule(Of T)(AddressOf UpdatePricingMethod, _UnitChargeInclusiveProperty)
            ValidationRules.AddRule(Of T)(AddressOf HasLicenseValidated, _AccountTypeProperty)

            ' Account rules are spread over priorities 1 to 15: the outstanding-order warning,
            ' unit cost, replacement product and payment type check run in that order.
            ValidationRules.AddRule(Of T)(AddressOf WarnOnOutstandingOrderLines, _AccountProperty, 1)
            ValidationRules.AddRule(Of T)(AddressOf CheckPaymentTypeExists, _AccountProperty, 15)

            ValidationRules.AddRule(Of T)(AddressOf ValidateNegativeQuantity, _QuantityOrderProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf ValidateNegativeQuantity, _QuantityDeliverProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf ValidateNegativeQuantity, _QuantityInvoiceProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf ValidateNegativeQuantity, _QuantityReturnProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf ValidateNegativeQuantity, _QuantityCreditProperty, -1)
            ValidationRules.AddRule(Of T)(AddressOf ValidateNegativeQuantity, _QuantityBackOrderProperty, -1)

            ValidationRules.AddRule(Of T)(AddressOf UpdateUnitCost, _AccountProperty, 3)
            ValidationRules.AddRule(Of T)(AddressOf UpdateUnitCost, _AssemblyProperty, 3)
            ValidationRules.AddRule(Of T)(AddressOf BaseUnitCostMustBePositive, _BaseUnitCostProperty)
            ' With these dependencies, checking Total, Account or Account2 also reruns the
            ' AccountType rules, including the zero-value warning and the license check.
            ValidationRules.AddRule(Of T)(AddressOf ZeroValueLineWarning, "AccountType", 0)
            ValidationRules.AddDependentProperty("Total", "AccountType")
            ValidationRules.AddDependentProperty("Account", "AccountType")
            ValidationRules.AddDependentProperty("Account2", "AccountType")

            ValidationRules.AddRule(Of T)(AddressOf VariationAssemblyWarning, _AssemblyProperty, 1)
            ValidationRules.AddRule(Of T)(AddressOf ValidAssembly, _AssemblyProperty, 0)

            ' The delivery date is recalculated at 5 when location, order quantity or unit of
            ' measure change, and is validated at 10, so the check sees the new date.
            ValidationRules.AddRule(Of T)(AddressOf DeliveryDateValid, _DeliveryDateProperty, 10)
            ValidationRules.AddRule(Of T)(AddressOf SetDeliveryDate, _LocationProperty, 5)

            ValidationRules.AddRule(Of T)(AddressOf SetDeliveryDate, _QuantityOrderProperty, 5)
            ValidationRules.AddRule(Of T)(AddressOf SetDeliveryDate, _UnitOfMeasureProperty, 5)

            ' The sell price check is registered by name on Total, and the dependency reruns it
            ' whenever BaseUnitCost is checked.
            ValidationRules.AddRule(Of T)(AddressOf ValidSellPrice, "Total", 0)
            ValidationRules.AddDependentProperty("BaseUnitCost", "Total")

            ValidationRules.AddRule(Of T)(AddressOf CheckForReplacementProduct, _AccountProperty, 4)
            ValidationRules.AddRule(Of T)(AddressOf CheckForReplacementProduct, _Account2Property, 4)
            ValidationRules.AddRule(Of T)(AddressOf UpdateUnitCost, "AlwaysRunOnFetchOrUpdateRule")


        End Sub
#Region " Validation Rules "

        ''' <summary>
        ''' Stops the remaining rules only when all of these hold: the line is not new, the root
        ''' parent is processed and allows writes after processing, the base order quantity has not
        ''' grown past the ordered quantity, and neither account nor the checked property is dirty.
        ''' For example, with 10 ordered and BaseQuantityOrder at 8, nothing dirty means the rules
        ''' are skipped, but raising the order to 12 makes them run. A missing root parent yields
        ''' Nothing, which leaves processing running.
        ''' </summary>
        Private Shared Function IgnoreRulesWhenNotDirty(target As T, e As RuleArgs) As Boolean
            If (Not target.IsNew AndAlso CType(target.RootParent, IProcessable)?.IsProcessed) AndAlso target.RootParent?.AllowWriteAfterProcess AndAlso Math.Abs(target.BaseQuantityOrder) <= Math.Abs(target.QuantityOrdered) _
             AndAlso (Not target.FieldManager.IsFieldDirty(_AccountProperty) AndAlso Not target.FieldManager.IsFieldDirty(_Account2Property) AndAlso Not target.FieldManager.IsFieldDirty(target.FieldManager.GetRegisteredProperties.First(Function(p) p.Name = e.PropertyName))) Then
                e.StopProcessing = True
            End If
            Return True
        End Function

        ''' <summary>
        ''' Always returns True, so it never breaks a rule; it only decides whether the property's
        ''' later rules run.
        ''' </summary>
        Private Shared Function IgnoreRulesWithoutParentOrAccount(target As T, e As RuleArgs) As Boolean
            e.StopProcessing = target.RootParent Is Nothing OrElse (target.Account = 0 AndAlso target.IsNew)
            Return True
        End Function

        ''' <summary>
        ''' Takes the interface type so lines of any sales type can use it; it fails only when
        ''' Account2 is 0.
        ''' </summary>
        Protected Shared Function Account2Required(target As ISalesTransactionLine, e As RuleArgs) As Boolean
            e.Description = "A value is required"
            Return target.Account2 <> 0
        End Function

        ''' <summary>
        ''' Skips lines without product details, negative orders and non-allocatable products.
        ''' Manual documents then get three ordered checks. For example, with 10 ordered, 4
        ''' delivered and 1 returned, up to 7 may be allocated, so 8 fails. Next, allocation may not
        ''' drop below a nonzero picking quantity unless the line has an assembly. Last, when
        ''' negative stock is not allowed, stock on hand adjusted by the line's two allocation
        ''' figures may not go below zero.
        ''' </summary>
        Protected Shared Function ValidateQuantityAllocate(target As T, e As RuleArgs) As Boolean

            Dim detailInfo = TryCast(target, IProductDetail)?.ProductDetails
            If detailInfo Is Nothing OrElse target.QuantityOrder < 0 OrElse detailInfo.IsAllocatable = False Then Return True

            ' If the root parent is missing, this compares Nothing and the If treats it as false,
            ' so the quantity checks are skipped.
            If target.RootParent?.AutoGeneratedTransaction = False Then
                If target.QuantityAllocate > (target.QuantityOrder - target.QuantityDelivered + target.QuantityReturned) Then
                    e.Description = "The allocate quantity cannot exceed the sum of ordered less delivered add returned."
                    Return False
                ElseIf target.QuantityAllocate < target.QuantityPicking AndAlso target.QuantityPicking <> 0 AndAlso target.Assembly = 0 Then
                    e.Description = "The allocate quantity cannot be less than the quantity being picked."
                    Return False
                ElseIf detailInfo.AllowNegativeStock = False AndAlso ((detailInfo.GetStockOnHand(target.Location) + (target.GetStockAllocatedForLocation(target.AccountType) - target.GetStockAllocateForLocation(target.AccountType))) < 0) Then
                    e.Description = "The allocate quantity cannot exceed quantity on hand."
                    Return False
                End If
            End If

            If target.QuantityAllocate = 0 Then
                target.LoadProperty(_ReserveDateProperty, CType(Nothing, Date?))
            End If

            Return True
        End Function

        ''' <summary>
        ''' A reserve date is checked only when one is set, and the error text comes from the
        ''' attribute.
        ''' </summary>
        Protected Shared Function ReserveDateValid(target As T, e As RuleArgs) As Boolean
            Dim min = New MinDateAttribute
            Dim fieldValue As Object = target.ReserveDate
            If target.ReserveDate.HasValue AndAlso min.IsValid(fieldValue) = False Then
                e.Description = min.ErrorMessage
                Return False
            End If
            Return True
        End Function

        Protected Shared Function UpdateQuantityAllocate(target As T, e As RuleArgs) As Boolean
            ' Runs only in the Normal rule state, so it does not adjust quantities during other
            ' phases such as loading.
            If target.RuleState <> ValidationRuleState.Normal Then Return True

            Dim detailInfo = TryCast(target, IProductDetail)?.ProductDetails
            If detailInfo Is Nothing OrElse detailInfo.IsAllocatable = False Then Return True

            ' Caps the allocation's magnitude at the order, keeping the order's sign: 5 ordered
            ' with 8 allocated becomes 5, and -3 ordered with -4 allocated becomes -3.
            If Math.Abs(target.QuantityOrder) < Math.Abs(target.QuantityAllocate) Then
                target.QuantityAllocate = target.QuantityOrder
            End If

            If target.QuantityAllocate = 0 Then
                target.LoadProperty(_ReserveDateProperty, CType(Nothing, Date?))
            End If

            Return True
        End Function

        Protected Shared Function ValidateQuantity(target As T, e As RuleArgs) As Boolean
            ' Reads whichever quantity property triggered the rule by name, so one method can
            ' serve several quantity properties.
            Dim quantity As Decimal = DirectCast(CallByName(target, e.PropertyName, CallType.Get, Nothing), Decimal)

            If quantity > 1 Then
                e.Description = "Quantity cannot be greater than 1"
                Return False
            ElseIf target.SourceDocumentType = GetType(SalesInvoice).Name Then
                e.Description = "Quantity must be the same as the original invoice"
                If e.PropertyName.Equals(_QuantityReturnProperty.Name) AndAlso quantity <> target.QuantityDelivered Then
                    Return False
                ElseIf e.PropertyName.Equals(_QuantityCreditProperty.Name) AndAlso quantity <> target.QuantityInvoiced Then
                    Return False
                End If
            End If

            Return True
        End Function

        Protected Shared Function CheckForReplacementProduct(target As T, e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.Normal AndAlso target.RootParent Is Nothing = False Then

                ' Replacement is not considered without a location, for lines copied from a source
                ' line, or on credits and returns.
                If target.Location = 0 OrElse target.SourceLineId > 0 OrElse target.RootParent.TransactionType = TransactionType.SalesCredit OrElse target.RootParent.TransactionType = TransactionType.SalesReturn Then Return True
                Dim detailInfo = TryCast(target, IProductDetail)?.ProductDetails
                If detailInfo Is Nothing OrElse detailInfo.ReplacementProduct = 0 Then Return True

                ' All figures are in base units, each rounded to four places. For example, 10 on
                ' hand, 6 used elsewhere, 3 ordered at factor 2 (6) and 1 allocated at factor 2
                ' (2) give 10 - 6 - 6 + 2 = 0, which passes. Ordering 4 instead gives -2, and a
                ' replacement is then looked for.
                Dim qtyAvailable = detailInfo.GetStockOnHand(target.Location) - target.GetStockUsedForLocation(target.Location, Integer.MaxValue) - Math.Round(target.Quantity * target.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero) + Math.Round(target.QuantityAllocated * target.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
                If qtyAvailable >= 0 Then Return True

                Dim replacementInfo = detailInfo.GetReplacementProductDetailInfo(detailInfo, target, target.RootParent)
                If replacementInfo Is Nothing Then Return True

                ' When no prompt is configured, the swap is made here: SP lines change Account2,
                ' other lines change Account. The rule then returns False with Information
                ' severity, so the note appears without being an error. When a prompt is
                ' configured, this rule leaves the line unchanged.
                If detailInfo.ReplacementProductPrompt = False Then
                    If target.AccountType = SalesLineType.SP Then
                        target.Account2 = replacementInfo.Id
                    Else
                        target.Account = replacementInfo.Id
                    End If
                    e.Description = $"Replacement product {replacementInfo.Code} is used on this line."
                    e.Severity = RuleSeverity.Information
                    Return False
                End If

            End If
            Return True
        End Function

        Private Shared Function CheckPaymentTypeExists(target As T, e As RuleArgs) As Boolean
            ' Deposit lines need a deposit payment type, and gift card products need a gift card
            ' payment type. With no root parent the comparisons yield Nothing, and the line
            ' passes.
            If target.AccountType = SalesLineType.DP AndAlso target.RootParent?.Defaults.DR.DepositPaymentExists = False Then
                e.Description = "Debtors defaults does not contain an active payment type for deposits"
                Return False
            Else
                Dim pDetail = TryCast(target, IProductDetail)?.ProductDetails
                If pDetail?.IsGiftCard = True AndAlso target.RootParent?.Defaults.DR.GiftCardPaymentExists = False Then
                    e.Description = "Debtors defaults does not contain an active payment type for gift cards"
                    Return False
                End If
                Return True
            End If
        End Function

        ''' <summary>
        ''' Checks run in a set order: existence, then bank, then credit card, then inactive, then
        ''' not-for-sales. The first failure supplies the message.
        ''' </summary>
        Protected Shared Function ValidateGLAccount(target As T, e As RuleArgs) As Boolean
            If target.RootParent Is Nothing Then Return True
            Dim detailInfo = TryCast(target, IAccountDetail)?.AccountDetails
            If detailInfo Is Nothing Then Return True
            If Not detailInfo.IsValid Then
                If target.AccountType = SalesLineType.DP Then
                    e.Description = "Deposits are not configured for this customer group"
                Else
                    e.Description = "This account does not exist"
                End If
                Return False
            ElseIf detailInfo.AccountType.IsBank Then
                e.Description = "This account is a bank and cannot be used for general ledger line transactions"
                Return False
            ElseIf detailInfo.AccountType.IsCreditCard Then
                e.Description = "This account is a credit card and cannot be used for general ledger line transactions"
                Return False
            Else
                ' On sales orders, only the inactive and not-for-sales failures become warnings,
                ' and only for existing lines on a processed order; otherwise they stay errors.
                If target.RootParent.TransactionType = TransactionType.SalesOrder Then
                    e.Severity = If(CType(target.RootParent, IProcessable).IsProcessed = True AndAlso target.IsNew = False, RuleSeverity.Warning, RuleSeverity.Error)
                End If
                If Not detailInfo.IsActive Then
                    e.Description = "This account is inactive"
                    Return False
                ElseIf Not detailInfo.AllowSales Then
                    e.Description = "This account is not flagged for sales transactions"
                    Return False
                End If
            End If
            Return True
        End Function

        Protected Shared Function UpdateGLRelatedProperties(target As T, e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.Normal Then Return True

            Dim detailInfo = TryCast(target, IAccountDetail)?.AccountDetails
            If detailInfo Is Nothing Then Return True
            ' Defaults are applied only when Account itself is dirty, so revalidation does not
            ' overwrite a description or tax code the user has edited.
            If target.FieldManager.IsFieldDirty(_AccountProperty) Then

                ' Set the description from the account selected.
                target.Description = detailInfo.Description

                ' Default the tax code
                Select Case target.CustomerDetails.TaxStatus
                    ' For taxable customers, the customer's own tax code comes first, then the
                    ' account's tax code, then the debtors default taxable code. A tax status not
                    ' listed here leaves the tax code as it is.
                    Case = CustomerTaxStatus.Taxable
                        If target.CustomerDetails.TaxCode.Id <> 0 Then
                            target.TaxCode = target.CustomerDetails.TaxCode.Id
                        ElseIf detailInfo.TaxCodeId = 0 Then
                            target.TaxCode = target.RootParent.Defaults.DR.TaxableTaxCode
                        Else
                            target.TaxCode = detailInfo.TaxCodeId
                        End If

                    Case = CustomerTaxStatus.NonTaxable
                        target.TaxCode = target.RootParent.Defaults.DR.NonTaxableTaxCode

                    Case = CustomerTaxStatus.Export
                        target.TaxCode = target.RootParent.Defaults.DR.ExportTaxCode

                End Select
            End If

            Return True
        End Function

        ''' <summary>
        ''' Accepts any value from -1 to 1. For example, 0.5 passes, while -2 fails with the "less
        ''' than -1" message, chosen by the sign of the value.
        ''' </summary>
        Protected Shared Function MaximumQuantity(target As T, e As RuleArgs) As Boolean
            Dim quantity As Decimal = Convert.ToDecimal(CallByName(target, e.PropertyName, CallType.Get))
            e.Description = $"Quantity cannot be {If(quantity < 0, "less than -1", "greater than 1")}"
            Return If(Math.Abs(quantity) <= 1, True, False)
        End Function

#End Region

    End Class

End Namespace
