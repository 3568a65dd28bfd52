' Defines two sealed job estimate template line types, one for labour tied to a staff account and
' one for creditors tied to a supplier account and an optional product. Each factory method goes
' through the CSLA child data portal, which calls the matching private Child_ method; those
' methods set the line type and hand off to the base class's create, fetch, insert, update and
' delete routines. Each AddBusinessRules registers prioritised rules so that changing the account,
' product, unit of measure, quantity or location copies defaults from the shared detail cache into
' the line. Most of those copy rules do nothing while the rule state is OnFetch, so stored values
' survive loading. CanWriteProperty decides which amounts a user may edit, based on the staff
' labour rate or on whether a product is chosen.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.JobCosting.Resources
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace JobCosting

#Region "Labour Line"

    ''' <summary>
    ''' Labour line: the account is a staff member, and that staff member's labour rate supplies the
    ''' default cost, charge and rate.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class LBJobEstimateTemplateLine
        Inherits JobEstimateTemplateLine
        Implements IStaffDetail

        Public ReadOnly Property StaffDetails() As StaffDetailInfo Implements IStaffDetail.StaffDetails
            Get
                ' Uses the line's Account as the key into the shared detail cache, so the staff
                ' record follows whatever account is currently set.
                Return DetailInfoCache.GetCache.GetObject(Of StaffDetailInfo)(Account)
            End Get
        End Property

        Public Overrides ReadOnly Property AllowedBaseCostCategories() As System.Collections.Generic.IEnumerable(Of Enumerations.BaseCostCategory)
            Get
                ' Labour lines allow only the Labour base cost category, whatever staff member is
                ' chosen.
                Dim list As New List(Of BaseCostCategory)
                list.Add(BaseCostCategory.Labour)
                Return list
            End Get
        End Property

#Region "Factory Methods"

        ''' <summary>
        ''' Protected so that instances are made only through the factory methods and the data
        ''' portal.
        ''' </summary>
        Protected Sub New()

        End Sub

        Protected Friend Shared Function NewObject() As LBJobEstimateTemplateLine

            ' The data portal routes this call to the parameterless Child_Create below.
            Return DataPortal.CreateChild(Of LBJobEstimateTemplateLine)()

        End Function

        Protected Friend Shared Function GetObject(ByVal source As JobEstimateTemplateLine) As LBJobEstimateTemplateLine

            ' Routed to Child_Create(source), which applies labour defaults before copying from
            ' the source line.
            Return DataPortal.CreateChild(Of LBJobEstimateTemplateLine)(source)

        End Function

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As LBJobEstimateTemplateLine

            ' Passes LB as the line type, which Child_Fetch forwards to the base OnFetch.
            Return DataPortal.FetchChild(Of LBJobEstimateTemplateLine)(edr, JobLineType.LB)

        End Function

#End Region

#Region " Business Methods "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' Cost fields are editable only when the staff record exists and its labour rate
            ' allows a variable cost.
            If propertyName.Equals(JobEstimateTemplateLine._CostProperty.Name) OrElse _
               propertyName.Equals(JobEstimateTemplateLine._UnitCostProperty.Name) Then
                Return StaffDetails.IsValid AndAlso LabourRateDetails.CostVariable

            ElseIf propertyName.Equals(JobEstimateTemplateLine._ChargeProperty.Name) OrElse _
               propertyName.Equals(JobEstimateTemplateLine._UnitChargeProperty.Name) OrElse _
               propertyName.Equals(JobEstimateTemplateLine._MarkupProperty.Name) Then

                ' Charge and markup are editable only when the staff record exists and its labour
                ' rate allows a variable charge.
                Return StaffDetails.IsValid AndAlso LabourRateDetails.ChargeVariable

            ElseIf propertyName.Equals(JobEstimateTemplateLine._LabourRateProperty.Name) OrElse _
                propertyName.Equals(JobEstimateTemplateLine._LabourTypeProperty.Name) Then


                ' Rate and labour type are always editable, even before a staff member is chosen.
                Return True

            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' ValidateAccount has no explicit priority, so it uses the default; the staff copy
            ' rule at priority 1 comes after it.
            ValidationRules.AddRule(AddressOf ValidateAccount, JobEstimateTemplateLine._AccountProperty)
            ValidationRules.AddRule(AddressOf UpdateStaffRelatedProperties, JobEstimateTemplateLine._AccountProperty, 1)

            ' Rate, type and cost category rules run at priority 3, after the account rules have
            ' loaded the staff defaults.
            ValidationRules.AddRule(AddressOf LabourRateOrTypeChanged, JobEstimateTemplateLine._LabourTypeProperty, 3)
            ValidationRules.AddRule(AddressOf LabourRateOrTypeChanged, JobEstimateTemplateLine._LabourRateProperty, 3)

            ValidationRules.AddRule(AddressOf CostCategoryChanged, JobEstimateTemplateLine._CostCategoryProperty, 3)

        End Sub

        ''' <summary>
        ''' When the account changes, sets Description to the staff first and last name joined by
        ''' one space, loads the labour rate's cost and charge into the unit fields, and selects
        ''' that labour rate. LoadProperty writes the values even where CanWriteProperty would
        ''' refuse them, and PropertyHasChanged then raises notification and rules for each field.
        ''' Setting LabourRate through its property also triggers the priority 3 rate rule.
        ''' </summary>
        Public Shared Function UpdateStaffRelatedProperties(ByVal target As LBJobEstimateTemplateLine, ByVal e As RuleArgs) As Boolean

            ' On fetch the stored description, rates and costs are kept as loaded.
            If target.RuleState = ValidationRuleState.OnFetch Then Return True

            ' Only a dirty account counts, so rechecking rules without an account change leaves
            ' any user-edited values in place.
            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                target.Description = String.Format("{0} {1}", target.StaffDetails.FirstName, target.StaffDetails.LastName)

                target.LoadProperty(JobEstimateTemplateLine._UnitCostProperty, target.StaffDetails.LabourRate.CostRate)
                target.PropertyHasChanged(JobEstimateTemplateLine._UnitCostProperty.Name)

                target.LoadProperty(JobEstimateTemplateLine._UnitChargeProperty, target.StaffDetails.LabourRate.ChargeRate)
                target.PropertyHasChanged(JobEstimateTemplateLine._UnitChargeProperty.Name)

                target.LabourRate = target.StaffDetails.LabourRate.Id
            End If

            Return True

        End Function

        ''' <summary>
        ''' Fails with AccountNonExistent for an unknown staff account; the inactive check runs only
        ''' for a staff member that exists.
        ''' </summary>
        Private Shared Function ValidateAccount(ByVal target As LBJobEstimateTemplateLine, ByVal e As RuleArgs) As Boolean


            If Not target.StaffDetails.IsValid Then
                e.Description = JobEnterpriseValidationMessages.AccountNonExistent
                Return False

            ElseIf Not target.StaffDetails.JobActive Then
                e.Description = JobEnterpriseValidationMessages.InactiveStaff
                Return False
            End If

            Return True

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Create()

            ' Marks the line as labour before the base initialization runs.
            LoadProperty(JobEstimateTemplateLine._AccountTypeProperty, JobLineType.LB)

            ' The default labour type is the first active entry; if none is active, the labour
            ' type is left unset.
            Dim labourList = LabourTypeLookupInfoList.GetList.Where(Function(o) o.Active)
            If labourList IsNot Nothing AndAlso labourList.Count > 0 Then
                LoadProperty(JobEstimateTemplateLine._LabourTypeProperty, labourList.FirstOrDefault.Id)
            End If


            'Do any other initialization here, but do not call db.

            MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(ByVal source As JobEstimateTemplateLine)

            ' Labour defaults run first and the base copy from source runs after them.
            Child_Create()
            MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As JobLineType)

            ' AccountType is the LB value supplied by GetObject.
            OnFetch(edr, AccountType)

        End Sub

        Private Sub Child_Insert(ByVal parent As JobEstimateTemplate)

            ' Insert and update share one base routine that takes the owning template.
            OnInsertUpdate(parent)

        End Sub

        Private Sub Child_Update(ByVal parent As JobEstimateTemplate)

            OnInsertUpdate(parent)

        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As JobEstimateTemplate)

            ' Deletion is handled entirely by the base with the owning template.
            OnDeleteSelf(parent)

        End Sub

#End Region

    End Class

#End Region

#Region "Creditors Line"

    ''' <summary>
    ''' Creditor line: Account is the supplier, Account2 is an optional product, and UnitOfMeasure
    ''' is one of that product's units.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CRJobEstimateTemplateLine
        Inherits JobEstimateTemplateLine
        Implements IProductDetail

        Public ReadOnly Property SupplierDetails() As SupplierDetailInfo
            Get
                ' Looked up from the shared cache by Account on every access.
                Return DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Looked up by Account2; a zero Account2 means no product is selected.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property CurrencyDetails() As CurrencyDetailInfo
            Get
                ' The currency comes from the supplier's group, not from a field on the line.
                Return SupplierDetails.Group.Currency
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' The factor for the chosen unit, taken from the product's unit list;
                ' UpdateProductCost uses it to convert quantities and prices between the chosen
                ' unit and the product's pricing unit.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property AllowedBaseCostCategories() As System.Collections.Generic.IEnumerable(Of Enumerations.BaseCostCategory)
            Get

                ' With a product selected, only Materials is allowed; without one, the base
                ' class's categories apply.
                If Account2 <> 0 Then
                    Dim list As New List(Of BaseCostCategory)
                    list.Add(BaseCostCategory.Materials)
                    Return list
                Else
                    Return MyBase.AllowedBaseCostCategories
                End If
            End Get
        End Property

#Region "Factory Methods"

        Protected Sub New()

        End Sub

        Protected Friend Shared Function NewObject() As CRJobEstimateTemplateLine

            Return DataPortal.CreateChild(Of CRJobEstimateTemplateLine)()

        End Function

        Protected Friend Shared Function GetObject(ByVal source As JobEstimateTemplateLine) As CRJobEstimateTemplateLine

            Return DataPortal.CreateChild(Of CRJobEstimateTemplateLine)(source)

        End Function

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CRJobEstimateTemplateLine

            Return DataPortal.FetchChild(Of CRJobEstimateTemplateLine)(edr, JobLineType.CR)

        End Function

#End Region

#Region " Business Methods "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(JobEstimateTemplateLine._UnitChargeProperty.Name) OrElse _
               propertyName.Equals(JobEstimateTemplateLine._UnitCostProperty.Name) OrElse _
               propertyName.Equals(JobEstimateTemplateLine._TaxCodeProperty.Name) OrElse _
               propertyName.Equals(JobEstimateTemplateLine._TaxProperty.Name) Then

                ' Unit amounts and tax fields are always editable on creditor lines.
                Return True

            ElseIf propertyName.Equals(JobEstimateTemplateLine._Account2Property.Name) Then
                Return True
            ElseIf propertyName.Equals(JobEstimateTemplateLine._UnitOfMeasureProperty.Name) Then
                ' The unit of measure can be edited only once a product is chosen.
                Return Account2 <> 0
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Within each property, lower priorities run first: copy supplier defaults, then
            ' validate the supplier; validate the product, then copy product defaults, then
            ' recalculate cost.
            ValidationRules.AddRule(AddressOf UpdateSupplierRelatedProperties, JobEstimateTemplateLine._AccountProperty, 0)
            ValidationRules.AddRule(AddressOf CommonRules.ValidSupplier, JobEstimateTemplateLine._AccountProperty, 1)

            ValidationRules.AddRule(AddressOf ValidateProduct, JobEstimateTemplateLine._Account2Property, 0)
            ValidationRules.AddRule(AddressOf UpdateProductRelatedProperties, JobEstimateTemplateLine._Account2Property, 1)

            ValidationRules.AddRule(AddressOf UpdateProductCost, JobEstimateTemplateLine._Account2Property, 2)
            ValidationRules.AddRule(AddressOf UpdateProductCost, JobEstimateTemplateLine._UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(AddressOf UpdateProductCost, JobEstimateTemplateLine._QuantityProperty, 3)
            ValidationRules.AddRule(AddressOf UpdateProductCost, JobEstimateTemplateLine._LocationProperty, 3)

            ValidationRules.AddRule(AddressOf ValidateUnitOfMeasure, JobEstimateTemplateLine._UnitOfMeasureProperty, 1)

            ValidationRules.AddRule(AddressOf CostCategoryChanged, JobEstimateTemplateLine._UnitOfMeasureProperty, 3)

            ' A product change also rechecks location, quantity and unit rules, and location or
            ' unit changes recheck quantity, so UpdateProductCost runs again after each of them.
            ValidationRules.AddDependentProperty(JobEstimateTemplateLine._Account2Property, JobEstimateTemplateLine._LocationProperty)
            ValidationRules.AddDependentProperty(JobEstimateTemplateLine._Account2Property, JobEstimateTemplateLine._QuantityProperty)
            ValidationRules.AddDependentProperty(JobEstimateTemplateLine._Account2Property, JobEstimateTemplateLine._UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(JobEstimateTemplateLine._LocationProperty, JobEstimateTemplateLine._QuantityProperty)
            ValidationRules.AddDependentProperty(JobEstimateTemplateLine._UnitOfMeasureProperty, JobEstimateTemplateLine._QuantityProperty)
        End Sub

        ''' <summary>
        ''' Has two parts. On fetch, a line in a foreign currency whose rate is not fixed is moved
        ''' to the currency's current sell rate. In normal use, a change of supplier picks the tax
        ''' code from the supplier's tax status and resets the exchange rate from the supplier's
        ''' currency.
        ''' </summary>
        Public Shared Function UpdateSupplierRelatedProperties(ByVal target As CRJobEstimateTemplateLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.OnFetch AndAlso Not target.CurrencyDetails.IsBaseCurrency Then
                If Not target.ExchangeRateIsFixed AndAlso target.CurrencyDetails.SellRate <> target.ExchangeRate Then
                    target.LoadProperty(JobEstimateTemplateLine._ExchangeRateProperty, target.CurrencyDetails.SellRate)
                    target.CheckRules(JobEstimateTemplateLine._ExchangeRateProperty)
                End If
            End If
            ' Tax defaults are read from RootParent, so the account-change part is skipped without
            ' a root parent or outside the Normal rule state.
            If target.RuleState <> ValidationRuleState.Normal OrElse target.RootParent Is Nothing Then Return True

            If target.FieldManager.IsFieldDirty(_AccountProperty) Then

                ' Taxable suppliers use their own tax code if it is valid and otherwise the
                ' template's taxable default; any other status leaves the tax code unchanged.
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

                ' A base currency locks the rate. An unknown currency resets it to 1 and unlocks
                ' it.
                If target.CurrencyDetails.IsValid Then
                    target.LoadProperty(JobEstimateTemplateLine._ExchangeRateProperty, target.CurrencyDetails.SellRate)
                    target.LoadProperty(JobEstimateTemplateLine._ExchangeRateIsFixedProperty, target.CurrencyDetails.IsBaseCurrency)
                Else
                    target.LoadProperty(JobEstimateTemplateLine._ExchangeRateProperty, 1D)
                    target.LoadProperty(JobEstimateTemplateLine._ExchangeRateIsFixedProperty, False)
                End If

                ' LoadProperty does not run rules, so the exchange rate rules are checked
                ' explicitly here.
                target.CheckRules(JobEstimateTemplateLine._ExchangeRateProperty)
            End If

            Return True

        End Function

        ''' <summary>
        ''' When the product changes, copies its description and picks a purchasable unit: first a
        ''' purchasable base unit, otherwise the last purchasable unit, otherwise 0. For example,
        ''' with units each (base, not purchasable), box (purchasable) and pallet (purchasable),
        ''' pallet is chosen. Checking the unit's rules then validates it and runs its cost and
        ''' category rules.
        ''' </summary>
        Public Shared Function UpdateProductRelatedProperties(ByVal target As CRJobEstimateTemplateLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.OnFetch Then Return True

            If target.FieldManager.IsFieldDirty(_Account2Property) Then

                ' Overwrites any description the user entered whenever the product changes.
                target.Description = target.ProductDetails.Description

                Dim uom = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) obj.CanBuy AndAlso obj.Base)
                If uom Is Nothing Then
                    uom = target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanBuy)
                End If
                target.LoadProperty(Of Integer)(JobEstimateTemplateLine._UnitOfMeasureProperty, If(uom Is Nothing, 0, uom.Id))
                target.CheckRules(JobEstimateTemplateLine._UnitOfMeasureProperty)

                target.SetDefaultCostCategory()
            End If

            Return True

        End Function

        Private Shared Function ValidateProduct(ByVal target As CRJobEstimateTemplateLine, ByVal e As RuleArgs) As Boolean

            ' Starts from the common product check, then adds a tracking check on top of it.
            Dim result = CommonRules.ValidProduct(target, e)

            'We can assume the product is valid at this stage, lets lookup the tracking method to ensure is does not need to be tracked
            If target.ProductDetails.AllowTrackingOnStockIn OrElse target.ProductDetails.AllowTrackingOnStockOut Then
                ' Products tracked on stock in or stock out are rejected, and this message
                ' replaces any earlier description.
                e.Description = JobEnterpriseValidationMessages.ProductTrackingNotSupported
                result = False
            End If

            Return result

        End Function

        Private Shared Function ValidateUnitOfMeasure(ByVal target As CRJobEstimateTemplateLine, ByVal e As RuleArgs) As Boolean

            ' With no product there is nothing to check, so a zero unit is accepted.
            If target.Account2 = 0 Then Return True

            Dim result = CommonRules.ValidUnitOfMeasure(target, e)

            ' The unit must be one of the product's units that can be bought; this message
            ' replaces the common rule's description.
            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanBuy) Then
                e.Description = "A valid unit of measure that can be purchased by the product must be selected"
                result = False
            End If

            Return result

        End Function

        ''' <summary>
        ''' Reprices the line from the product's purchase price, using the supplier, the system
        ''' date, the exchange rate, the tax code and the location. Quantity is converted with the
        ''' unit factor and made positive, so negative quantities are priced like positive ones. For
        ''' example, 3 boxes with a factor of 12 price 36 units; an exclusive unit price of 2.50
        ''' then gives a UnitCost of 30.00 per box.
        ''' </summary>
        Public Shared Function UpdateProductCost(ByVal target As CRJobEstimateTemplateLine, ByVal e As RuleArgs) As Boolean

            ' Fetching keeps the stored cost, and a line with no product has no price to look up.
            If target.RuleState = ValidationRuleState.OnFetch OrElse target.Account2 = 0 Then Return True

            If target.Parent IsNot Nothing Then

                Dim price = target.ProductDetails.GetPurchasePrice(target.SupplierDetails, UserDefaultManager.GetManager().CM.SystemDate, Math.Abs(target.Quantity * target.UnitOfMeasureFactor), target.UnitOfMeasure, target.UnitOfMeasureFactor, 4, target.ExchangeRate, target.TaxCode, False, target.Location)
                ' Set through the property, which is always writable on creditor lines, so the
                ' cost's own rules and notifications run.
                target.UnitCost = price.ExclusiveUnitPrice * target.UnitOfMeasureFactor
            End If

            Return True

        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Create()

            ' Creditor lines need no defaults beyond the line type.
            LoadProperty(JobEstimateTemplateLine._AccountTypeProperty, JobLineType.CR)

            'Do any other initialization here, but do not call db.

            MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(ByVal source As JobEstimateTemplateLine)

            ' Creditor defaults run first and the base copy from source runs after them.
            Child_Create()
            MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As JobLineType)

            ' AccountType is the CR value supplied by GetObject.
            OnFetch(edr, AccountType)

        End Sub

        Private Sub Child_Insert(ByVal parent As JobEstimateTemplate)

            ' Insert and update share one base routine that takes the owning template.
            OnInsertUpdate(parent)

        End Sub

        Private Sub Child_Update(ByVal parent As JobEstimateTemplate)

            OnInsertUpdate(parent)

        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As JobEstimateTemplate)

            ' Deletion is handled entirely by the base with the owning template.
            OnDeleteSelf(parent)

        End Sub

#End Region

    End Class

#End Region

End Namespace
