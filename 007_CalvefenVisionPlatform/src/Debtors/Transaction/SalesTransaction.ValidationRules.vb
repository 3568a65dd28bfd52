' Validation rule methods for a generic sales transaction. Each takes the transaction and its
' RuleArgs, returns True to pass or False to fail, and sets Description and sometimes Severity on
' failure. The checking rules cover the sales rep, customer validity and activity, delivery
' method, trading terms, tax invoice details and reference, and most of them pass at once on
' processed transactions. The ValueUpdated and UpdateTaxInfo rules return True on every path and
' only copy values. They move header values such as analysis code, sales rep, exchange rate,
' delivery details and tax details to where they belong. Most of them act only while RuleState is
' None, so loading saved data does not overwrite it.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction
Partial Public MustInherit Class SalesTransaction(Of T As SalesTransaction(Of T, L, C), L As BusinessListBase(Of L, C), C As {ISalesTransactionLine, ICheckRules})
    Inherits CalvefenTransactionBase(Of T, L, C)
    Implements ISalesTransaction, Core.ExtendedProperties.IExtendedProperty, Core.Transaction.IForeignExchange, Core.Transaction.ITransactionDocument, ICloneAsNew, Common.Transaction.IMaterials

#Region "Validation Rules"

#Region "Rule Methods"

    Private Shared Function AnalysisCodeValueUpdated(target As T, e As RuleArgs) As Boolean

        ' Don't execute rules when loading from DB
        If target.RuleState <> ValidationRuleState.None Then Return True

        ' The current flag is saved so the Finally block can restore it even if a line assignment
        ' throws. While the loop rewrites lines, no list-changed notification is raised for each
        ' one.
        Dim raiseEvents As Boolean = target.Lines.RaiseListChangedEvents
        Try
            target.Lines.RaiseListChangedEvents = False

            If target.Defaults.DR.AnalysisCodeLevel <> TransactionLevelMethod.ByHeader AndAlso target.AnalysisCode <> 0 Then
                ' if the AC level updated remove the code
                target.AnalysisCode = 0
            ElseIf target.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                ' Update lines when header AC changed
                For Each line In target.Lines
                    ' Comparing first means lines that already match are not assigned again.
                    If line.AnalysisCode <> target.AnalysisCode Then
                        line.AnalysisCode = target.AnalysisCode
                    End If
                Next
            End If

        Finally
            ' Restores the saved value rather than True, so a caller that had already suppressed
            ' events keeps them suppressed.
            target.Lines.RaiseListChangedEvents = raiseEvents
        End Try

        Return True

    End Function

    ''' <summary>
    ''' The rep is required only when the defaults force it and the rep is set by header. In every
    ''' other case, and on processed transactions, the rule passes.
    ''' </summary>
    Private Shared Function SalesRepresentativeRequired(target As T, e As RuleArgs) As Boolean

        If target.IsProcessed Then Return True

        ' Check if required
        If Not (target.Defaults.DR.ForceSalesRep AndAlso target.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader) Then Return True

        ' An unset rep fails here with its own message before the shared validity check is
        ' reached.
        If target.SalesRepresentative = Nothing Then
            e.Description = "A sales representative is required"
            Return False
        End If

        ' The remaining check is handed to the common rule, which fills in e itself.
        Return Validation.CommonRules.ValidSalesRepresentative(target, e)

    End Function

    ''' <summary>
    ''' Mirrors AnalysisCodeValueUpdated for the sales representative: it clears the header rep when
    ''' the level is not by header, or pushes it to each differing line with list events suppressed.
    ''' </summary>
    Private Shared Function SalesRepresentativeValueUpdated(target As T, e As RuleArgs) As Boolean

        ' Don't execute rules when loading from DB
        If target.RuleState <> ValidationRuleState.None Then Return True

        Dim raiseEvents As Boolean = target.Lines.RaiseListChangedEvents
        Try
            target.Lines.RaiseListChangedEvents = False

            If target.Defaults.DR.SalesRepLevel <> TransactionLevelMethod.ByHeader AndAlso target.SalesRepresentative <> 0 Then
                ' if the SR level updated remove the sales rep
                target.SalesRepresentative = Nothing
            ElseIf target.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                ' Update lines when header sales rep changed
                For Each line In target.Lines
                    If line.SalesRepresentative <> target.SalesRepresentative Then
                        line.SalesRepresentative = target.SalesRepresentative
                    End If
                Next
            End If

        Finally
            target.Lines.RaiseListChangedEvents = raiseEvents
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Three checks run in order and the first failure wins: invalid details, a prospective
    ''' customer on any type other than SalesQuote, then an inactive customer. An active prospective
    ''' customer passes on a SalesQuote but fails on an invoice.
    ''' </summary>
    Private Shared Function OrderCustomerValidated(target As T, e As RuleArgs) As Boolean

        If target.IsProcessed Then Return True

        ' Check for empty values
        If Not target.OrderCustomerDetails.IsValid Then
            e.Description = "Order customer is not valid"
            Return False

            ' Check for Prospective
        ElseIf target.OrderCustomerDetails.IsProspective AndAlso Not target.GetType Is GetType(SalesQuote) Then
            e.Description = "Prospective customer is not allowed for this transaction"
            Return False

            ' Check for Active
        ElseIf Not target.OrderCustomerDetails.Active Then
            e.Description = "Order customer is not active"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' The delivery customer is optional. An empty value passes, and a set value must be valid and
    ''' active.
    ''' </summary>
    Private Shared Function DeliveryCustomerValidated(target As T, e As RuleArgs) As Boolean

        If target.IsProcessed Then Return True

        ' Check for empty values
        If target.DeliveryCustomer = Nothing Then
            Return True
        ElseIf Not target.DeliveryCustomerDetails.IsValid Then
            e.Description = "Delivery customer is not valid"
            Return False
            ' Check for Active
        ElseIf Not target.DeliveryCustomerDetails.Active Then
            e.Description = "Delivery customer is not active"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Only new transactions that are not linked to an order and have a method set are checked.
    ''' Processed, existing or order-linked ones pass.
    ''' </summary>
    Private Shared Function DeliveryMethodUpdated(target As T, e As RuleArgs) As Boolean

        If target.IsProcessed Then Return True

        ' Only check for new transactions
        If Not target.IsNew OrElse target.HasOrder OrElse target.DeliveryMethod = Nothing Then Return True

        ' Validate the permitted delivery methods
        If target.DeliveryCustomerDetails.DeliveryMethods.Any AndAlso Not target.DeliveryCustomerDetails.DeliveryMethods.Any(Function(m) m.Id = target.DeliveryMethod) Then

            ' The customer's permitted methods restrict the choice only when the list is
            ' non-empty. An empty list sends any method on to the Else branch.
            e.Description = "Delivery Method is not valid for this customer"
            Return False

        Else

            ' Get the method value
            Dim intMethod As Integer
            ' The value is read back by property name through CallByName, so the same rule serves
            ' whatever property it is attached to. A value that does not parse as an integer fails
            ' with the property's friendly name.
            If Not Integer.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), intMethod) Then
                e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
                Return False
            End If

            ' Validate the delivery method
            If intMethod = Nothing Then Return True

            ' Method details come from the shared detail cache, keyed by the integer id.
            Dim method = DetailInfoCache.GetCache.GetObject(Of Common.DeliveryMethodDetailInfo)(intMethod)
            ' The text is set before the outcome is known: "Inactive" for a valid cached method,
            ' "Invalid" otherwise. It only shows when the function returns False.
            e.Description = String.Format("{0} {1}", If(method.IsValid, "Inactive", "Invalid"), e.PropertyName.ToFriendlyName)
            ' Passes only for a valid method that is flagged active for customers.
            Return If(method.IsValid, method.CustomerActive, False)

        End If

    End Function

    ''' <summary>
    ''' An empty invoice customer passes on every type except SalesInvoice, where the empty value
    ''' goes on to the validity check below.
    ''' </summary>
    Private Shared Function InvoiceCustomerValidated(target As T, e As RuleArgs) As Boolean

        ' Check for empty values (Allow POS to have nothing in the invoice customer)
        If target.InvoiceCustomer = Nothing AndAlso target.GetType IsNot GetType(SalesInvoice) Then
            Return True
        ElseIf Not target.InvoiceCustomerDetails.IsValid Then
            e.Description = "Invoice customer is not valid"
            Return False
            ' Check for Active
        ElseIf Not target.InvoiceCustomerDetails.Active Then
            e.Description = "Invoice customer is not active"
            Return False

            ' Check for over trading terms
        ElseIf target.Defaults.DR.WarnOnTradingTermsExceeded AndAlso GetType(T) IsNot GetType(SalesCredit) AndAlso GetType(T) IsNot GetType(SalesReturn) AndAlso target.InvoiceCustomerDetails.NonCurrentBalance > 0 Then

            ' AndAlso binds tighter than OrElse, so this reads as "may process over trading terms"
            ' or "type is neither SalesInvoice nor SalesDelivery". Only then is the failure
            ' lowered to a warning. Credits and returns never reach this check, and it needs a
            ' NonCurrentBalance above 0.
            If SalesTransactionExtendedSecurity.CanProcessOverTradingTerms() OrElse GetType(T) IsNot GetType(SalesInvoice) AndAlso GetType(T) IsNot GetType(SalesDelivery) Then
                e.Severity = RuleSeverity.Warning
            End If

            ' Both paths return False, and only the severity set above tells the warning case
            ' apart from the default one.
            e.Description = "Invoice customer has exceeded trading terms!"
            Return False

        End If

        Return True

    End Function

    Private Shared Function OrderCustomerValueUpdated(target As T, e As RuleArgs) As Boolean

        ' On fetch, an unprocessed foreign-currency transaction whose rate is not fixed gets the
        ' current buy rate if it differs. For example, a stored 0.70 against a buy rate of 0.72
        ' loads 0.72. This runs before the load guard below, which would otherwise return early.
        If target.RuleState = ValidationRuleState.OnFetch AndAlso Not target.IsProcessed AndAlso
            Not target.CurrencyDetails.IsBaseCurrency AndAlso Not target.ExchangeRateIsFixed AndAlso
            target.CurrencyDetails.BuyRate <> target.ExchangeRate Then

            ' LoadProperty sets the value without running its rules, hence the explicit CheckRules
            ' after it.
            target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)
            target.CheckRules(_ExchangeRateProperty)

        End If

        ' Don't execute rules when loading from DB
        If target.RuleState <> ValidationRuleState.None OrElse (target.IsProcessed AndAlso Not target.AllowWriteAfterProcess) Then Return True

        ' Update exchange rate
        If target.CurrencyDetails.IsValid Then
            ' A valid currency supplies its buy rate, and the rate counts as fixed exactly when it
            ' is the base currency. An invalid currency falls back to rate 1, unfixed.
            target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)
            target.LoadProperty(_ExchangeRateIsFixedProperty, target.CurrencyDetails.IsBaseCurrency)
        Else
            target.LoadProperty(_ExchangeRateProperty, 1D)
            target.LoadProperty(_ExchangeRateIsFixedProperty, False)
        End If
        ' When the rule was triggered by the ValidationOverridden property, the two exchange-rate
        ' properties are not rechecked.
        If Not e.PropertyName.Equals(_ValidationOverriddenProperty.Name) Then
            target.CheckRules(_ExchangeRateProperty)
            target.CheckRules(_ExchangeRateIsFixedProperty)
        End If

        ' Update the sales rep and analysis code and location when customer changed
        If e.PropertyName = _OrderCustomerProperty.Name Then
            ' Only a change of the order customer itself copies its rep and analysis code to the
            ' header, and each only when that value is set by header.
            If target.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then target.SalesRepresentative = target.OrderCustomerDetails.SalesRepresentative
            If target.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then target.AnalysisCode = target.OrderCustomerDetails.AnalysisCode
            ' Location is taken from CustomerDetails rather than OrderCustomerDetails and is
            ' loaded without running rules.
            target.LoadProperty(_LocationProperty, target.CustomerDetails.SalesLocation)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Runs only for user edits of the delivery customer property. It fills address, instructions
    ''' and delivery method from that customer.
    ''' </summary>
    Private Shared Function DeliveryCustomerValueUpdated(target As T, e As RuleArgs) As Boolean

        If target.RuleState <> ValidationRuleState.None OrElse e.PropertyName <> _DeliveryCustomerProperty.Name Then Return True

        ' A customer without a default address leaves the previous address text and id in place.
        Dim address = target.DeliveryCustomerDetails.DeliveryAddress.DefaultAddress
        If address IsNot Nothing Then
            target.LoadProperty(_DeliveryAddressProperty, address.ToString)
            target.LoadProperty(_DeliveryAddressIdProperty, address.Id)
        End If

        ' Instructions are always replaced, even when the new customer has none.
        target.LoadProperty(_InstructionsProperty, target.DeliveryCustomerDetails.DeliveryInstructions)

        If target.DeliveryCustomerDetails.DeliveryMethods.Count > 0 Then
            ' The method with the lowest Id becomes the default, so ids 7 and 3 give 3. A customer
            ' with no methods clears the field.
            target.DeliveryMethod = target.DeliveryCustomerDetails.DeliveryMethods.OrderBy(Function(m) m.Id).FirstOrDefault.Id
        Else
            target.DeliveryMethod = Nothing
        End If

        Return True

    End Function

#Region "Tax Information"

    ''' <summary>
    ''' Copies name, tax number and address from the source only when a SalesCredit that requires
    ''' tax information comes from a SalesInvoice. Returns True only when the copy happened.
    ''' </summary>
    Private Shared Function ReadTaxInfoFromSourceDocument(target As T, source As ISalesTransaction) As Boolean

        If target.TaxInformationRequired AndAlso target.GetType Is GetType(SalesCredit) AndAlso source.GetType Is GetType(SalesInvoice) Then
            target.LoadProperty(_CustomerNameProperty, source.CustomerName)
            target.LoadProperty(_TaxNumberProperty, source.TaxNumber)
            target.LoadProperty(_StreetProperty, source.Street)
            target.LoadProperty(_SuburbProperty, source.Suburb)
            target.LoadProperty(_StateProperty, source.State)
            target.LoadProperty(_CountryProperty, source.Country)
            target.LoadProperty(_PostCodeProperty, source.PostCode)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Applies only to credits and invoices whose customer details are valid. A new transaction
    ''' with any line sourced from a SalesInvoice is left untouched.
    ''' </summary>
    Protected Shared Function UpdateTaxInfo(target As T, e As RuleArgs) As Boolean

        If target.TransactionType <> TransactionType.SalesCredit AndAlso target.TransactionType <> TransactionType.SalesInvoice Then Return True
        If Not target.CustomerDetails.IsValid Then Return True
        If target.IsNew AndAlso target.Lines.FirstOrDefault(Function(obj) obj.SourceDocumentType = GetType(SalesInvoice).Name) IsNot Nothing Then Return True

        ' Refreshes on user edits, and in any rule state when tax information is not required.
        If target.RuleState = ValidationRuleState.None OrElse Not target.TaxInformationRequired Then

            ' If the physical street is empty, every field is taken from the postal address
            ' instead, even physical fields that were filled in.
            Dim address = target.CustomerDetails.PhysicalAddress
            Dim changed As Boolean = False

            If String.IsNullOrEmpty(address.Street) Then
                address = target.CustomerDetails.PostalAddress
            End If

            ' Export customers get an empty tax number. The ByRef changed flag collects the result
            ' across all seven calls.
            UpdateTaxInfoProperty(target, _TaxNumberProperty, If(target.CustomerDetails.TaxStatus = CustomerTaxStatus.Export, String.Empty, target.CustomerDetails.TaxNumber), changed)
            UpdateTaxInfoProperty(target, _StreetProperty, address.Street, changed)
            UpdateTaxInfoProperty(target, _SuburbProperty, address.Suburb, changed)
            UpdateTaxInfoProperty(target, _StateProperty, address.State, changed)
            UpdateTaxInfoProperty(target, _CountryProperty, address.Country, changed)
            UpdateTaxInfoProperty(target, _PostCodeProperty, address.PostCode, changed)
            UpdateTaxInfoProperty(target, _CustomerNameProperty, target.CustomerDetails.Name, changed)

            ' Each property is rechecked whether or not it changed, because LoadProperty runs no
            ' rules.
            target.CheckRules(_TaxNumberProperty)
            target.CheckRules(_CustomerNameProperty)
            target.CheckRules(_StreetProperty)
            target.CheckRules(_SuburbProperty)
            target.CheckRules(_StateProperty)
            target.CheckRules(_CountryProperty)
            target.CheckRules(_PostCodeProperty)

            ' Marks dirty only when at least one value differed. The True argument is the CSLA
            ' flag that suppresses the property-changed event.
            If changed Then
                target.MarkDirty(True)
            End If

        End If

        Return True

    End Function

    Private Shared Sub UpdateTaxInfoProperty(target As T, propertyInfo As Csla.Core.IPropertyInfo, value As String, ByRef updateRequired As Boolean)

        ' Loads only when the stored value differs and then sets the flag. The flag is never reset
        ' to False here, so an earlier change is kept.
        If Not target.ReadProperty(propertyInfo).Equals(value) Then

            target.LoadProperty(propertyInfo, value)
            updateRequired = True

        End If

    End Sub

    ''' <summary>
    ''' Applies to credits and invoices with a non-zero total whose base total less base tax reaches
    ''' the minimum from company defaults. With a minimum of 1000, a base total of 1100 and base tax
    ''' of 100, 1000 is not below it, so the checks run.
    ''' </summary>
    Protected Shared Function TaxInvoiceInformationRequired(target As T, e As RuleArgs) As Boolean

        If target.TransactionType <> TransactionType.SalesCredit AndAlso target.TransactionType <> TransactionType.SalesInvoice Then Return True

        If target.Total <> 0 AndAlso target.BaseTotal - target.BaseTax >= UserDefaultManager.GetManager.CM.TaxInvoiceDetailsReqdMinValue Then

            ' Taxable customers get an error and all others a warning. The same test picks "must"
            ' or "should" in the message.
            e.Severity = If(target.CustomerDetails.TaxStatus = CustomerTaxStatus.Taxable, RuleSeverity.Error, RuleSeverity.Warning)

            If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code Then

                ' For AUS, the rule fails only when the tax number and every address field are all
                ' empty, so any one of them satisfies it.
                If String.IsNullOrEmpty(target.Street) AndAlso String.IsNullOrEmpty(target.Suburb) AndAlso String.IsNullOrEmpty(target.State) AndAlso String.IsNullOrEmpty(target.PostCode) AndAlso String.IsNullOrEmpty(target.Country) AndAlso String.IsNullOrEmpty(target.TaxNumber) Then

                    e.Description = String.Format("You {0} provide either an ABN or address for this customer.", If(target.CustomerDetails.TaxStatus = CustomerTaxStatus.Taxable, "must", "should"))

                    Return False

                End If

            ElseIf UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.NZL.Code Then

                ' For NZL, the rule needs a name and at least one address field, and the tax
                ' number plays no part.
                If String.IsNullOrEmpty(target.CustomerName) OrElse (String.IsNullOrEmpty(target.Street) AndAlso String.IsNullOrEmpty(target.Suburb) AndAlso String.IsNullOrEmpty(target.State) AndAlso String.IsNullOrEmpty(target.PostCode) AndAlso String.IsNullOrEmpty(target.Country)) Then

                    e.Description = String.Format("You {0} provide a name and address for this customer.", If(target.CustomerDetails.TaxStatus = CustomerTaxStatus.Taxable, "must", "should"))

                    Return False

                End If

            End If

        End If

        ' Other database countries, zero totals and amounts below the minimum all pass.
        Return True

    End Function

#End Region

    ''' <summary>
    ''' First checks the customer's own reference requirement, where a SalesQuote only gets a
    ''' warning. Next, when the customer requires a delivery account, it checks the delivery
    ''' customer's requirement, which is always an error. Processed transactions pass.
    ''' </summary>
    Private Shared Function ReferenceRequired(target As T, e As RuleArgs) As Boolean

        If target.IsProcessed Then Return True

        ' Ensure the reference has value on the order customer (during transaction processing or for SalesQuote)
        If target.CustomerDetails.IsValid AndAlso target.CustomerDetails.ReferenceRequired AndAlso String.IsNullOrWhiteSpace(target.Reference) Then
            If target.TransactionType = TransactionType.SalesQuote Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Reference will be required on subsequent transactions"
            Else
                e.Severity = Csla.Validation.RuleSeverity.Error
                e.Description = "Reference requires a value"
            End If
            Return False
            ' Ensure the reference has value on the delivery customer
        ElseIf target.CustomerDetails.IsValid AndAlso target.DeliveryCustomerDetails.IsValid AndAlso
            target.CustomerDetails.DeliveryAccountRequired AndAlso
            target.DeliveryCustomerDetails.ReferenceRequired AndAlso String.IsNullOrWhiteSpace(target.Reference) Then

            e.Severity = Csla.Validation.RuleSeverity.Error
            e.Description = "Reference requires a value"
            Return False

        End If

        Return True

    End Function

#End Region

#End Region

End Class

End Namespace
