' Represents one line of a sales credit as a business object built on the generic sales line base.
' Edits to the credited or returned quantity go through OnPropertyChanged into UpdateQuantities,
' which keeps the return and back-order quantities in step according to source order linkage,
' module licensing and the customer's stop-orders flag. The rules registered in AddBusinessRules
' enforce the same limits. CanWriteProperty locks fields according to how the line is linked.
' Child_Create and OnFetch build a new or stored line, OnInsertUpdate and OnDeleteSelf persist it
' through stored procedures on a shared company connection, and Copy and CloneAsNew reset
' order-related quantities on duplicates.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Extensions
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing

Namespace Debtors.Transaction

    ''' <summary>
    ''' Abstract credit line: derived classes supply the concrete line kinds and can hook the save
    ''' through OnBeforeInsertUpdate and OnAfterInsertUpdate.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class SalesCreditLine
        Inherits SalesLine(Of SalesCreditLine)

#Region " Business Methods "

#Region " Properties and Methods "

#Region " Business Properties and Methods "

#Region " Properties "

        Protected Shared ReadOnly _HistoricalQuantityReturnedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SalesCreditLine), New PropertyInfo(Of Decimal)("HistoricalQuantityReturned"))

#End Region

#Region " Getters "

        ''' <summary>
        ''' For a credit, the quantity the base class treats as going to an order is the
        ''' back-ordered quantity.
        ''' </summary>
        Protected Overrides ReadOnly Property QuantityForOrder() As Decimal
            Get
                Return QuantityBackOrder
            End Get
        End Property

        Protected ReadOnly Property HistoricalQuantityReturned() As Decimal
            Get
                Return GetProperty(Of Decimal)(_HistoricalQuantityReturnedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Checks are applied in order and the first lock wins. For example, a line on a credit
        ''' with SourceOrderID 5 and SourceOrderLineId 0 gets False for QuantityReturn and
        ''' QuantityCredit at the third check, before the base class is asked.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            'Unable to write the Quantity Delivered, Invoice or Order properties
            If propertyName.Equals(_QuantityDeliverProperty.Name) OrElse _
                propertyName.Equals(_QuantityInvoiceProperty.Name) OrElse _
                propertyName.Equals(_QuantityOrderProperty.Name) Then
                ' Order, delivery and invoice quantities come from source documents and are never
                ' editable on a credit line.
                Return False
            End If

            'Unable to write the GL Account or account type if the line is linked to a source order line
            If SourceOrderLineId <> 0 AndAlso _
                (propertyName.Equals(_AccountTypeProperty.Name) OrElse _
                    propertyName.Equals(_AccountProperty.Name)) Then
                ' Once the line is tied to a source order line, its account type and account are
                ' fixed.
                Return False
            End If

            'Able to write QuantityReturn if there is no order, or if there is a source order line id
            If propertyName.Equals(_QuantityReturnProperty.Name) OrElse propertyName.Equals(_QuantityCreditProperty.Name) Then
                ' The credit refers to an order but this line is not one of its lines, so credit
                ' and return quantities stay locked.
                If SourceOrderID <> 0 AndAlso SourceOrderLineId = 0 Then Return False
            End If


            'Unable to write properties if there is no SourceOrderID and no SourceOrderLineID
            'and there is an order for the credit.
            If propertyName.Equals(_QuantityReturnProperty.Name) OrElse propertyName.Equals(_QuantityBackOrderProperty.Name) Then

                ' TryCast gives Nothing when the root is not a SalesCredit, and If(..., False)
                ' then treats it as having no order, so the lock does not apply.
                If SourceOrderID = 0 AndAlso SourceOrderLineId = 0 AndAlso If(TryCast(RootParent, SalesCredit)?.HasOrder, False) Then Return False

            End If

            ' Properties that pass the checks above still need the base class's permission.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Setters "

        ''' <summary>
        ''' Maps the generic Quantity onto QuantityCredit, so base-class code and the unit-charge
        ''' recalculation in OnFetch work on the credited quantity.
        ''' </summary>
        Public Overrides Property Quantity() As Decimal
            Get
                Return QuantityCredit
            End Get
            Set(ByVal value As Decimal)
                QuantityCredit = value
            End Set
        End Property

        Public Overrides Function Copy() As ITransactionLine

            ' Builds on the base copy and then adjusts only the quantities that must not carry
            ' over.
            Dim Result As SalesCreditLine = DirectCast(MyBase.Copy(), SalesCreditLine)

            ' DirectCast throws InvalidCastException if the root parent is not a SalesCredit.
            Dim Parent As SalesCredit = DirectCast(RootParent, SalesCredit)

            ' Only credits that have an order reset back-order and return on the copy; otherwise
            ' they are copied unchanged.
            If Parent.HasOrder Then
                'qty on backorder and return do not carry over
                Result.LoadProperty(_QuantityBackOrderProperty, 0D)
                Result.LoadProperty(_QuantityReturnProperty, 0D)
            End If

            Return Result

        End Function

#End Region

#Region " Overridable Methods "

        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
            MyBase.OnPropertyChanged(propertyName)
            ' Only credit and return changes start the cascade. Back-order changes made inside
            ' UpdateQuantities do not come back here.
            If propertyName.Equals(_QuantityCreditProperty.Name) OrElse propertyName.Equals(_QuantityReturnProperty.Name) Then
                UpdateQuantities(propertyName)
            End If
        End Sub

        'Update all quantities
        Private Sub UpdateQuantities(ByVal PropertyName As String)

            'Do not update quantities if converting back ordered returns or credits to invoice
            If Parent Is Nothing OrElse Not CType(Parent, ISalesTransactionLineList).RootParent.IsProcessed Then

                ' CType throws if the root's TransactionLines is not a SalesCreditLineList. With
                ' no parent, Lines stays Nothing and event suppression is skipped.
                Dim Lines As SalesCreditLineList = If(Parent IsNot Nothing, CType(CType(Parent, ISalesTransactionLineList).RootParent.TransactionLines, SalesCreditLineList), Nothing)
                ' Keeps the current setting so it can be restored. In a nested call caused by
                ' setting QuantityReturn, this already reads False, and the outer call restores
                ' the original value.
                Dim RaiseListChanged As Boolean = Lines IsNot Nothing AndAlso Lines.RaiseListChangedEvents
                ' Stops the list from raising a change event for each cascaded quantity set.
                If Lines IsNot Nothing Then Lines.RaiseListChangedEvents = False

                ' The Finally block restores list events even if a setter or rule check throws.
                Try

                    'Do not update if there is no parent like in the case when inline loaded with values
                    If Parent IsNot Nothing Then

                        If PropertyName = _QuantityCreditProperty.Name Then
                            If SourceOrderLineId > 0 Then
                                ' Caps the return at the net delivered quantity, compared by
                                ' magnitude. For example, with credit 8 and net delivered 5 the
                                ' return becomes 5; with credit 3 it becomes 3. If that set raises
                                ' a change, the nested call then copies the return into back
                                ' order.
                                QuantityReturn = If(Math.Abs(QuantityCredit) > Math.Abs(QuantityNetDelivered), QuantityNetDelivered, QuantityCredit)
                                ' Re-runs the credit rules because the return quantity may have
                                ' just changed.
                                CheckRules(_QuantityCreditProperty)
                            End If
                        ElseIf PropertyName = _QuantityReturnProperty.Name Then
                            If SourceOrderLineId > 0 Then
                                ' For a linked line, the returned quantity is also what goes back
                                ' on order.
                                QuantityBackOrder = QuantityReturn
                                ' Re-runs the return rules so the licensing and stops rule sees
                                ' the new back order.
                                CheckRules(_QuantityReturnProperty)
                            End If
                        End If

                    End If

                    ' Without deliveries licensing, return always equals credit, overriding any
                    ' cap above. This runs even when the line has no parent.
                    If Not LicenseRights.ModuleRights.HasSalesDeliveries Then
                        QuantityReturn = QuantityCredit
                    End If

                    ' These two zeroing branches mirror
                    ' ValidateQuantityBackOrderBasedOnLicensingAndStops, so a recalculated line
                    ' never fails that rule.
                    If Not LicenseRights.ModuleRights.HasSalesOrders Then
                        'Quantity Backorder will be zero
                        Me.QuantityBackOrder = 0D
                    ElseIf Parent IsNot Nothing AndAlso _
                        SourceOrderLineId <= 0 AndAlso _
                        CType(Parent, ISalesTransactionLineList).RootParent.OrderCustomerDetails.StopOrders Then

                        'Quantity Backorder will be zero for a new line
                        'where the company stops orders for the customer
                        Me.QuantityBackOrder = 0D
                    End If

                Finally
                    ' Restores whatever event setting was in force before this call, not simply
                    ' True.
                    If Lines IsNot Nothing Then Lines.RaiseListChangedEvents = RaiseListChanged
                End Try

            End If

        End Sub

        ''' <summary>
        ''' Empty hook run inside the connection scope before the merge command. IsPosted is passed
        ''' through from OnInsertUpdate.
        ''' </summary>
        Protected Overridable Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)

        End Sub

        ''' <summary>
        ''' Empty hook run after the line and its children are saved, while the connection scope is
        ''' still open.
        ''' </summary>
        Protected Overridable Sub OnAfterInsertUpdate(ByVal IsPosted As Boolean)

        End Sub

#End Region

#End Region

#Region " Shared Methods "

#Region " Authorizations "

#End Region

#End Region

#Region " Validations "

#Region " Methods "

        ''' <summary>
        ''' Lower priority numbers run earlier. QuantityChanged (-1) runs before the
        ''' default-priority tax and quantity checks, and the priority-2 licensing and stops rules
        ''' run last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of SalesCreditLine)(AddressOf QuantityChanged, _
                _QuantityCreditProperty, -1)


            ' Tax is recalculated whenever the credited quantity changes.
            ValidationRules.AddRule(Of SalesCreditLine)(AddressOf CalculateTax, _
                _QuantityCreditProperty)

            ValidationRules.AddRule(Of SalesCreditLine)(AddressOf ValidateQuantityCredited, _
                  _QuantityCreditProperty)

            ValidationRules.AddRule(Of SalesCreditLine)(AddressOf ValidateQuantityReturned, _
                _QuantityReturnProperty)

            ValidationRules.AddRule(Of SalesCreditLine)(AddressOf ValidateQuantityBackOrdered, _
                _QuantityBackOrderProperty)

            ' Back order must be zero without sales-order licensing, or on an unlinked line for a
            ' customer with stop orders.
            ValidationRules.AddRule(Of SalesCreditLine)(AddressOf ValidateQuantityBackOrderBasedOnLicensingAndStops, _
                _QuantityBackOrderProperty, 2)

            ValidationRules.AddRule(Of SalesCreditLine)(AddressOf ValidateQuantityReturnBasedOnLicensingAndStops, _
                _QuantityReturnProperty, 2)


            ' A credit change also re-checks back-order rules, because UpdateQuantities can change
            ' back order as a side effect.
            ValidationRules.AddDependentProperty(_QuantityCreditProperty, _QuantityBackOrderProperty)

            'Add warning total dependent property
            ValidationRules.AddDependentProperty(_QuantityCreditProperty.Name, "WarningTotal")

        End Sub

        'Quantity credit cannot be greater than the quantity invoiced less what has been credited for a link to a sales invoice
        Private Shared Function ValidateQuantityCredited(ByVal target As SalesCreditLine, ByVal e As RuleArgs) As Boolean

            ' Skipped for processed documents, whose quantities are no longer edited here.
            If target.Parent IsNot Nothing AndAlso CType(target.Parent, ISalesTransactionLineList).RootParent.IsProcessed Then
                Return True
            End If

            With target

                ' Applies only to lines linked to a source order line and compares magnitudes. For
                ' example, with invoiced 10, already credited 4 and credit 7, 7 > 10 - 4 = 6, so
                ' the rule fails.
                If .SourceOrderLineId > 0 AndAlso (Math.Abs(.QuantityCredit) > (Math.Abs(.QuantityInvoiced) - Math.Abs(.QuantityCredited))) Then
                    e.Description = "Quantity credit cannot be greater than the quantity invoiced less what has been credited."
                    Return False
                Else
                    Return True
                End If

            End With

        End Function

        'Quantity back order must be zero without sales order licensing, or for a new line when orders are stopped
        Private Shared Function ValidateQuantityBackOrderBasedOnLicensingAndStops(ByVal target As SalesCreditLine, ByVal e As RuleArgs) As Boolean

            ' Same processed-document bypass as the other quantity rules.
            If target.Parent IsNot Nothing AndAlso CType(target.Parent, ISalesTransactionLineList).RootParent.IsProcessed Then
                Return True
            End If

            With target

                If .QuantityBackOrder <> 0 AndAlso Not LicenseRights.ModuleRights.HasSalesOrders Then
                    e.Description = "Quantity back order must be zero as there is no licensing for sales orders."
                    Return False
                ' An unlinked line is one with SourceOrderLineId of zero or less. For such lines,
                ' stop orders forbid any back order.
                ElseIf .QuantityBackOrder <> 0 AndAlso Not .Parent Is Nothing AndAlso .SourceOrderLineId <= 0 AndAlso _
                    CType(.Parent, ISalesTransactionLineList).RootParent.OrderCustomerDetails.StopOrders Then
                    e.Description = "This is a new line and stop orders is turned on, so quantity back order must be zero."
                    Return False
                Else
                    Return True
                End If

            End With

        End Function

        'Quantity return must be the same as quantity credited
        Private Shared Function ValidateQuantityReturnBasedOnLicensingAndStops(ByVal target As SalesCreditLine, ByVal e As RuleArgs) As Boolean

            ' Processed documents skip the check.
            If target.Parent IsNot Nothing AndAlso CType(target.Parent, ISalesTransactionLineList).RootParent.IsProcessed Then
                Return True
            End If

            With target

                ' Only enforced without deliveries licensing. With it, return may differ from
                ' credit.
                If .QuantityReturn <> .QuantityCredit AndAlso Not LicenseRights.ModuleRights.HasSalesDeliveries Then
                    e.Description = "Quantity return must be the same as quantity credit as there is no licensing for sales returns."
                    Return False
                Else
                    Return True
                End If

            End With

        End Function

#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so instances come only from derived types and the factory and data-access
        ''' paths.
        ''' </summary>
        Protected Sub New()
        End Sub

#End Region

#Region " Factory Methods "

#Region " Create "

        'Create a default instance
        Protected Overloads Sub Child_Create()

            ' Temporary id for a new line. OnInsertUpdate replaces it with the database key after
            ' the first insert.
            LoadProperty(_IdProperty, GetNextId())
            ' A new line defaults to crediting one unit.
            LoadProperty(_QuantityCreditProperty, 1D)
            ' Without deliveries licensing, return starts equal to the credit of 1, so
            ' ValidateQuantityReturnBasedOnLicensingAndStops passes.
            LoadProperty(_QuantityReturnProperty, If(Not LicenseRights.ModuleRights.HasSalesDeliveries, 1D, 0D))
            LoadProperty(_QuantityBackOrderProperty, 0D)

            ' Id 0 loads the extended property definitions for an unsaved line.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesCreditLine).Name, 0))

            ' Defaults are loaded before the base creation runs, so base logic sees the credit
            ' quantities.
            MyBase.Child_Create()

        End Sub

#End Region

#Region " Data Access "

#Region " Fetch "

        ''' <summary>
        ''' Loads a saved line. The account type is passed in rather than read from the reader, and
        ''' it decides which key columns are read.
        ''' </summary>
        Protected Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)

            With edr

                'Get values
                LoadProperty(_IdProperty, .GetInteger("SalesCreditLineId"))
                LoadProperty(_AccountTypeProperty, AccountType)
                ' Each line type stores its account in a different column. Structured products
                ' also read the underlying product into Account2. Any other type leaves the
                ' account unset.
                Select Case AccountType

                    Case SalesLineType.GL
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))

                    Case SalesLineType.IC, SalesLineType.IR
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                        LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))

                    Case SalesLineType.JC
                        LoadProperty(_AccountProperty, .GetInteger("JobId"))

                    Case SalesLineType.SV
                        LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))

                    Case SalesLineType.SB
                        LoadProperty(_AccountProperty, .GetInteger("MeterBillingLineId"))

                    Case SalesLineType.SP
                        LoadProperty(_AccountProperty, .GetInteger("StructuredProductId"))
                        LoadProperty(_Account2Property, .GetInteger("ProductId"))
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                        LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))

                End Select
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_QuantityCreditProperty, .GetDecimal("QuantityCredit"))
                LoadProperty(_QuantityReturnProperty, .GetDecimal("QuantityReturn"))
                LoadProperty(_QuantityBackOrderProperty, .GetDecimal("QuantityBackorder"))
                LoadProperty(_ChargeExclusiveProperty, .GetDecimal("ForeignCharge"))
                LoadProperty(_ChargeInclusiveProperty, .GetDecimal("ForeignChargeIncl"))

                LoadProperty(_UnitChargeExclusiveProperty, .GetDecimal("ForeignUnitCharge"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetDecimal("ForeignUnitChargeIncl"))

                ' Discount is rounded to 2 places away from zero, so 12.345 becomes 12.35.
                LoadProperty(_DiscountPercentageProperty, Math.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityCreditedProperty, .GetDecimal("QuantityCredited"))
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered"))
                LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))

                ' Converts the stored unit cost to a per-base-unit cost by dividing by the
                ' unit-of-measure factor, with 0 given as SafeDivide's fallback. OnInsertUpdate
                ' multiplies by the factor again.
                LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost").SafeDivide(.GetDecimal("UnitOfMeasureFactor"), 0D))

                'Set the system date as the delivery date since
                'there is no delivery date for a sales credit
                LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

                'When the quantity changes, ensure that the unit charges do not change (unless the charge has been changed)
                LoadProperty(_UnitChargeExclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitChargeExclusive * Quantity, _
                        currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeExclusive, UnitChargeExclusive, ChargeExclusive.SafeDivide(Quantity)))

                ' Example with unit charge 3.333, quantity 3 and 2 decimals: 3.333 × 3 rounds to
                ' 10.00. If the stored charge is 10.00 the unit charge is kept; if it is 9.99 the
                ' unit charge becomes 9.99 / 3 = 3.33. The inclusive charge is handled the same
                ' way.
                LoadProperty(_UnitChargeInclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitChargeInclusive * Quantity, _
                        currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeInclusive, UnitChargeInclusive, ChargeInclusive.SafeDivide(Quantity)))

                ' For assembly lines, the quantity to manufacture follows the base return
                ' quantity.
                If Assembly <> 0 Then
                    LoadProperty(_BaseQuantityManufactureProperty, BaseQuantityReturn)
                End If

            End With

            'Load the extended properties collection
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesCreditLine).Name, Id))

        End Sub

#End Region

#Region " Insert, Update "

        ''' <summary>
        ''' Saves the line with the posted flag deciding which cost columns carry values.
        ''' </summary>
        Protected Sub OnInsertUpdate(ByVal parent As SalesCredit, ByVal IsPosted As Boolean)

            'Do not save record unless there is a linked line
            If Account <> 0 Then

                ' Opens or joins the company connection, so the hooks, the merge and the child
                ' updates share one connection.
                Using Scope As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Call OnBeforeInsertUpdate(IsPosted)

                    Using Command As SqlCommand = Scope.Connection.CreateCommand

                        With Command

                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "[dr].[mergeSalesCreditLine]"
                            ' InputOutput, so the stored procedure can hand back the key it
                            ' assigns to a new line.
                            Dim LinePkParam As SqlParameter = .Parameters.AddWithValue("@SalesCreditLineId", Id)
                            LinePkParam.Direction = ParameterDirection.InputOutput
                            .Parameters.AddWithValue("@SalesCreditId", parent.Id)
                            ' Sends only the key columns for the line's type, matching the columns
                            ' OnFetch reads.
                            Select Case AccountType
                                Case SalesLineType.GL 'General Ledger
                                    .Parameters.AddWithValue("@AccountId", Account)
                                Case SalesLineType.IC 'Inventory Item
                                    .Parameters.AddWithValue("@ProductId", Account)
                                    .Parameters.AddWithValue("@AssemblyId", Assembly)
                                Case SalesLineType.JC 'Job Cost
                                    .Parameters.AddWithValue("@JobId", Account)
                                Case SalesLineType.SV 'Service Request
                                    .Parameters.AddWithValue("@ServiceRequestId", Account)
                                Case SalesLineType.SB 'Meter Billing
                                    .Parameters.AddWithValue("@MeterBillingLineId", Account)
                                Case SalesLineType.IR 'Inventory Reference Item
                                    .Parameters.AddWithValue("@ProductId", Account)
                                Case SalesLineType.SP 'Structured Product
                                    .Parameters.AddWithValue("@StructuredProductId", Account)
                                    .Parameters.AddWithValue("@ProductId", Account2)
                                    .Parameters.AddWithValue("@AssemblyId", Assembly)
                            End Select
                            .Parameters.AddWithValue("@SalesLineTypeId", CInt(AccountType))
                            .Parameters.AddWithValue("@LineNo", LineNo)
                            .Parameters.AddWithValue("@SourceDocumentId", SourceDocumentId)
                            .Parameters.AddWithValue("@SourceDocumentType", SourceDocumentType)
                            .Parameters.AddWithValue("@SourceDocumentNumber", SourceDocumentNumber)
                            .Parameters.AddWithValue("@SourceLineId", SourceLineId)
                            .Parameters.AddWithValue("@SourceOrderId", SourceOrderId)
                            ' An unposted line with no source order line sends DBNull rather than
                            ' 0.
                            .Parameters.AddWithValue("@SourceOrderLineId", IIf(IsPosted Or SourceOrderLineId <> 0, SourceOrderLineId, DBNull.Value))
                            .Parameters.AddWithValue("@Description", Description)
                            .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                            .Parameters.AddWithValue("@SalesRepresentativeId", SalesRepresentative)
                            .Parameters.AddWithValue("@ProjectId", Project)
                            .Parameters.AddWithValue("@LocationId", Location)
                            .Parameters.AddWithValue("@PricingMethodId", PricingMethod)
                            .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                            .Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                            .Parameters.AddWithValue("@QuantityCredit", QuantityCredit)
                            .Parameters.AddWithValue("@QuantityReturn", QuantityReturn)
                            .Parameters.AddWithValue("@QuantityBackorder", QuantityBackOrder)
                            ' Historical returns and all cost figures below are written only when
                            ' posting; otherwise they are 0 or DBNull.
                            .Parameters.AddWithValue("@QuantityReturned", If(IsPosted, HistoricalQuantityReturned, 0D))
                            .Parameters.AddWithValue("@CreditedCost", If(IsPosted, BaseCost, 0D))
                            ' Example: return 2 at base unit cost 4.125 with 2 currency decimals
                            ' gives 8.25.
                            .Parameters.AddWithValue("@ReturnedCost", If(IsPosted, Decimal.Round((QuantityReturn * BaseUnitCost), CustomerDetails.Group.Currency.Decimals), 0D))
                            ' Unit cost is sent when posting or when the product on an
                            ' ICSalesCreditLine allows cost edits. It is scaled back by the
                            ' unit-of-measure factor; otherwise DBNull is sent.
                            .Parameters.AddWithValue("@UnitCost", IIf(IsPosted OrElse If(TryCast(Me, ICSalesCreditLine)?.ProductDetails.AllowUnitCostEdit, False), BaseUnitCost * UnitOfMeasureFactor, DBNull.Value))
                            .Parameters.AddWithValue("@UnitCharge", BaseUnitChargeExclusive)
                            .Parameters.AddWithValue("@UnitChargeIncl", BaseUnitChargeInclusive)
                            .Parameters.AddWithValue("@Charge", BaseChargeExclusive)
                            .Parameters.AddWithValue("@ChargeIncl", BaseChargeInclusive)
                            .Parameters.AddWithValue("@DiscountPercentage", DiscountPercentage)
                            .Parameters.AddWithValue("@Discount", BaseDiscount)
                            .Parameters.AddWithValue("@TaxCodeId", TaxCode)
                            .Parameters.AddWithValue("@Tax", BaseTax)
                            .Parameters.AddWithValue("@Total", BaseTotal)
                            .Parameters.AddWithValue("@ForeignCreditedCost", If(IsPosted, Cost, 0D))
                            .Parameters.AddWithValue("@ForeignReturnedCost", If(IsPosted, Decimal.Round((QuantityReturn * UnitCost), CustomerDetails.Group.Currency.Decimals), 0D))
                            .Parameters.AddWithValue("@ForeignUnitCost", IIf(IsPosted, UnitCost, DBNull.Value))
                            .Parameters.AddWithValue("@ForeignUnitCharge", UnitChargeExclusive)
                            .Parameters.AddWithValue("@ForeignUnitChargeIncl", UnitChargeInclusive)
                            .Parameters.AddWithValue("@ForeignCharge", ChargeExclusive)
                            .Parameters.AddWithValue("@ForeignChargeIncl", ChargeInclusive)
                            .Parameters.AddWithValue("@ForeignDiscount", Discount)
                            .Parameters.AddWithValue("@ForeignTax", Tax)
                            .Parameters.AddWithValue("@ForeignTotal", Total)
                            .Parameters.AddWithValue("@Notes", Notes)
                            .Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                            .ExecuteNonQuery()
                            ' The materials dictionary is re-keyed while Id still holds the
                            ' temporary value, and only then is the new key loaded.
                            If IsNew Then
                                'Update Rates Dictionary due to ID change
                                parent.Materials.UpdateLineId(Id, CInt(LinePkParam.Value))
                                LoadProperty(_IdProperty, CInt(LinePkParam.Value))
                            End If

                        End With

                        ' Children are saved after the line has its final id, and they receive
                        ' this line and the posted flag.
                        Call FieldManager.UpdateChildren(New Object() {Me, IsPosted})

                    End Using

                    ' Runs after the command is disposed but before the connection scope closes.
                    Call OnAfterInsertUpdate(IsPosted)

                End Using

            End If

        End Sub

#End Region

#Region " Delete "

        ''' <summary>
        ''' Removes the stored line by its id inside the shared company connection.
        ''' </summary>
        Protected Sub OnDeleteSelf(ByVal parent As SalesCredit)

            Using Scope As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using Command As SqlCommand = Scope.Connection.CreateCommand
                    With Command
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[dr].[deleteSalesCreditLine]"
                        .Parameters.AddWithValue("@SalesCreditLineId", Id)
                        .ExecuteNonQuery()
                    End With
                End Using

            End Using

        End Sub

#End Region

#End Region

#Region " Clonable "

        ''' <summary>
        ''' A cloned line starts with no order, delivery, invoice, return or back-order quantities
        ''' but keeps its credited quantity. Rules are then checked once with the fetch state so the
        ''' clone is validated as loaded.
        ''' </summary>
        Protected Overloads Overrides Sub CloneAsNew()

            MyBase.CloneAsNew()

            LoadProperty(_QuantityOrderProperty, 0D)
            LoadProperty(_QuantityBackOrderProperty, 0D)
            LoadProperty(_QuantityDeliverProperty, 0D)
            LoadProperty(_QuantityInvoiceProperty, 0D)
            LoadProperty(_QuantityReturnProperty, 0D)
            ' LoadProperty keeps the credited value without raising a change, so UpdateQuantities
            ' does not recompute return or back order.
            LoadProperty(_QuantityCreditProperty, QuantityCredit)

            'Check the rules after the quantity has been entered
            CheckRules(ValidationRuleState.OnFetch)

        End Sub

#End Region

#End Region

#End Region

#End Region

    End Class

End Namespace
