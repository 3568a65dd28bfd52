' Represents one supplier as an editable CSLA business object for importing, each field a
' registered property that carries its import parameter name, lookup editor and length or range
' limits. GetSupplier fetches an existing supplier by code from the supplier export view; an
' unknown code instead yields a new object with defaults and a fresh id. AddBusinessRules wires
' the field checks: shared validators read the object through the private ISupplierRules members
' at the end, while local rules query the database or the parent SupplierImportList. Head office
' links are kept in step with that parent through PreviousHeadOfficeCode, so those rules expect
' the object to sit inside a SupplierImportList.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation


Namespace Import

''' <summary>
''' Supplier record used by the import process. It is serializable so the CSLA data portal can move
''' it between client and server. It implements ISupplierRules so the shared CommonRules validators
''' can read it. It implements IExtendedProperty so its Id serves as the parent id of its extended
''' property list.
''' </summary>
<Serializable()> _
<ComponentModel.TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of SupplierImport)))> _
Public Class SupplierImport
    Inherits ImportBusinessBase(Of SupplierImport)

    Implements ISupplierRules, ExtendedProperties.IExtendedProperty

#Region " Business Methods "

#Region " Properties and Methods "


    ''' <summary>
    ''' Decides for each property whether it may be written, adding lock-outs on top of the base
    ''' answer. The withholding and voluntary checks run first and return False outright, so a
    ''' locked rate or threshold never reaches the later checks or the base call. Only Code,
    ''' TaxStatus and PurchaseLocation get their own cases; every other property falls through to
    ''' MyBase.CanWriteProperty.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        ' With no withholding method chosen, the withholding rate and both thresholds are
        ' read-only. Nothing is cached, so switching the method away from None makes them writable
        ' again on the next call.
        If WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.None Then

            If propertyName.Equals(_WithholdingAmountWithheldRateProperty.Name) OrElse
               propertyName.Equals(_WithholdingAmountWithheldMinimumThresholdProperty.Name) OrElse
               propertyName.Equals(_WithholdingAmountWithheldMaximumThresholdProperty.Name) Then

                Return False

            End If

        End If

        ' Same pattern for the voluntary amount: while VoluntaryAmountWithheldUsed is False, its
        ' rate and both thresholds cannot be written. New objects start with the flag False, so
        ' these three stay locked until the flag is set.
        If Not VoluntaryAmountWithheldUsed Then

            If propertyName.Equals(_VoluntaryAmountWithheldRateProperty.Name) OrElse
               propertyName.Equals(_VoluntaryAmountWithheldMinimumThresholdProperty.Name) OrElse
               propertyName.Equals(_VoluntaryAmountWithheldMaximumThresholdProperty.Name) Then

                Return False

            End If

        End If

        ' Code can be written only while it is Nothing, empty or whitespace. A fetched supplier
        ' arrives with its code loaded, so that code is fixed. A created object starts blank, so
        ' the importer can set it once; after that, a value such as "SUP01" locks it.
        If propertyName.Equals(_codeProperty.Name) Then

            Return String.IsNullOrWhiteSpace(Code)

        ElseIf propertyName.Equals(_TaxStatusProperty.Name) Then

            ' Tax status is writable only while no tax code is assigned. Once TaxCode holds any
            ' nonzero id, for example 3, the status is locked.
            Return TaxCode = 0

        ElseIf propertyName.Equals(_PurchaseLocationIdProperty.Name) Then
            'Location is a preferred value so changes if required by the control, but not if required by the user

            If Not LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                ' Without the inventory ledger maintenance module right, the purchase location is
                ' never writable. With that right, the decision falls to the base class.
                Return False
            End If

        End If

        ' Reached by properties without a case of their own, and by PurchaseLocation when the
        ' module right is present. Code and TaxStatus never get here, because their branches
        ' always return.
        Return MyBase.CanWriteProperty(propertyName)

    End Function


    ''' <summary>
    ''' Registers every validation rule and dependency for the object. CSLA runs lower priority
    ''' numbers first among rules on the same property. On HeadOfficeCode, that puts the priority-5
    ''' list maintenance ahead of the priority-6 validity check.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ' Base rules are added first, so this method only extends them.
        MyBase.AddBusinessRules()

        ' The same CountryIsRequired rule is attached to the country and to each of the other four
        ' physical address fields. Its result can therefore appear against any of the five.
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _physicalCountryProperty, 5)
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _physicalPostCodeProperty, 5)
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _physicalStateProperty, 5)
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _physicalStreetProperty, 5)
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _physicalSuburbProperty, 5)

        ' The postal address gets the same five registrations as the physical one.
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _postalCountryProperty, 5)
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _postalPostCodeProperty, 5)
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _postalStateProperty, 5)
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _postalStreetProperty, 5)
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CountryIsRequired, _postalSuburbProperty, 5)

        ' Changing the postal country re-runs the rules on postcode, state, street and suburb.
        ' Their CountryIsRequired results therefore refresh when only the country is edited.
        ValidationRules.AddDependentProperty(_postalCountryProperty, _postalPostCodeProperty)
        ValidationRules.AddDependentProperty(_postalCountryProperty, _postalStateProperty)
        ValidationRules.AddDependentProperty(_postalCountryProperty, _postalStreetProperty)
        ValidationRules.AddDependentProperty(_postalCountryProperty, _postalSuburbProperty)

        ' Same dependency for the physical address: a country change re-checks the other four
        ' physical fields.
        ValidationRules.AddDependentProperty(_physicalCountryProperty, _physicalPostCodeProperty)
        ValidationRules.AddDependentProperty(_physicalCountryProperty, _physicalStateProperty)
        ValidationRules.AddDependentProperty(_physicalCountryProperty, _physicalStreetProperty)
        ValidationRules.AddDependentProperty(_physicalCountryProperty, _physicalSuburbProperty)

        ' Rules registered as Of ISupplierRules are shared CommonRules validators. They read the
        ' object through the private interface members at the end of the class, not through its
        ' public properties.
        ValidationRules.AddRule(Of ISupplierRules)(AddressOf CommonRules.ValidSupplierGroup, _groupProperty, 5)

        ' Two rules on the tax number, both at priority 5. Both see the number through TaxNumber_,
        ' which trims it first.
        ValidationRules.AddRule(Of ISupplierRules)(AddressOf CommonRules.NoABNWarning, _taxNumberProperty, 5)
        ValidationRules.AddRule(Of ISupplierRules)(AddressOf CommonRules.CheckTaxNumber, _taxNumberProperty, 5)
        ValidationRules.AddRule(Of ISupplierRules)(AddressOf CommonRules.ValidSupplierAnalysisCode, _AnalysisCodeProperty, 5)

        ' ValidLocation is added with no type argument and no priority, unlike most rules here.
        ValidationRules.AddRule(AddressOf CommonRules.ValidLocation, _PurchaseLocationIdProperty)

        ' Reads the branch number through the BankBranchNumber interface member. Priority 10 is
        ' the highest used in this method.
        ValidationRules.AddRule(Of ISupplierRules)(AddressOf CommonRules.CheckBSB, _BankAccountBankBranchNumberProperty, 10)
        ' IBAN and SWIFT use CountryRules validators rather than CommonRules, and are registered
        ' without the ISupplierRules type argument.
        ValidationRules.AddRule(AddressOf CountryRules.ValidIBAN, _BankAccountIBANProperty, 5)
        ValidationRules.AddRule(AddressOf CountryRules.ValidSWIFT, _BankAccountSWIFTProperty, 5)

        ' A tax status change makes the two tax-number rules run again.
        ValidationRules.AddDependentProperty(_TaxStatusProperty, _taxNumberProperty)

        ' The back-to-back check is attached to Active, so it runs when the active flag changes,
        ' not when product links change.
        ValidationRules.AddRule(Of SupplierImport)(AddressOf SupplierBackToBackOrderingCheck, _ActiveProperty, 5)

        ' Priority 6 places this check after AddRemoveHeadOfficeList (priority 5) on the same
        ' property. The parent list has therefore already been updated with the new head office
        ' when this rule's branch and head-office lookups run.
        ValidationRules.AddRule(Of SupplierImport)(AddressOf CheckHeadOfficeIsValid, _HeadOfficeCodeProperty, 6)
        ' Maintains the parent list's head office pairs. It returns True on every path, so it
        ' never stops the later check.
        ValidationRules.AddRule(Of SupplierImport)(AddressOf AddRemoveHeadOfficeList, _HeadOfficeCodeProperty, 5)

        ' MinimumFreeFreightOrderIsValid and MinimumOrderIsValid test the same condition; each
        ' reports on its own property.
        ValidationRules.AddRule(Of SupplierImport)(AddressOf MinimumFreeFreightOrderIsValid, _MinimumFreeFreightOrderProperty, 5)

        ' The different priority only matters among rules on the same property, and these two
        ' rules sit on different properties.
        ValidationRules.AddRule(Of SupplierImport)(AddressOf MinimumOrderIsValid, _MinimumOrderProperty, 6)
        ' The True argument makes the dependency run both ways, so editing either amount re-runs
        ' the other's rule and both show or clear their error together. Example: MinimumOrder 500
        ' with MinimumFreeFreightOrder 300 breaks both rules; raising free freight to 600 clears
        ' both.
        ValidationRules.AddDependentProperty(_MinimumOrderProperty, _MinimumFreeFreightOrderProperty, True)

    End Sub


#End Region

#Region "Validations"

    ''' <summary>
    ''' Stops a supplier from being made inactive while a live back-to-back setup depends on it. The
    ''' database is queried only when the supplier is being set inactive; keeping it active or
    ''' making it active passes at once.
    ''' </summary>
    Private Shared Function SupplierBackToBackOrderingCheck(target As SupplierImport, e As Csla.Validation.RuleArgs) As Boolean

        ' RuleState is tested as a Boolean, so any nonzero rule state skips the database check and
        ' passes. The query runs only when RuleState is zero.
        If target.RuleState Then
            'Focus is on unique code
            Return True
        End If

        If Not target.Active Then
            ' The union checks two link tables. A row exists if this supplier is flagged as
            ' back-to-back supplier on an active product, or on an active structured product,
            ' whose back-to-back ordering method is nonzero. The same Id fills both placeholders.
            ' RecordExists only asks whether any row comes back, hence SELECT NULL.
            If ScalarCommand.RecordExists(String.Format("SELECT  NULL FROM [cr].[Supplier] S
										LEFT OUTER JOIN [ic].[ProductSupplier] PS On PS.SupplierId = S.SupplierId
										LEFT OUTER JOIN [ic].[Product] P On P.ProductId = PS.ProductId
										WHERE S.SupplierId = {0} And PS.IsBackToBackSupplier = 1 And P.BackToBackOrderingMethodId <> 0 And P.IsActive = 1
										UNION
										Select NULL FROM [cr].[Supplier] S
										LEFT OUTER JOIN [ic].[StructuredProductSupplier] PS On PS.SupplierId = S.SupplierId
										LEFT OUTER JOIN [ic].[StructuredProduct] P On P.StructuredProductId = PS.StructuredProductId
										WHERE S.SupplierId = {1} And PS.IsBackToBackSupplier = 1 And P.BackToBackOrderingMethodId <> 0 And P.IsActive = 1", target.Id, target.Id)) Then
                ' Error severity marks the object invalid while such links remain, so the inactive
                ' flag cannot go through unnoticed.
                e.Description = "Cannot set supplier to inactive as it is used for Back to back ordering."
                e.Severity = Csla.Validation.RuleSeverity.Error
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Keeps the parent SupplierImportList's head office pairs in step with this supplier, and acts
    ''' only in the update state. It removes the pair stored under the previous head office, adds
    ''' the pair for the current one, then records the current value as previous. Example: previous
    ''' 12 and new 15 removes (Id, 12), adds (Id, 15) and sets previous to 15. Clearing the head
    ''' office to 0 only removes.
    ''' </summary>
    Private Shared Function AddRemoveHeadOfficeList(target As SupplierImport, e As Csla.Validation.RuleArgs) As Boolean

        If target.RuleState = ValidationRuleState.OnUpdate Then

            'Check if Head Office has changed.....
            If target.PreviousHeadOfficeCode > 0 Then
                ' The parent must be a SupplierImportList; DirectCast throws InvalidCastException
                ' for any other parent type.
                DirectCast(target.Parent, SupplierImportList).RemoveHeadOffice(target.Id, target.PreviousHeadOfficeCode)
            End If

            If target.HeadOfficeCode > 0 Then
                DirectCast(target.Parent, SupplierImportList).AddHeadOffice(target.Id, target.HeadOfficeCode)
            End If

            ' With the baseline updated, a second run with no change removes and re-adds the same
            ' pair.
            target.PreviousHeadOfficeCode = target.HeadOfficeCode

        End If

        ' Always passes, since the method exists only for its effect on the parent list.
        Return True

    End Function

    ''' <summary>
    ''' Validates the chosen head office in four steps, stopping at the first failure. The head
    ''' office must not be the supplier itself and must not already be a branch. This supplier must
    ''' not already be a head office. The currencies must match. A zero HeadOfficeCode means no head
    ''' office and passes without any check.
    ''' </summary>
    Private Shared Function CheckHeadOfficeIsValid(target As SupplierImport, e As Csla.Validation.RuleArgs) As Boolean

        If target.HeadOfficeCode > 0 Then

            ' Example: supplier Id 40 with HeadOfficeCode 40 fails here, before any list or
            ' database lookup.
            If target.HeadOfficeCode = target.Id Then
                e.Description = "Head Office cannot be the same as Supplier."
                Return False
            End If

            ' Asks the parent list whether the chosen head office is itself recorded as a branch.
            ' The Boolean tells the list whether this is the update pass, in which
            ' AddRemoveHeadOfficeList has already registered this supplier's own pair.
            If DirectCast(target.Parent, SupplierImportList).IsBranchAccount(target.HeadOfficeCode, target.RuleState = ValidationRuleState.OnUpdate) Then
                e.Description = "Head Office is already set up as a Branch Office."
                Return False
            End If

            ' Mirror check: fails if the parent list already records this supplier as a head
            ' office of others.
            If DirectCast(target.Parent, SupplierImportList).IsHeadOfficeAccount(target.Id, target.RuleState = ValidationRuleState.OnUpdate) Then
                e.Description = "Supplier is already setup as a Head Office."
                Return False
            End If

            ' Builds the currency query from fixed names. It joins suppliers to their groups and
            ' looks for any row whose CurrencyId differs from this supplier's group currency. Such
            ' a row is either a branch of this supplier (HeadOfficeId = @SupplierId) or the chosen
            ' head office itself (SupplierId = @HeadOfficeId). Only constant names are formatted
            ' into the text; the ids are bound as parameters.
            Dim sql As String = String.Format("SELECT NULL
                                        FROM {0} C 
                                       INNER JOIN {1} CG 
                                          ON C.{2} = CG.{3} 
                                       WHERE ({4} = @SupplierId 
                                              OR {5} = @HeadOfficeId) 
                                         AND {6} <> @CurrencyId",
                                         "[cr].[Supplier]",
                                         "[cr].[SupplierGroup]",
                                         "GroupId",
                                         "SupplierGroupId",
                                         "HeadOfficeId",
                                         "SupplierId",
                                         "CurrencyId")

            ' Parameter names match the placeholders in the query text above.
            Dim params As New Dictionary(Of String, Object)
            params.Add("@SupplierId", target.Id)
            ' The currency to match comes from this supplier's group through the cached
            ' GroupDetails, not from the database row.
            params.Add("@CurrencyId", target.GroupDetails.Currency.Id)
            params.Add("@HeadOfficeId", target.HeadOfficeCode)

            ' Any matching row fails the rule. Example: this supplier's group currency is 1 and
            ' the head office's row has currency 2, so a row returns and the check fails. If every
            ' related row uses 1, none return.
            If ScalarCommand.RecordExists(sql, params) Then
                e.Description = "Supplier and Head Office cannot be of a different currency."
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Requires a nonzero free-freight threshold to be at least the minimum order. Zero means no
    ''' free-freight threshold and always passes.
    ''' </summary>
    Private Shared Function MinimumFreeFreightOrderIsValid(target As SupplierImport, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState Then
            'Focus is on unique code
            Return True
        End If

        ' Example: MinimumOrder 500 with MinimumFreeFreightOrder 300 fails; 500 with 500 passes;
        ' free freight 0 passes whatever the minimum order is.
        If target.MinimumFreeFreightOrder <> 0D AndAlso target.MinimumFreeFreightOrder < target.MinimumOrder Then
            e.Description = String.Format("Minimum free freight order must be greater than or equal to minimum order of {0}.", target.MinimumOrder)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same test as MinimumFreeFreightOrderIsValid, reported on MinimumOrder with the free-freight
    ''' figure in the message.
    ''' </summary>
    Private Shared Function MinimumOrderIsValid(target As SupplierImport, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState Then
            'Focus is on unique code
            Return True
        End If

        ' The condition matches the free-freight rule exactly. When both rules run with RuleState
        ' zero, both properties are broken or both are clear for any pair of values.
        If target.MinimumFreeFreightOrder <> 0D AndAlso target.MinimumFreeFreightOrder < target.MinimumOrder Then
            e.Description = String.Format("Minimum order must be less than or equal to minimum free freight order of {0}.", target.MinimumFreeFreightOrder)
            Return False
        End If

        Return True

    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Loads a supplier by code through the data portal, which ends in DataPortal_Fetch. An unknown
    ''' code returns a new object rather than Nothing or an error.
    ''' </summary>
    Public Shared Function GetSupplier(Code As String) As SupplierImport

        ' SingleCriteria carries the code string as its Value, which DataPortal_Fetch binds to the
        ' query.
        Return DataPortal.Fetch(Of SupplierImport)(New SingleCriteria(Of SupplierImport, String)(Code))

    End Function

    ''' <summary>
    ''' Reads one row of the supplier export view for the criteria code and copies each column into
    ''' its property with LoadProperty. LoadProperty bypasses CanWriteProperty and rule checks, so
    ''' locks such as the Code lock do not block loading.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of SupplierImport, String))

        ' The connection, command and reader all sit in Using blocks, so they are disposed even
        ' when a parse below throws.
        Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = connection.Connection.CreateCommand
                command.CommandType = CommandType.Text

                ' Table and column names are formatted in as constants; the code itself travels as
                ' the @Code parameter.
                command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Code",
                                                     "[cr].[SupplierExport]",
                                                     "Code")

                command.Parameters.AddWithValue("@Code", criteria.Value)

                Using reader = New ExtendedSafeDataReader(command.ExecuteReader)

                    ' Only the first row is read; any further rows with the same code are ignored.
                    If reader.Read Then

                        With reader

                            ' Id is loaded first because the extended property list at the end of
                            ' this block is fetched with Id.
                            LoadProperty(_IdProperty, .GetInteger("SupplierId"))
                            LoadProperty(_codeProperty, .GetString("Code"))
                            LoadProperty(_nameProperty, .GetString("Name"))
                            ' HeadOfficeId is loaded twice, as the current head office and as the
                            ' previous one. AddRemoveHeadOfficeList therefore starts with no
                            ' difference between them, and on an update pass its removal targets
                            ' the head office stored in the database.
                            LoadProperty(_HeadOfficeCodeProperty, .GetInteger("HeadOfficeId"))
                            LoadProperty(_PreviousHeadOfficeCodeProperty, .GetInteger("HeadOfficeId"))
                            LoadProperty(_tradingNameProperty, .GetString("TradingName"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_groupProperty, .GetInteger("SupplierGroupId"))
                            LoadProperty(_sortCodeProperty, .GetInteger("SortCodeId"))
                            LoadProperty(_taxNumberProperty, .GetString("TaxNumber"))
                            LoadProperty(_ReferenceNumberRequiredProperty, .GetBoolean("ReferenceNumberRequired"))
                            ' Enum columns here are read by id through GetEnum, whereas the output
                            ' methods further down are stored as text.
                            LoadProperty(_accountingMethod, .GetEnum(Of AccountingMethod)("AccountingMethodId"))
                            LoadProperty(_tradingTermProperty, .GetInteger("TradingTermId"))
                            LoadProperty(_creditLimitProperty, .GetDecimal("CreditLimit"))
                            LoadProperty(_promptPaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                            LoadProperty(_promptPaymentTextProperty, .GetString("PromptPaymentText"))
                            LoadProperty(_VoluntaryAmountWithheldUsedProperty, .GetBoolean("VoluntaryUsed"))
                            LoadProperty(_VoluntaryAmountWithheldRateProperty, .GetDecimal("VoluntaryRate"))
                            LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                            LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))
                            LoadProperty(_WithholdingAmountWithheldMethodProperty, .GetEnum(Of WithholdingAmountWithheldMethod)("WithholdingAmountWithheldMethodId"))
                            LoadProperty(_WithholdingAmountWithheldRateProperty, .GetDecimal("WithholdingRate"))
                            LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                            LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))
                            LoadProperty(_MinimumOrderProperty, .GetDecimal("MinimumOrder"))
                            LoadProperty(_MinimumFreeFreightOrderProperty, .GetDecimal("MinimumFreeFreightOrder"))
                            LoadProperty(_telephone1Property, .GetString("Telephone1"))
                            LoadProperty(_telephone2Property, .GetString("Telephone2"))
                            LoadProperty(_faxProperty, .GetString("Fax"))
                            LoadProperty(_emailProperty, .GetString("Email"))
                            LoadProperty(_websiteProperty, .GetString("Website"))
                            LoadProperty(_outlookFolderProperty, .GetString("OutlookFolder"))
                            LoadProperty(_documentFolderProperty, .GetString("DocumentFolder"))
                            LoadProperty(_remarksProperty, .GetString("Remarks"))
                            LoadProperty(_notesProperty, .GetString("Notes"))
                            LoadProperty(_postalStreetProperty, .GetString("PostalStreet"))
                            LoadProperty(_postalSuburbProperty, .GetString("PostalSuburb"))
                            LoadProperty(_postalStateProperty, .GetString("PostalState"))
                            LoadProperty(_postalPostCodeProperty, .GetString("PostalPostCode"))
                            LoadProperty(_postalCountryProperty, .GetString("PostalCountry"))

                            LoadProperty(_physicalStreetProperty, .GetString("PhysicalStreet"))
                            LoadProperty(_physicalSuburbProperty, .GetString("PhysicalSuburb"))
                            LoadProperty(_physicalStateProperty, .GetString("PhysicalState"))
                            LoadProperty(_physicalPostCodeProperty, .GetString("PhysicalPostCode"))
                            LoadProperty(_physicalCountryProperty, .GetString("PhysicalCountry"))

                            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                            LoadProperty(_PurchaseLocationIdProperty, .GetInteger("PurchaseLocationId"))

                            ' TaxStatus and TaxCode are both loaded; a nonzero TaxCode locks
                            ' TaxStatus in CanWriteProperty.
                            LoadProperty(_TaxStatusProperty, .GetEnum(Of SupplierTaxStatus)("TaxStatusId"))
                            LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                            LoadProperty(_DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))

                            LoadProperty(_BlockInvoicePaymentsProperty, .GetBoolean("BlockInvoicePayments"))

                            ' Each output method column holds text that becomes an enum member
                            ' name once its spaces are removed. For example, a stored "Two Words"
                            ' is parsed as "TwoWords". Enum.Parse is called without ignoreCase, so
                            ' the casing must match a member exactly. Any text that matches no
                            ' member throws and aborts the whole fetch.
                            LoadProperty(_PurchaseRequisitionOutputMethodProperty, CType([Enum].Parse(GetType(DocumentOutputMethod), reader.GetString("PurchaseRequisitionOutputMethod").Replace(" ", "")), DocumentOutputMethod))
                            LoadProperty(_PurchaseOrderOutputMethodProperty, CType([Enum].Parse(GetType(DocumentOutputMethod), reader.GetString("PurchaseOrderOutputMethod").Replace(" ", "")), DocumentOutputMethod))
                            LoadProperty(_PurchaseDeliveryOutputMethodProperty, CType([Enum].Parse(GetType(DocumentOutputMethod), reader.GetString("PurchaseDeliveryOutputMethod").Replace(" ", "")), DocumentOutputMethod))
                            LoadProperty(_PurchaseInvoiceOutputMethodProperty, CType([Enum].Parse(GetType(DocumentOutputMethod), reader.GetString("PurchaseInvoiceOutputMethod").Replace(" ", "")), DocumentOutputMethod))
                            LoadProperty(_PurchaseReturnOutputMethodProperty, CType([Enum].Parse(GetType(DocumentOutputMethod), reader.GetString("PurchaseReturnOutputMethod").Replace(" ", "")), DocumentOutputMethod))
                            LoadProperty(_PurchaseCreditOutputMethodProperty, CType([Enum].Parse(GetType(DocumentOutputMethod), reader.GetString("PurchaseCreditOutputMethod").Replace(" ", "")), DocumentOutputMethod))
                            LoadProperty(_PaymentOutputMethodProperty, CType([Enum].Parse(GetType(DocumentOutputMethod), reader.GetString("PaymentOutputMethod").Replace(" ", "")), DocumentOutputMethod))
                            LoadProperty(_ReceiptOutputMethodProperty, CType([Enum].Parse(GetType(DocumentOutputMethod), reader.GetString("ReceiptOutputMethod").Replace(" ", "")), DocumentOutputMethod))


                            LoadProperty(_BankAccoutBankNameProperty, .GetString("BankAccountBankName"))
                            LoadProperty(_BankAccountBranchNameProperty, .GetString("BankAccountBranchName"))
                            LoadProperty(_BankAccountBankBranchNumberProperty, .GetString("BankAccountBankBranchNumber"))
                            LoadProperty(_BankAccountAccountNameProperty, .GetString("BankAccountAccountName"))
                            LoadProperty(_BankAccountAccountNumberProperty, .GetString("BankAccountAccountNumber"))
                            LoadProperty(_BankAccountPayeeReferenceProperty, .GetString("BankAccountPayeeReference"))
                            LoadProperty(_BankAccountIBANProperty, .GetString("IBAN"))
                            LoadProperty(_BankAccountSWIFTProperty, .GetString("SWIFT"))

                            ' Passes "Supplier" and the Id loaded above to
                            ' ExtendedPropertyList.GetList; a created object passes 0 instead.
                            LoadProperty(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList("Supplier", Id))

                            ' Audit values are assigned straight to fields, not through
                            ' LoadProperty.
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")

                        End With

                    Else
                        ' Value not found
                        DataPortal_Create()
                        ' Rules run as soon as the defaults are loaded, so the new object starts
                        ' with its broken rules known. The requested code is not copied into the
                        ' new object, so Code stays blank and therefore writable.
                        CheckRules()
                    End If

                End Using

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Builds a new supplier with a fresh id and default values; DataPortal_Fetch calls it when the
    ''' code is not found. Values go in through LoadProperty, so setting the defaults neither
    ''' triggers rules nor hits the write locks.
    ''' </summary>
    Private Overloads Sub DataPortal_Create()

        ' GetNextId supplies the id at once, so rules that compare Id, such as the head office
        ' check, already have a value before any save.
        LoadProperty(_IdProperty, GetNextId())

        LoadProperty(_ActiveProperty, True)

        LoadProperty(_creditLimitProperty, 0)
        ' Trading term, prompt payment and withholding defaults come from the shared Defaults.CR
        ' settings, not from constants in this class.
        LoadProperty(_tradingTermProperty, Defaults.CR.TradingTerm)
        LoadProperty(_accountingMethod, AccountingMethod.OpenItem)
        LoadProperty(_ReferenceNumberRequiredProperty, True)
        LoadProperty(_promptPaymentDiscountProperty, Defaults.CR.PromptPaymentDiscount)
        LoadProperty(_promptPaymentTextProperty, Defaults.CR.PromptPaymentText)
        ' New suppliers default to Taxable, and TaxCode is left at zero, so the status stays
        ' writable.
        LoadProperty(_TaxStatusProperty, SupplierTaxStatus.Taxable)
        ' Voluntary fields start unused with zero values, which keeps them locked by
        ' CanWriteProperty until VoluntaryAmountWithheldUsed is set.
        LoadProperty(_VoluntaryAmountWithheldUsedProperty, False)
        LoadProperty(_VoluntaryAmountWithheldRateProperty, 0)
        LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, 0)
        LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, 0)
        ' If the default withholding method is None, the three withholding values loaded next are
        ' read-only at once.
        LoadProperty(_WithholdingAmountWithheldMethodProperty, Defaults.CR.WithholdingAmountWithheldMethod)
        LoadProperty(_WithholdingAmountWithheldRateProperty, Defaults.CR.WithholdingAmountWithheldRate)
        LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, Defaults.CR.WithholdingAmountWithheldMinimumThreshold)
        LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, Defaults.CR.WithholdingAmountWithheldMaximumThreshold)

        ' Extended properties are requested with parent id 0 because no saved supplier row exists
        ' yet.
        LoadProperty(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList("Supplier", 0))

        ' Base creation runs after the properties are loaded. MarkNew then flags the object as
        ' new, so a later save inserts it.
        MyBase.DataPortal_Create()
        Me.MarkNew()

    End Sub

#End Region

#End Region

#Region " Properties "

#Region " Data Elements "

    ''' <summary>
    ''' Read-only from outside; only LoadProperty in fetch or create sets it. It also implements
    ''' IExtendedProperty.ParentID, so the same value keys the extended property list.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.Id)
    Public Overrides ReadOnly Property Id() As Int32 Implements ExtendedProperties.IExtendedProperty.ParentID
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Code is required for both new and updated rows and capped at 25 characters. Once it is set,
    ''' CanWriteProperty blocks further writes.
    ''' </summary>
    Private Shared ReadOnly _codeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Code)

    <RequiredForNew()>
    <RequiredForUpdate()>
    <ImportProperty("@Code")>
    <StringLength(25)>
    Public Property Code() As String
        Get
            Return GetProperty(_codeProperty)
        End Get
        Set(value As String)
            SetProperty(_codeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _nameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Name)
    <ImportProperty("@Name")>
    <RequiredForNew()>
    <StringLength(50)>
    Public Property Name() As String
        Get
            Return GetProperty(_nameProperty)
        End Get
        Set(value As String)
            SetProperty(_nameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _tradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TradingName)
    <ImportProperty("@TradingName")>
    <StringLength(75)>
    Public Property TradingName() As String
        Get
            Return GetProperty(_tradingNameProperty)
        End Get
        Set(value As String)
            SetProperty(_tradingNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Changing Active triggers SupplierBackToBackOrderingCheck. DataPortal_Create defaults it to
    ''' True.
    ''' </summary>
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Active)
    <ImportProperty("@IsActive")>
    <RequiredForNew()>
    Public Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The group id drives GroupDetails, whose currency the head office rule compares against
    ''' related suppliers.
    ''' </summary>
    Private Shared ReadOnly _groupProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.Group)
    <ImportProperty("@GroupId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSupplierGroupLookUpEdit")>
    <RequiredForNew()>
    Public Property Group() As Int32
        Get
            Return GetProperty(_groupProperty)
        End Get
        Set(value As Int32)
            SetProperty(_groupProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The sort code lookup is configured with a FilterBy of SortCodeFilterType.Supplier.
    ''' </summary>
    Private Shared ReadOnly _sortCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.SortCode)
    <ImportProperty("@SortCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSortCodeLookUpEdit", "FilterBy", SortCodeFilterType.Supplier)>
    Public Property SortCode() As Int32
        Get
            Return GetProperty(_sortCodeProperty)
        End Get
        Set(value As Int32)
            SetProperty(_sortCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Checked by two shared rules and re-checked when TaxStatus changes; those rules see it
    ''' trimmed through TaxNumber_.
    ''' </summary>
    Private Shared ReadOnly _taxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxNumber)
    <ImportProperty("@TaxNumber")>
    <StringLength(25)>
    Public Property TaxNumber() As String
        Get
            Return GetProperty(_taxNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_taxNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ReferenceNumberRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.ReferenceNumberRequired)
    <ImportProperty("@ReferenceNumberRequired")>
    Public Property ReferenceNumberRequired() As Boolean
        Get
            Return GetProperty(_ReferenceNumberRequiredProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ReferenceNumberRequiredProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to AccountingMethod.OpenItem for a new supplier; the import editor lists the
    ''' AccountingMethod enum.
    ''' </summary>
    Private Shared ReadOnly _accountingMethod As PropertyInfo(Of AccountingMethod) = RegisterProperty(Of AccountingMethod)(Function(p) p.AccountingMethod)
    <ImportProperty("@AccountingMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(AccountingMethod))>
    <RequiredForNew()>
    Public Property AccountingMethod() As AccountingMethod
        Get
            Return GetProperty(_accountingMethod)
        End Get
        Set(value As AccountingMethod)
            SetProperty(_accountingMethod, value)
        End Set
    End Property

    Private Shared ReadOnly _tradingTermProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.TradingTerm)
    <ImportProperty("@TradingTermId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTradingTermLookUpEdit")>
    <RequiredForNew()>
    Public Property TradingTerm() As Int32
        Get
            Return GetProperty(_tradingTermProperty)
        End Get
        Set(value As Int32)
            SetProperty(_tradingTermProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The Range attribute bounds it from 0 to 100000000; new suppliers start at 0.
    ''' </summary>
    Private Shared ReadOnly _creditLimitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.CreditLimit)
    <ImportProperty("@CreditLimit")>
    <Range(0, 100000000)>
    Public Property CreditLimit() As Decimal
        Get
            Return GetProperty(_creditLimitProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_creditLimitProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Carries PositiveRange(100), as do the voluntary and withholding rates.
    ''' </summary>
    Private Shared ReadOnly _promptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.PromptPaymentDiscount)
    <ImportProperty("@PromptPaymentDiscount")>
    <PositiveRange(100)>
    Public Property PromptPaymentDiscount() As Decimal
        Get
            Return GetProperty(_promptPaymentDiscountProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_promptPaymentDiscountProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _promptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PromptPaymentText)
    <ImportProperty("@PromptPaymentText")>
    <StringLength(50)>
    Public Property PromptPaymentText() As String
        Get
            Return GetProperty(_promptPaymentTextProperty)
        End Get
        Set(value As String)
            SetProperty(_promptPaymentTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gate for the three voluntary fields that follow: while it is False, CanWriteProperty rejects
    ''' writes to them.
    ''' </summary>
    Private Shared ReadOnly _VoluntaryAmountWithheldUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.VoluntaryAmountWithheldUsed)
    <RequiredForNew()>
    <ImportProperty("@VoluntaryUsed")>
    Public Property VoluntaryAmountWithheldUsed() As Boolean
        Get
            Return GetProperty(_VoluntaryAmountWithheldUsedProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_VoluntaryAmountWithheldUsedProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _VoluntaryAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.VoluntaryAmountWithheldRate)
    <ImportProperty("@VoluntaryRate")>
    <PositiveRange(100)>
    Public Property VoluntaryAmountWithheldRate() As Decimal
        Get
            Return GetProperty(_VoluntaryAmountWithheldRateProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_VoluntaryAmountWithheldRateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _VoluntaryAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.VoluntaryAmountWithheldMinimumThreshold)
    <ImportProperty("@VoluntaryMinimumThreshold")>
    <PositiveRange()>
    Public Property VoluntaryAmountWithheldMinimumThreshold() As Decimal
        Get
            Return GetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _VoluntaryAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.VoluntaryAmountWithheldMaximumThreshold)
    <ImportProperty("@VoluntaryMaximumThreshold")>
    <PositiveRange()>
    Public Property VoluntaryAmountWithheldMaximumThreshold() As Decimal
        Get
            Return GetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gate for the three withholding fields that follow: while the method is None,
    ''' CanWriteProperty rejects writes to them.
    ''' </summary>
    Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of WithholdingAmountWithheldMethod) = RegisterProperty(Of WithholdingAmountWithheldMethod)(Function(p) p.WithholdingAmountWithheldMethod)
    <RequiredForNew()>
    <ImportProperty("@WithholdingMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(WithholdingAmountWithheldMethod))>
    Public Property WithholdingAmountWithheldMethod() As WithholdingAmountWithheldMethod
        Get
            Return GetProperty(_WithholdingAmountWithheldMethodProperty)
        End Get
        Set(value As WithholdingAmountWithheldMethod)
            SetProperty(_WithholdingAmountWithheldMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.WithholdingAmountWithheldRate)
    <ImportProperty("@WithholdingRate")>
    <PositiveRange(100)>
    Public Property WithholdingAmountWithheldRate() As Decimal
        Get
            Return GetProperty(_WithholdingAmountWithheldRateProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_WithholdingAmountWithheldRateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.WithholdingAmountWithheldMinimumThreshold)
    <ImportProperty("@WithholdingMinimumThreshold")>
    <PositiveRange()>
    Public Property WithholdingAmountWithheldMinimumThreshold() As Decimal
        Get
            Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_WithholdingAmountWithheldMinimumThresholdProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.WithholdingAmountWithheldMaximumThreshold)
    <ImportProperty("@WithholdingMaximumThreshold")>
    <PositiveRange()>
    Public Property WithholdingAmountWithheldMaximumThreshold() As Decimal
        Get
            Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_WithholdingAmountWithheldMaximumThresholdProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _telephone1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Telephone1)
    <ImportProperty("@Telephone1")>
    <StringLength(25)>
    Public Property Telephone1() As String
        Get
            Return GetProperty(_telephone1Property)
        End Get
        Set(value As String)
            SetProperty(_telephone1Property, value)
        End Set
    End Property

    Private Shared ReadOnly _telephone2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Telephone2)
    <ImportProperty("@Telephone2")>
    <StringLength(25)>
    Public Property Telephone2() As String
        Get
            Return GetProperty(_telephone2Property)
        End Get
        Set(value As String)
            SetProperty(_telephone2Property, value)
        End Set
    End Property

    Private Shared ReadOnly _faxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Fax)
    <ImportProperty("@Fax")>
    <StringLength(25)>
    Public Property Fax() As String
        Get
            Return GetProperty(_faxProperty)
        End Get
        Set(value As String)
            SetProperty(_faxProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Checked against the shared RegExPatterns.Email pattern and capped at 100 characters.
    ''' </summary>
    Private Shared ReadOnly _emailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Email)
    <ImportProperty("@Email")>
    <RegularExpression(RegExPatterns.Email)>
    <StringLength(100)>
    Public Property Email() As String
        Get
            Return GetProperty(_emailProperty)
        End Get
        Set(value As String)
            SetProperty(_emailProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _websiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Website)
    <ImportProperty("@Website")>
    <StringLength(100)>
    Public Property Website() As String
        Get
            Return GetProperty(_websiteProperty)
        End Get
        Set(value As String)
            SetProperty(_websiteProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _outlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.OutlookFolder)
    <ImportProperty("@OutlookFolder")>
    <StringLength(255)>
    Public Property OutlookFolder() As String
        Get
            Return GetProperty(_outlookFolderProperty)
        End Get
        Set(value As String)
            SetProperty(_outlookFolderProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _documentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.DocumentFolder)
    <ImportProperty("@DocumentFolder")>
    <StringLength(255)>
    Public Property DocumentFolder() As String
        Get
            Return GetProperty(_documentFolderProperty)
        End Get
        Set(value As String)
            SetProperty(_documentFolderProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The very large length limit is paired with WarnPossibleTruncation, as on Notes.
    ''' </summary>
    Private Shared ReadOnly _remarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Remarks)
    <ImportProperty("@Remarks")>
    <StringLength(32767)>
    <WarnPossibleTruncation()>
    Public Property Remarks() As String
        Get
            Return GetProperty(_remarksProperty)
        End Get
        Set(value As String)
            SetProperty(_remarksProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)
    <ImportProperty("@Notes")>
    <StringLength(32767)>
    <WarnPossibleTruncation()>
    Public Property Notes() As String
        Get
            Return GetProperty(_notesProperty)
        End Get
        Set(value As String)
            SetProperty(_notesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each postal and physical address field carries CountryIsRequired, is re-checked when its
    ''' country changes, and is marked Secondary in its import attribute.
    ''' </summary>
    Private Shared ReadOnly _postalStreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PostalStreet)
    <ImportProperty("@PostalStreet", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(255)>
    Public Property PostalStreet() As String
        Get
            Return GetProperty(_postalStreetProperty)
        End Get
        Set(value As String)
            SetProperty(_postalStreetProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _postalSuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PostalSuburb)
    <ImportProperty("@PostalSuburb", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(100)>
    Public Property PostalSuburb() As String
        Get
            Return GetProperty(_postalSuburbProperty)
        End Get
        Set(value As String)
            SetProperty(_postalSuburbProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _postalStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PostalState)
    <ImportProperty("@PostalState", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(50)>
    Public Property PostalState() As String
        Get
            Return GetProperty(_postalStateProperty)
        End Get
        Set(value As String)
            SetProperty(_postalStateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _postalPostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PostalPostCode)
    <ImportProperty("@PostalPostCode", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(25)>
    Public Property PostalPostCode() As String
        Get
            Return GetProperty(_postalPostCodeProperty)
        End Get
        Set(value As String)
            SetProperty(_postalPostCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _postalCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PostalCountry)
    <ImportProperty("@PostalCountry", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(50)>
    Public Property PostalCountry() As String
        Get
            Return GetProperty(_postalCountryProperty)
        End Get
        Set(value As String)
            SetProperty(_postalCountryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _physicalStreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PhysicalStreet)
    <ImportProperty("@PhysicalStreet", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(255)>
    Public Property PhysicalStreet() As String
        Get
            Return GetProperty(_physicalStreetProperty)
        End Get
        Set(value As String)
            SetProperty(_physicalStreetProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _physicalSuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PhysicalSuburb)
    <ImportProperty("@PhysicalSuburb", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(100)>
    Public Property PhysicalSuburb() As String
        Get
            Return GetProperty(_physicalSuburbProperty)
        End Get
        Set(value As String)
            SetProperty(_physicalSuburbProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _physicalStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PhysicalState)
    <ImportProperty("@PhysicalState", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(50)>
    Public Property PhysicalState() As String
        Get
            Return GetProperty(_physicalStateProperty)
        End Get
        Set(value As String)
            SetProperty(_physicalStateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _physicalPostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PhysicalPostCode)
    <ImportProperty("@PhysicalPostCode", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(25)>
    Public Property PhysicalPostCode() As String
        Get
            Return GetProperty(_physicalPostCodeProperty)
        End Get
        Set(value As String)
            SetProperty(_physicalPostCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _physicalCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PhysicalCountry)
    <ImportProperty("@PhysicalCountry", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(50)>
    Public Property PhysicalCountry() As String
        Get
            Return GetProperty(_physicalCountryProperty)
        End Get
        Set(value As String)
            SetProperty(_physicalCountryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.AnalysisCode)
    <ImportProperty("@AnalysisCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemAnalysisCodeLookUpEdit", "FilterBy", AnalysisCodeFilterType.SuppliersActive)>
    Public Property AnalysisCode() As Int32
        Get
            Return GetProperty(_AnalysisCodeProperty)
        End Get
        Set(value As Int32)
            SetProperty(_AnalysisCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The public name is PurchaseLocation, while the PropertyInfo field and the import parameter
    ''' use PurchaseLocationId. All three refer to the same value, which is also the key for
    ''' PurchaseLocationDetails.
    ''' </summary>
    Private Shared ReadOnly _PurchaseLocationIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.PurchaseLocation)
    <ImportProperty("@PurchaseLocationId", "Calvefen.Vision.WinUI.Controls.RepositoryItemLocationLookUpEdit")>
    Public Property PurchaseLocation() As Int32
        Get
            Return GetProperty(_PurchaseLocationIdProperty)
        End Get
        Set(value As Int32)
            SetProperty(_PurchaseLocationIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Writable only while TaxCode is zero; a change re-runs the tax number rules.
    ''' </summary>
    Private Shared ReadOnly _TaxStatusProperty As PropertyInfo(Of SupplierTaxStatus) = RegisterProperty(Of SupplierTaxStatus)(Function(p) p.TaxStatus)
    <ImportProperty("@TaxStatusId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(SupplierTaxStatus))>
    Public Property TaxStatus() As SupplierTaxStatus
        Get
            Return GetProperty(_TaxStatusProperty)
        End Get
        Set(value As SupplierTaxStatus)
            SetProperty(_TaxStatusProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Any nonzero value locks TaxStatus; the same value is the key for TaxCodeDetails.
    ''' </summary>
    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.TaxCode)
    <ImportProperty("@TaxCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTaxCodeLookUpEdit")>
    Public Property TaxCode() As Int32
        Get
            Return GetProperty(_TaxCodeProperty)
        End Get
        Set(value As Int32)
            SetProperty(_TaxCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DeliveryInstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.DeliveryInstructions)
    <ImportProperty("@DeliveryInstructions")>
    <StringLength(255)>
    Public Property DeliveryInstructions() As String
        Get
            Return GetProperty(_DeliveryInstructionsProperty)
        End Get
        Set(value As String)
            SetProperty(_DeliveryInstructionsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BlockInvoicePaymentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.BlockInvoicePayments)
    <ImportProperty("@BlockInvoicePayments")>
    Public Property BlockInvoicePayments() As Boolean
        Get
            Return GetProperty(_BlockInvoicePaymentsProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_BlockInvoicePaymentsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Id of another supplier acting as head office, with 0 meaning none. Rules compare it with Id,
    ''' check it against the parent list and the database, and keep the parent list in step.
    ''' </summary>
    Private Shared ReadOnly _HeadOfficeCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.HeadOfficeCode)
    <ImportProperty("@HeadOfficeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSupplierLookUpEdit")>
    Public Property HeadOfficeCode() As Int32
        Get
            Return GetProperty(_HeadOfficeCodeProperty)
        End Get
        Set(value As Int32)
            SetProperty(_HeadOfficeCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The last head office registered with the parent list. It is set equal to HeadOfficeCode on
    ''' fetch and after each update pass of AddRemoveHeadOfficeList. Unlike the fields around it, it
    ''' carries no ImportProperty attribute.
    ''' </summary>
    Private Shared ReadOnly _PreviousHeadOfficeCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.PreviousHeadOfficeCode)
    Public Property PreviousHeadOfficeCode() As Int32
        Get
            Return GetProperty(_PreviousHeadOfficeCodeProperty)
        End Get
        Set(value As Int32)
            SetProperty(_PreviousHeadOfficeCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Two rules compare it with MinimumFreeFreightOrder: a nonzero free-freight value must not
    ''' fall below it.
    ''' </summary>
    Private Shared ReadOnly _MinimumOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.MinimumOrder)
    <ImportProperty("@MinimumOrder")>
    <PositiveRange()>
    Public Property MinimumOrder() As Decimal
        Get
            Return GetProperty(_MinimumOrderProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_MinimumOrderProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _MinimumFreeFreightOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.MinimumFreeFreightOrder)
    <ImportProperty("@MinimumFreeFreightOrder")>
    <PositiveRange()>
    Public Property MinimumFreeFreightOrder() As Decimal
        Get
            Return GetProperty(_MinimumFreeFreightOrderProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_MinimumFreeFreightOrderProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The eight output method properties are stored as text in the export view. On fetch they are
    ''' parsed back to DocumentOutputMethod after their spaces are removed.
    ''' </summary>
    Private Shared ReadOnly _PurchaseRequisitionOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(p) p.PurchaseRequisitionOutputMethod)
    <ImportProperty("@PurchaseRequisitionOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseRequisitionOutputMethod() As DocumentOutputMethod
        Get
            Return GetProperty(_PurchaseRequisitionOutputMethodProperty)
        End Get
        Set(value As DocumentOutputMethod)
            SetProperty(_PurchaseRequisitionOutputMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PurchaseOrderOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(p) p.PurchaseOrderOutputMethod)
    <ImportProperty("@PurchaseOrderOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseOrderOutputMethod() As DocumentOutputMethod
        Get
            Return GetProperty(_PurchaseOrderOutputMethodProperty)
        End Get
        Set(value As DocumentOutputMethod)
            SetProperty(_PurchaseOrderOutputMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PurchaseDeliveryOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(p) p.PurchaseDeliveryOutputMethod)
    <ImportProperty("@PurchaseDeliveryOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseDeliveryOutputMethod() As DocumentOutputMethod
        Get
            Return GetProperty(_PurchaseDeliveryOutputMethodProperty)
        End Get
        Set(value As DocumentOutputMethod)
            SetProperty(_PurchaseDeliveryOutputMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PurchaseInvoiceOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(p) p.PurchaseInvoiceOutputMethod)
    <ImportProperty("@PurchaseInvoiceOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseInvoiceOutputMethod() As DocumentOutputMethod
        Get
            Return GetProperty(_PurchaseInvoiceOutputMethodProperty)
        End Get
        Set(value As DocumentOutputMethod)
            SetProperty(_PurchaseInvoiceOutputMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PurchaseReturnOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(p) p.PurchaseReturnOutputMethod)
    <ImportProperty("@PurchaseReturnOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseReturnOutputMethod() As DocumentOutputMethod
        Get
            Return GetProperty(_PurchaseReturnOutputMethodProperty)
        End Get
        Set(value As DocumentOutputMethod)
            SetProperty(_PurchaseReturnOutputMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PurchaseCreditOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(p) p.PurchaseCreditOutputMethod)
    <ImportProperty("@PurchaseCreditOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PurchaseCreditOutputMethod() As DocumentOutputMethod
        Get
            Return GetProperty(_PurchaseCreditOutputMethodProperty)
        End Get
        Set(value As DocumentOutputMethod)
            SetProperty(_PurchaseCreditOutputMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PaymentOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(p) p.PaymentOutputMethod)
    <ImportProperty("@PaymentOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property PaymentOutputMethod() As DocumentOutputMethod
        Get
            Return GetProperty(_PaymentOutputMethodProperty)
        End Get
        Set(value As DocumentOutputMethod)
            SetProperty(_PaymentOutputMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ReceiptOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(p) p.ReceiptOutputMethod)
    <ImportProperty("@ReceiptOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary)>
    Public Property ReceiptOutputMethod() As DocumentOutputMethod
        Get
            Return GetProperty(_ReceiptOutputMethodProperty)
        End Get
        Set(value As DocumentOutputMethod)
            SetProperty(_ReceiptOutputMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankAccoutBankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountBankName)
    <ImportProperty("@BankName", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(50)>
    Public Property BankAccountBankName() As String
        Get
            Return GetProperty(_BankAccoutBankNameProperty)
        End Get
        Set(value As String)
            SetProperty(_BankAccoutBankNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankAccountBranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountBranchName)
    <ImportProperty("@BranchName", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(50)>
    Public Property BankAccountBranchName() As String
        Get
            Return GetProperty(_BankAccountBranchNameProperty)
        End Get
        Set(value As String)
            SetProperty(_BankAccountBranchNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountBankBranchNumber)
    <ImportProperty("@BankBranchNumber", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(25)>
    Public Property BankAccountBankBranchNumber() As String
        Get
            Return GetProperty(_BankAccountBankBranchNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_BankAccountBankBranchNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankAccountAccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountAccountName)
    <ImportProperty("@AccountName", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(50)>
    Public Property BankAccountAccountName() As String
        Get
            Return GetProperty(_BankAccountAccountNameProperty)
        End Get
        Set(value As String)
            SetProperty(_BankAccountAccountNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountAccountNumber)
    <ImportProperty("@AccountNumber", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(50)>
    <RegularExpression(RegExPatterns.AccountNumber)>
    Public Property BankAccountAccountNumber() As String
        Get
            Return GetProperty(_BankAccountAccountNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_BankAccountAccountNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankAccountPayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountPayeeReference)
    <ImportProperty("@PayeeReference", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(25)>
    Public Property BankAccountPayeeReference() As String
        Get
            Return GetProperty(_BankAccountPayeeReferenceProperty)
        End Get
        Set(value As String)
            SetProperty(_BankAccountPayeeReferenceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Capped at 34 characters and checked by CountryRules.ValidIBAN.
    ''' </summary>
    Private Shared ReadOnly _BankAccountIBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountIBAN)
    <ImportProperty("@IBAN", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(34)>
    Public Property BankAccountIBAN() As String
        Get
            Return GetProperty(_BankAccountIBANProperty)
        End Get
        Set(value As String)
            SetProperty(_BankAccountIBANProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Capped at 11 characters and checked by CountryRules.ValidSWIFT.
    ''' </summary>
    Private Shared ReadOnly _BankAccountSWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.BankAccountSWIFT)
    <ImportProperty("@SWIFT", ImportPropertyAttribute.PropertyParentType.Secondary)>
    <StringLength(11)>
    Public Property BankAccountSWIFT() As String
        Get
            Return GetProperty(_BankAccountSWIFTProperty)
        End Get
        Set(value As String)
            SetProperty(_BankAccountSWIFTProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Read-only. The list is set only by LoadProperty in fetch or create, and IExtendedProperty
    ''' exposes it.
    ''' </summary>
    Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedProperties.ExtendedPropertyList) = RegisterProperty(Of ExtendedProperties.ExtendedPropertyList)(Function(p) p.ExtendedProperties)
    Public ReadOnly Property ExtendedProperties() As ExtendedProperties.ExtendedPropertyList Implements ExtendedProperties.IExtendedProperty.ExtendedProperties
        Get
            Return GetProperty(_ExtendedPropertiesProperty)
        End Get
    End Property

#End Region

#Region "ISupplierRules"

    ''' <summary>
    ''' The members in this region implement ISupplierRules for the shared CommonRules validators;
    ''' being private, they are reachable only through the interface. Each detail member resolves
    ''' its id through DetailInfoCache on every access, so it follows the current id value.
    ''' </summary>
    Private ReadOnly Property AnalysisCodeDetails As AnalysisCodeDetailInfo Implements ISupplierRules.AnalysisCodeDetails
        Get
            Return DetailInfoCache.GetCache().GetObject(Of AnalysisCodeDetailInfo)(AnalysisCode)
        End Get
    End Property

    Private ReadOnly Property PurchaseLocationDetails As LocationDetailInfo Implements ISupplierRules.PurchaseLocationDetails
        Get
            Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(PurchaseLocation)
        End Get
    End Property

    Private ReadOnly Property Code_ As String Implements ISupplierRules.Code
        Get
            Return Code
        End Get
    End Property

    ''' <summary>
    ''' CheckHeadOfficeIsValid takes the currency it compares from this group detail.
    ''' </summary>
    Private ReadOnly Property GroupDetails As SupplierGroupDetailInfo Implements ISupplierRules.GroupDetails
        Get
            Return DetailInfoCache.GetCache().GetObject(Of SupplierGroupDetailInfo)(Group)
        End Get
    End Property

    ''' <summary>
    ''' The lookup key is TaxCode, the same value that locks TaxStatus in CanWriteProperty.
    ''' </summary>
    Private ReadOnly Property TaxCodeDetails As TaxCodeDetailInfo Implements ISupplierRules.TaxCodeDetails
        Get
            ' This looks up the cache entry keyed by TaxCode.
            Return DetailInfoCache.GetCache().GetObject(Of TaxCodeDetailInfo)(TaxCode)
        End Get
    End Property

    Private ReadOnly Property Id_ As Integer Implements ISupplierRules.Id
        Get
            Return Id
        End Get
    End Property

    Private ReadOnly Property IsActive As Boolean Implements ISupplierRules.IsActive
        Get
            Return Active
        End Get
    End Property

    ''' <summary>
    ''' Gives the tax number rules a trimmed view, so "  123 " is seen as "123"; the stored
    ''' TaxNumber stays as entered.
    ''' </summary>
    Private ReadOnly Property TaxNumber_ As String Implements ISupplierRules.TaxNumber
        Get
            Return TaxNumber.Trim
        End Get
    End Property

    ''' <summary>
    ''' Maps the interface name BankBranchNumber onto BankAccountBankBranchNumber, which the
    ''' CheckBSB rule validates.
    ''' </summary>
    Private ReadOnly Property BankBranchNumber As String Implements ISupplierRules.BankBranchNumber
        Get
            Return BankAccountBankBranchNumber
        End Get
    End Property

    Private ReadOnly Property TaxStatus_ As SupplierTaxStatus Implements ISupplierRules.TaxStatus
        Get
            Return TaxStatus
        End Get
    End Property

    ''' <summary>
    ''' The address members pass values through unchanged, so the shared rules see exactly what the
    ''' import set.
    ''' </summary>
    Private ReadOnly Property PhysicalCountry_ As String Implements ISupplierRules.PhysicalCountry
        Get
            Return PhysicalCountry
        End Get
    End Property

    Private ReadOnly Property PhysicalPostCode_ As String Implements ISupplierRules.PhysicalPostCode
        Get
            Return PhysicalPostCode
        End Get
    End Property

    Private ReadOnly Property PhysicalState_ As String Implements ISupplierRules.PhysicalState
        Get
            Return PhysicalState
        End Get
    End Property

    Private ReadOnly Property PhysicalStreet_ As String Implements ISupplierRules.PhysicalStreet
        Get
            Return PhysicalStreet
        End Get
    End Property

    Private ReadOnly Property PhysicalSuburb_ As String Implements ISupplierRules.PhysicalSuburb
        Get
            Return PhysicalSuburb
        End Get
    End Property

    Private ReadOnly Property PostalCountry_ As String Implements ISupplierRules.PostalCountry
        Get
            Return PostalCountry
        End Get
    End Property

    Private ReadOnly Property PostalPostCode_ As String Implements ISupplierRules.PostalPostCode
        Get
            Return PostalPostCode
        End Get
    End Property

    Private ReadOnly Property PostalState_ As String Implements ISupplierRules.PostalState
        Get
            Return PostalState
        End Get
    End Property

    Private ReadOnly Property PostalStreet_ As String Implements ISupplierRules.PostalStreet
        Get
            Return PostalStreet
        End Get
    End Property

    Private ReadOnly Property PostalSuburb_ As String Implements ISupplierRules.PostalSuburb
        Get
            Return PostalSuburb
        End Get
    End Property

    ''' <summary>
    ''' Exposes HeadOfficeCode under the interface name HeadOffice.
    ''' </summary>
    Private ReadOnly Property HeadOffice_ As Integer Implements ISupplierRules.HeadOffice
        Get
            Return HeadOfficeCode
        End Get
    End Property

#End Region

#End Region

End Class

End Namespace
