' Sales document lines use this shared behaviour to price themselves from product, job or
' service-request details, to copy themselves from a source document or a template line, to
' recalculate tax, and to decide which properties may be edited. PopulateLineData and
' TemplatePopulateLineData make their assignments inside BypassPropertyChecks. They consult
' CanWriteProperty to pick the quantity fields that apply to the concrete line type, and finish
' with either RecalculateTax or RefreshCharge. RefreshCharge reads the price entry mode, defaults
' and discount from the root transaction, so it only acts once the line is attached to one.
' OnPropertyChanging and OnPropertyChanged bracket Tracking changes with the TrackingIsChanging
' flag.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.PricingEngine
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

	''' <summary>Provides common functionality for debtors transaction line objects.</summary>
	Partial Public MustInherit Class SalesLine(Of T As SalesLine(Of T))
		Inherits CalvefenGeneralBusinessBase(Of T)
		Implements ISalesTransactionLine

#Region " Properties "

#End Region

#Region " Methods "

		''' <summary>
		''' Does nothing until the line has a RootParent. Only the first matching detail interface
		''' is used, so a line that implements IProductDetail never reaches the job or service
		''' branches. When the details are invalid, the charges are left untouched.
		''' </summary>
		Protected Overridable Sub RefreshCharge() Implements ISalesTransactionLine.RefreshCharge
			If RootParent IsNot Nothing Then
				If TypeOf Me Is IProductDetail Then
					Dim productDetail As IProductDetail = DirectCast(Me, IProductDetail)
					If productDetail.ProductDetails.IsValid Then
						' The quantity priced is whichever of QuantityOrder and Quantity has the
						' larger magnitude, converted to base units and made positive. For
						' example, ordered 10 and quantity -12 with a factor of 6 gives 72. The
						' discount is read through Parent, so Parent must be an
						' ISalesTransactionLineList.
						Dim price As PriceInfo = productDetail.ProductDetails.GetSalesPrice(RootParent.OrderCustomerDetails, TransactionDate, Math.Abs(If(Math.Abs(QuantityOrder) >= Math.Abs(Quantity), QuantityOrder, Quantity) * UnitOfMeasureFactor), DirectCast(Parent, ISalesTransactionLineList).RootParent.DiscountPercentage, RootParent.Defaults.IC.SalesPricePrecision, RootParent.Defaults.DR.AlwaysUseSpecialPrices, ExchangeRate, TaxCode)
						If RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
							' The engine price is per base unit and is scaled up by the unit of
							' measure factor. For example, 2.50 with a factor of 6 gives a unit
							' charge of 15. A zero price keeps the existing unit charge by
							' dividing and then re-multiplying by the factor.
							UnitChargeExclusive = If(price.ExclusiveUnitPrice = 0D, UnitChargeExclusive / UnitOfMeasureFactor, price.ExclusiveUnitPrice) * UnitOfMeasureFactor
							ChargeExclusive = Quantity * UnitChargeExclusive
						Else
							UnitChargeInclusive = If(price.InclusiveUnitPrice = 0D, UnitChargeInclusive / UnitOfMeasureFactor, price.InclusiveUnitPrice) * UnitOfMeasureFactor
							ChargeInclusive = Quantity * UnitChargeInclusive
						End If
						' The discount and pricing method are taken from the engine result even
						' when it returned a zero price.
						DiscountPercentage = price.DiscountPercentage
						PricingMethod = price.PricingMethod
					End If
				ElseIf TypeOf Me Is IJobDetail Then
					Dim jobDetails As JobDetailInfo = DirectCast(Me, IJobDetail).JobDetails
					If jobDetails.IsValid Then
						' Only the first positive-quantity line in the document for this job
						' account takes the job's outstanding costs and charges. Any other line
						' for the job gets a base unit cost of 0, so the outstanding amounts are
						' not counted twice, and its charges are left as they were.
						If Quantity > 0D AndAlso Me.Equals(RootParent.Lines.Cast(Of ISalesTransactionLine)().FirstOrDefault(Function(o) o.AccountType = SalesLineType.JC AndAlso o.Account = Account AndAlso o.Quantity > 0D)) Then
							' The cost is spread per unit and rounded to 4 places, away from zero.
							' For example, 100 over a quantity of 3 gives 33.3333.
							LoadProperty(_BaseUnitCostProperty, Decimal.Round(jobDetails.OutstandingCosts.SafeDivide(Quantity), 4, MidpointRounding.AwayFromZero))
							' The whole outstanding charge goes on this line in document currency;
							' it is not treated as a per-unit figure.
							Dim charge As Decimal = jobDetails.OutstandingCharges * ExchangeRate
							If RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
								ChargeExclusive = charge
							Else
								' In inclusive mode, the tax computed on the exclusive charge is
								' added to it.
								ChargeInclusive = charge + TaxEngine.CalculateExclusiveTax(charge, TaxCode, 28).TotalTax
							End If
						Else
							LoadProperty(_BaseUnitCostProperty, 0D)
						End If
					End If
				ElseIf TypeOf Me Is IServiceRequestDetail Then
					Dim serviceRequestDetails As ServiceRequestDetailInfo = DirectCast(Me, IServiceRequestDetail).ServiceRequestDetails
					If serviceRequestDetails.IsValid Then
						' This applies the same first-positive-line rule as the job branch, for
						' service requests on the same account.
						If Quantity > 0D AndAlso Me.Equals(RootParent.Lines.Cast(Of ISalesTransactionLine)().FirstOrDefault(Function(o) o.AccountType = SalesLineType.SV AndAlso o.Account = Account AndAlso o.Quantity > 0D)) Then
							LoadProperty(_BaseUnitCostProperty, Decimal.Round(serviceRequestDetails.OutstandingCosts.SafeDivide(Quantity), 4, MidpointRounding.AwayFromZero))
							Dim charge As Decimal = serviceRequestDetails.OutstandingCharges * ExchangeRate
							If RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
								ChargeExclusive = charge
							Else
								ChargeInclusive = charge + TaxEngine.CalculateExclusiveTax(charge, TaxCode, 28).TotalTax
							End If
						Else
							LoadProperty(_BaseUnitCostProperty, 0D)
						End If
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Re-runs the line's validation rules in the OnFetch rule state.
		''' </summary>
		Friend Overridable Sub RunLineValidationRefreshRules() Implements ISalesTransactionLine.ValidateNewLine
			CheckRules(ValidationRuleState.OnFetch)
		End Sub

		''' <summary>
		''' Tax is recalculated as though the exclusive charge had changed. Product lines are then
		''' repriced only while attached and not copied from a source document, so copied lines keep
		''' their source prices.
		''' </summary>
		Public Overridable Sub UpdatesForExchangeRateChanged() Implements ISalesTransactionLine.UpdatesForExchangeRateChanged
			CalculateTax(DirectCast(Me, T), New RuleArgs(_ChargeExclusiveProperty))
			If Parent IsNot Nothing AndAlso SourceDocumentId = 0 AndAlso TypeOf Me Is IProductDetail Then
				RefreshCharge()
			End If
		End Sub

		''' <summary>
		''' Runs the tax rule as though the tax code had changed.
		''' </summary>
		Friend Sub RecalculateTax() Implements ISalesTransactionLine.RecalculateTax
			CalculateTax(DirectCast(Me, T), New RuleArgs(_TaxCodeProperty))
		End Sub

		''' <summary>
		''' Copies a source document line into this one; parentType is the type of the destination
		''' document. The order matters: quantities are set before the charges are rebuilt from
		''' Quantity, and tax is calculated last.
		''' </summary>
		Private Sub PopulateLineData(source As ISalesTransaction, parentType As Type, line As ISalesTransactionLine) Implements ISalesTransactionLine.PopulateLineData
			Using BypassPropertyChecks
				Account = line.Account
				Account2 = line.Account2
				' Analysis code, sales rep and project are copied only when the defaults set them
				' by line, or when the source value already matches the header.
				If source.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine OrElse RootParent.AnalysisCode = line.AnalysisCode Then
					AnalysisCode = line.AnalysisCode
				End If
				If source.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine OrElse RootParent.SalesRepresentative = line.SalesRepresentative Then
					Me.SalesRepresentative = line.SalesRepresentative
				End If
				If source.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByLine OrElse RootParent.Project = line.Project Then
					Project = line.Project
				End If
				DeliveryDate = line.DeliveryDate
				Description = line.Description
				Notes = line.Notes
				Location = line.Location
				UnitOfMeasure = line.UnitOfMeasure
				Assembly = line.Assembly
				' With no copied assembly, a writable Assembly takes the product's assembly id
				' when the product is an assembly. A copied assembly is cleared when the product
				' is not one. Non-product lines keep what was copied, because the nullable test is
				' not True.
				Dim isAssembly As Boolean? = If(Assembly = 0 AndAlso CanWriteProperty(_AssemblyProperty.Name), TryCast(Me, IProductDetail)?.ProductDetails.IsAssembly, False)
				If isAssembly.GetValueOrDefault() Then
					Assembly = DirectCast(Me, IProductDetail).ProductDetails.AssemblyDetails.Id
				ElseIf Assembly <> 0 AndAlso Not TryCast(Me, IProductDetail)?.ProductDetails.IsAssembly Then
					Assembly = 0
				End If
				' Materials recorded against the source line id are re-pointed to this line's Id.
				RootParent.Materials.UpdateLineId(line.Id, Id)
				CopyLineCustomFieldData(line)
				' A line copied from an order links to that order. Otherwise, the order link
				' carried by the source line is passed on, so later documents still point back to
				' the originating order.
				If TypeOf source Is SalesOrder Then
					SourceOrderId = source.TransactionId
					SourceOrderLineId = line.Id
					UpdateTransactedQuantities(line)
				Else
					SourceOrderId = line.SourceOrderId
					SourceOrderLineId = line.SourceOrderLineId
					UpdateTransactedQuantities(line)
				End If
				' An invoice from a delivery takes the delivery line's ordered quantity. Returns
				' and credits keep their own QuantityOrder, and every other case takes the source
				' quantity.
				If parentType Is GetType(SalesInvoice) AndAlso TypeOf source Is SalesDelivery Then
					QuantityOrder = line.QuantityOrdered
				ElseIf parentType IsNot GetType(SalesReturn) AndAlso parentType IsNot GetType(SalesCredit) Then
					QuantityOrder = line.Quantity
				End If
				If TypeOf source Is SalesDelivery OrElse TypeOf source Is SalesInvoice Then
					Select Case parentType
						Case GetType(SalesDelivery)
							QuantityDeliver = line.Quantity
						Case GetType(SalesInvoice)
							QuantityInvoice = line.Quantity
							' Goods on a delivery are already delivered, so the invoice takes the
							' net delivered quantity and delivers nothing more.
							If TypeOf source Is SalesDelivery Then
								QuantityInvoice = line.QuantityNetDelivered
								QuantityDeliver = 0D
							End If
						Case GetType(SalesCredit)
							' A credit from an invoice credits what was invoiced and returns what
							' was delivered. PropertyHasChanged is raised for QuantityReturn
							' because the bypass suppresses it.
							If TypeOf source Is SalesInvoice Then
								QuantityCredit = line.QuantityInvoiced
								QuantityReturn = line.QuantityDelivered
								PropertyHasChanged(_QuantityReturnProperty.Name)
							End If
					End Select
				Else
					' From any other source, such as an order or a quote, the destination's own
					' transacted quantities start at zero.
					Select Case parentType
						Case GetType(SalesDelivery)
							QuantityDeliver = 0D
						Case GetType(SalesInvoice)
							QuantityDeliver = 0D
							QuantityInvoice = 0D
						Case GetType(SalesReturn)
							QuantityReturn = 0D
							QuantityBackOrder = 0D
						Case GetType(SalesCredit)
							QuantityReturn = 0D
							QuantityCredit = 0D
							QuantityBackOrder = 0D
					End Select
				End If
				If parentType IsNot GetType(SalesReturn) AndAlso parentType IsNot GetType(SalesCredit) AndAlso TypeOf source Is SalesQuote Then
					QuantityOrder = line.Quantity
					' A quote's delivery date earlier than the document date is moved forward to
					' the document date. The delivery date rule is then run as if QuantityOrder
					' had changed.
					DeliveryDate = If(line.DeliveryDate < RootParent.TransactionDate, RootParent.TransactionDate, line.DeliveryDate)
					SetDeliveryDate(DirectCast(Me, T), New RuleArgs(_QuantityOrderProperty))
				End If
				' These fields record the immediate source, and SourceDocumentType holds its
				' runtime class name.
				SourceDocumentId = source.TransactionId
				SourceDocumentNumber = source.TransactionNumber
				SourceDocumentType = source.GetType().Name
				SourceLineId = line.Id
				TaxCode = line.TaxCode
				UnitChargeExclusive = line.UnitChargeExclusive
				UnitChargeInclusive = line.UnitChargeInclusive
				' Totals are rebuilt from the unit charges and this line's Quantity rather than
				' copied. For example, 12.50 × 4 gives 50.
				ChargeExclusive = UnitChargeExclusive * Quantity
				ChargeInclusive = UnitChargeInclusive * Quantity
				' Only an invoice built from a delivery drops the sign of the source cost.
				BaseUnitCost = If(parentType Is GetType(SalesInvoice) AndAlso TypeOf source Is SalesDelivery, Math.Abs(line.BaseUnitCost), line.BaseUnitCost)
				PricingMethod = line.PricingMethod
				DiscountPercentage = line.DiscountPercentage
				RecalculateTax()
			End Using
		End Sub

		''' <summary>
		''' Fills a line from a template line. The df arguments are the analysis code, project and
		''' sales rep level settings, and currency is the document currency.
		''' </summary>
		Private Sub TemplatePopulateLineData(template As SalesTemplate, line As SalesTemplateLine, currency As CurrencyDetailInfo, dfAnalysisCode As TransactionLevelMethod, dfProject As TransactionLevelMethod, dfSalesRep As TransactionLevelMethod) Implements ISalesTransactionLine.TemplatePopulateLineData
			Using BypassPropertyChecks
				Account = line.Account
				Description = line.Description
				Notes = line.Notes
				' Unlike PopulateLineData, this ignores any existing assembly value and uses the
				' product's assembly when it has one.
				Dim isAssembly As Boolean? = If(CanWriteProperty(_AssemblyProperty.Name), TryCast(Me, IProductDetail)?.ProductDetails.IsAssembly, False)
				If isAssembly.GetValueOrDefault() Then
					Assembly = DirectCast(Me, IProductDetail).ProductDetails.AssemblyDetails.Id
				End If
				Dim extendedPropertyOwner As IExtendedProperty = Me
				If extendedPropertyOwner IsNot Nothing Then
					extendedPropertyOwner.ExtendedProperties.CopyExtendedProperties(line)
				End If
				' A template value overrides the line's value only when it is non-zero and the
				' setting is by line.
				If dfAnalysisCode = TransactionLevelMethod.ByLine AndAlso line.AnalysisCode <> 0 Then
					AnalysisCode = line.AnalysisCode
				End If
				If dfProject = TransactionLevelMethod.ByLine AndAlso line.Project <> 0 Then
					Project = line.Project
				End If
				If dfSalesRep = TransactionLevelMethod.ByLine AndAlso line.SalesRepresentative <> 0 Then
					Me.SalesRepresentative = line.SalesRepresentative
				End If
				If CanWriteProperty("Account2") Then
					Account2 = line.Account2
				End If
				If CanWriteProperty("Location") Then
					Location = line.Location
				End If
				If CanWriteProperty("UnitOfMeasure") Then
					UnitOfMeasure = line.UnitOfMeasure
				End If
				' Each quantity field this line type lets be written takes the template quantity,
				' so one template line fills whichever field each document uses.
				If CanWriteProperty("QuantityCredit") Then
					QuantityCredit = line.Quantity
				End If
				If CanWriteProperty("QuantityReturn") Then
					QuantityReturn = line.Quantity
				End If
				If CanWriteProperty("QuantityInvoice") Then
					QuantityInvoice = line.Quantity
				End If
				If CanWriteProperty("QuantityDeliver") Then
					QuantityDeliver = line.Quantity
				End If
				If CanWriteProperty("QuantityOrder") Then
					QuantityOrder = line.Quantity
					SetDeliveryDate(DirectCast(Me, T), New RuleArgs(_QuantityOrderProperty))
				End If
				' The template tax code is applied only for taxable customers; otherwise the line
				' keeps its own tax code.
				If CustomerDetails.TaxStatus = CustomerTaxStatus.Taxable Then
					TaxCode = line.TaxCode
				End If
				' Fixed-price templates, GL lines and IR lines take the template prices, and all
				' other lines are repriced by RefreshCharge. A base-currency template is
				' multiplied by the document buy rate, so 20 × 1.25 gives 25.
				If template.FixedPriceTemplate OrElse line.AccountType = SalesLineType.GL OrElse line.AccountType = SalesLineType.IR Then
					If PriceEntryMode = TransactionPriceMode.Inclusive Then
						If template.CurrencyDetails.Id = currency.Id Then
							UnitChargeInclusive = line.UnitChargeInclusive
							ChargeInclusive = line.ChargeInclusive
						ElseIf template.CurrencyDetails.Id = BaseCurrencyDetails.Id Then
							UnitChargeInclusive = line.UnitChargeInclusive * currency.BuyRate
							ChargeInclusive = line.ChargeInclusive * currency.BuyRate
						Else
							Dim templateCurrency As CurrencyDetailInfo = CurrencyDetailInfo.GetObject(template.CurrencyDetails.Id)
							' A template in a third currency is divided by its own buy rate,
							' rounded (unit to 4 places, total to the template currency's
							' decimals), then multiplied by the document currency's buy rate. For
							' example, 20 / 2 = 10, then * 1.25 = 12.5.
							UnitChargeInclusive = Decimal.Round(line.UnitChargeInclusive / templateCurrency.BuyRate, 4, MidpointRounding.AwayFromZero) * currency.BuyRate
							ChargeInclusive = Decimal.Round(line.ChargeInclusive / templateCurrency.BuyRate, templateCurrency.Decimals, MidpointRounding.AwayFromZero) * currency.BuyRate
						End If
					Else
						If template.CurrencyDetails.Id = currency.Id Then
							UnitChargeExclusive = line.UnitChargeExclusive
							ChargeExclusive = line.ChargeExclusive
						ElseIf template.CurrencyDetails.Id = BaseCurrencyDetails.Id Then
							UnitChargeExclusive = line.UnitChargeExclusive * currency.BuyRate
							ChargeExclusive = line.ChargeExclusive * currency.BuyRate
						Else
							' This mirrors the inclusive third-currency conversion.
							Dim templateCurrency As CurrencyDetailInfo = CurrencyDetailInfo.GetObject(template.CurrencyDetails.Id)
							UnitChargeExclusive = Decimal.Round(line.UnitChargeExclusive / templateCurrency.BuyRate, 4, MidpointRounding.AwayFromZero) * currency.BuyRate
							ChargeExclusive = Decimal.Round(line.ChargeExclusive / templateCurrency.BuyRate, templateCurrency.Decimals, MidpointRounding.AwayFromZero) * currency.BuyRate
						End If
					End If
					PricingMethod = PricingMethod.Template
				Else
					RefreshCharge()
				End If
				' A non-zero template discount overrides any discount set by RefreshCharge and
				' marks the line as template priced.
				If line.DiscountPercentage <> 0D Then
					DiscountPercentage = line.DiscountPercentage
					PricingMethod = PricingMethod.Template
				End If
			End Using
		End Sub

		''' <summary>
		''' Matches custom fields by name. Fields missing from the source keep their values, and
		''' extra source fields are ignored.
		''' </summary>
		Private Sub CopyLineCustomFieldData(source As ISalesTransactionLine)
			For Each destinationProperty As ExtendedProperty In ExtendedProperties
				Dim sourceProperty As ExtendedProperty = source.ExtendedProperties.FirstOrDefault(Function(c) c.Name = destinationProperty.Name)
				If sourceProperty IsNot Nothing Then
					destinationProperty.ObjectValue = sourceProperty.ObjectValue
				End If
			Next
		End Sub

		''' <summary>
		''' Acts only for tracking lines whose Account or Location is dirty. It deletes the stored
		''' tracking details for the line, and non-IC lines pass -1 as the product id.
		''' </summary>
		Protected Sub DeleteOldTrackingDetails(transactionType As TransactionType, transactionLineId As Integer) Implements ISalesTransactionLine.DeleteOldTrackingDetails
			If TypeOf Me Is ITrackingTransactionLine Then
				If FieldManager.IsFieldDirty(_AccountProperty) OrElse FieldManager.IsFieldDirty(_LocationProperty) Then
					ScalarCommand.ExecuteNonQuery("[ic].[deleteTransactionLineTrackingDetails]", New Dictionary(Of String, Object) From {{"@TransactionTypeId", transactionType}, {"@TransactionLineId", transactionLineId}, {"@ProductId", If(AccountType = SalesLineType.IC, Account, -1)}, {"@LocationId", Location}}, False)
				End If
			End If
		End Sub

		''' <summary>
		''' LoadProperty sets the purchase order link without running the property's rules or
		''' authorization.
		''' </summary>
		Friend Sub SetBackToBackPurchaseOrderLineInfo(purchaseOrderId As Integer, purchaseOrderNumber As String)
			LoadProperty(_PurchaseOrderIdProperty, purchaseOrderId)
			LoadProperty(_PurchaseOrderNumberProperty, purchaseOrderNumber)
		End Sub

		''' <summary>
		''' Location and unit of measure lock once any quantity is net delivered or invoiced, or
		''' once the line came from an order into another document type. Under And/Or precedence,
		''' QuantityAllocate and ReserveDate are never writable.
		''' </summary>
		Public Overrides Function CanWriteProperty(propertyName As String) As Boolean Implements ISalesTransactionLine.CanWriteProperty
			Dim result As Boolean
			If (propertyName.Equals(_LocationProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureProperty.Name)) AndAlso (QuantityNetDelivered <> 0D OrElse QuantityNetInvoiced <> 0D OrElse SourceOrderLineId <> 0 AndAlso DirectCast(Parent, ISalesTransactionLineList).RootParent.TransactionType <> TransactionType.SalesOrder) OrElse (propertyName.Equals(_QuantityAllocateProperty.Name) OrElse propertyName.Equals(_ReserveDateProperty.Name)) Then
				result = False
			ElseIf propertyName.Equals("Tracking") Then
				result = False
			ElseIf propertyName.Equals("Materials") Then
				result = False
			ElseIf propertyName.Equals("AlternateProductsExist") AndAlso Not AlternateProductsExist Then
				result = False
			ElseIf propertyName.Equals("AssociatedProductsExist") AndAlso Not AssociatedProductsExist Then
				result = False
			ElseIf propertyName.Equals(_BaseUnitCostProperty.Name) Then
				If AccountType <> SalesLineType.IR Then
					result = If(TryCast(Me, IProductDetail)?.ProductDetails?.AllowUnitCostEdit, False)
				Else
					result = False
				End If
			ElseIf propertyName.Equals(_AssemblyProperty.Name) AndAlso (SourceOrderLineId <> 0 OrElse (AccountType <> SalesLineType.IC AndAlso AccountType <> SalesLineType.SP OrElse (QuantityDelivered <> 0D OrElse QuantityInvoiced <> 0D))) Then
				result = False
			ElseIf propertyName.Equals(_Account2Property.Name) Then
				result = False
			ElseIf propertyName.Equals(_PriorityProperty.Name) Then
				result = RootParent IsNot Nothing AndAlso SourceOrderLineId = 0 AndAlso (RootParent.TransactionType = TransactionType.SalesOrder OrElse RootParent.TransactionType = TransactionType.SalesDelivery OrElse RootParent.TransactionType = TransactionType.SalesInvoice)
			ElseIf propertyName.Equals("SourcedFrom") Then
				result = SourcedFrom IsNot Nothing
			Else
				result = MyBase.CanWriteProperty(propertyName)
			End If
			Return result
		End Function

		Protected Overrides Sub OnPropertyChanging(propertyName As String)
			' The flag is raised before Tracking changes and cleared in OnPropertyChanged
			' afterwards, so other code can tell a tracking change is under way.
			If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals("Tracking") Then
				DirectCast(Me, ITrackingTransactionLine).TrackingIsChanging = True
			End If
			MyBase.OnPropertyChanging(propertyName)
		End Sub

		Protected Overrides Sub OnPropertyChanged(propertyName As String)
			If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals("Tracking") Then
				DirectCast(Me, ITrackingTransactionLine).TrackingIsChanging = False
			End If
			MyBase.OnPropertyChanged(propertyName)
		End Sub

#End Region

	End Class

End Namespace
