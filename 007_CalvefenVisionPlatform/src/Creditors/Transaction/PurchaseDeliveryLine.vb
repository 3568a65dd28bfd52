' A purchase delivery line holds quantities, costs, tax and source-order links, and loads and
' saves itself through stored procedures. OnFetch fills fields from a data reader and repairs unit
' costs that do not agree with the stored totals. OnInsertUpdate writes the line with a merge
' procedure, then saves its children. Edits to the delivered quantity flow through
' PropertyHasChanged into UpdateQuantities, which keeps the ordered quantity in step while the
' owning document is unprocessed. Validation rules and CanWriteProperty enforce the purchase-order
' licensing and the source-order locks.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' Abstract delivery line whose generic Quantity is the delivered quantity, so base-class
    ''' pricing and totals work on QuantityDeliver.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class PurchaseDeliveryLine
        Inherits PurchaseLine(Of PurchaseDeliveryLine)

#Region " Business Properties & Methods "

#Region " Properties and Methods "

        ''' <summary>
        ''' Read-only backing value for the invoiced quantity, sent to the merge procedure only when
        ''' the line is posted.
        ''' </summary>
        Protected Shared ReadOnly _HistoricalQuantityInvoicedProperty As Csla.PropertyInfo(Of Decimal) _
            = RegisterProperty(Of Decimal)(GetType(PurchaseDeliveryLine), New Csla.PropertyInfo(Of Decimal)("HistoricalQuantityInvoiced"))
        ''' <summary>
        ''' Read-only backing value for the invoice adjustment, sent to the merge procedure only
        ''' when posted and as 0 otherwise.
        ''' </summary>
        Protected Shared ReadOnly _QuantityInvoiceAdjustmentProperty As Csla.PropertyInfo(Of Decimal) _
            = RegisterProperty(Of Decimal)(GetType(PurchaseDeliveryLine), New Csla.PropertyInfo(Of Decimal)("QuantityInvoiceAdjustment"))
#End Region

#Region " Property Access "

        ''' <summary>
        ''' Maps the base class's Quantity onto QuantityDeliver, so anything the base class computes
        ''' from Quantity uses the delivered amount.
        ''' </summary>
        Protected Overrides Property Quantity As Decimal
            Get
                Return QuantityDeliver
            End Get
            Set(ByVal value As Decimal)
                QuantityDeliver = value
            End Set
        End Property

#End Region

#Region " Calculated Properties "


        Protected Friend ReadOnly Property HistoricalQuantityInvoiced() As Decimal
            Get
                Return GetProperty(_HistoricalQuantityInvoicedProperty)
            End Get
        End Property

        Public ReadOnly Property QuantityInvoiceAdjustment() As Decimal
            Get
                Return GetProperty(_QuantityInvoiceAdjustmentProperty)
            End Get
        End Property

#End Region

#Region " Other Members/Functions "

        ''' <summary>
        ''' Runs base change handling first, then reacts only to QuantityDeliver edits; values set
        ''' through LoadProperty do not arrive here.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            If propertyName.Equals(_QuantityDeliverProperty.Name) Then UpdateQuantities(propertyName)
        End Sub

        ''' <summary>
        ''' Syncs QuantityOrder with QuantityDeliver only when the line has no parent or the root
        ''' document is not processed, so processed documents keep their stored order quantities.
        ''' </summary>
        Private Sub UpdateQuantities(PropertyName As String)
            If Parent Is Nothing OrElse Not DirectCast(DirectCast(Parent, IPurchaseTransactionLineList).RootParent, IProcessable).IsProcessed Then
                'Are we creating on the fly and not via purchase orders?
                If Not Parent Is Nothing AndAlso SourceOrderLineId <= 0 AndAlso PropertyName = _QuantityDeliverProperty.Name Then
                    ' The outer test already limits this to lines not linked to a positive order
                    ' line. A zero link always copies; a negative link only raises the order.
                    ' Example with link -1: order 5 and deliver 8 gives order 8, while order 10
                    ' and deliver 8 leaves 10. With link 0, order becomes 8 in both cases.
                    If Math.Abs(QuantityOrder) < Math.Abs(QuantityDeliver) OrElse SourceOrderLineId = 0 Then
                        QuantityOrder = QuantityDeliver
                    End If
                End If

                ' Without purchase-order rights, order always equals deliver, even for linked
                ' lines. This matches the rule in ValidateQuantityOrderBasedOnLicensingAndStops,
                ' which would otherwise fail.
                If PropertyName = _QuantityDeliverProperty.Name AndAlso Not LicenseRights.ModuleRights.HasPurchaseOrders Then
                    QuantityOrder = QuantityDeliver
                End If
            End If
        End Sub

        ''' <summary>
        ''' Overridable hook called inside the connection scope before the merge command is built;
        ''' it does nothing here.
        ''' </summary>
        Protected Overridable Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)

        End Sub

        ''' <summary>
        ''' Overridable hook called after the line and its children have been saved, still inside
        ''' the connection scope.
        ''' </summary>
        Protected Overridable Sub OnAfterInsertUpdate(ByVal IsPosted As Boolean)

        End Sub

        ''' <summary>
        ''' Invoice, credit, return and back-order quantities are never editable on a delivery line.
        ''' Account type and account are locked whenever SourceOrderLineId is nonzero, negative
        ''' values included; all other properties defer to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_QuantityInvoiceProperty.Name) OrElse propertyName.Equals(_QuantityCreditProperty.Name) _
                OrElse propertyName.Equals(_QuantityReturnProperty.Name) OrElse propertyName.Equals(_QuantityBackOrderProperty.Name) Then
                Return False
            End If
            If Me.SourceOrderLineId <> 0 AndAlso _
                (propertyName.Equals(_AccountTypeProperty.Name) OrElse propertyName.Equals(_AccountProperty.Name)) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#End Region


#Region " Validation "

        ''' <summary>
        ''' Priorities set the run order, lowest first: QuantityChanged at -1 runs before the
        ''' priority-1 rules, and the licensing check at 2 runs last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf QuantityChanged, _QuantityDeliverProperty, -1)
            ValidationRules.AddRule(AddressOf CalculateTax, _QuantityDeliverProperty, 1)
            ValidationRules.AddRule(AddressOf QuantityOrderRequired, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(AddressOf ValidateQuantityDelivered, _QuantityDeliverProperty, 1)
            ValidationRules.AddRule(AddressOf ValidateQuantityDelivered, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(AddressOf ValidateQuantityOrdered, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(AddressOf ValidateQuantityOrderBasedOnLicensingAndStops, _QuantityOrderProperty, 2)

            ' An edit to QuantityOrder also rechecks QuantityDeliver's rules, so the
            ' delivered/ordered comparison is revalidated from either side. A QuantityDeliver edit
            ' rechecks WarningTotal.
            ValidationRules.AddDependentProperty(_QuantityOrderProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_QuantityDeliverProperty.Name, "WarningTotal")
        End Sub

        ''' <summary>
        ''' Passes without checking when the root document is processed. Otherwise, with no
        ''' purchase-order rights, any difference between order and deliver fails with the message
        ''' below. A line with no parent is always checked.
        ''' </summary>
        Private Shared Function ValidateQuantityOrderBasedOnLicensingAndStops(ByVal target As PurchaseDeliveryLine, ByVal e As RuleArgs) As Boolean
            'Dont validate on fetch
            If Not target.Parent Is Nothing AndAlso DirectCast(DirectCast(target.Parent, IPurchaseTransactionLineList).RootParent, IProcessable).IsProcessed Then Return True
            With target
                If .QuantityOrder <> .QuantityDeliver AndAlso Not LicenseRights.ModuleRights.HasPurchaseOrders Then
                    e.Description = "Quantity order must be the same as quantity deliver as there is no licensing for purchase orders."
                    Return False
                End If
            End With
            Return True
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so that only subclasses or the data portal create instances.
        ''' </summary>
        Protected Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Sets defaults of one ordered and one delivered, today's system date, and extended
        ''' properties keyed by id 0 before the base create runs. LoadProperty raises no change
        ''' events, so UpdateQuantities and the rules do not fire here.
        ''' </summary>
        Protected Overloads Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_QuantityOrderProperty, 1)
            LoadProperty(_QuantityDeliverProperty, 1)
            LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseDeliveryLine).Name, 0))
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Loads a stored line. Costs come from the foreign-currency columns, and tax is read both
        ''' as foreign (ForeignTax) and base (Tax). The account type is supplied by the caller
        ''' rather than read from the reader.
        ''' </summary>
        Protected Overloads Sub OnFetch(ByVal edr As ExtendedSafeDataReader, _
                                        ByVal accountType As PurchaseLineType, _
                                        ByVal currencyDetails As CurrencyDetailInfo)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PurchaseDeliveryLineId"))
                LoadProperty(_AccountTypeProperty, accountType)
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_QuantityDeliverProperty, .GetDecimal("QuantityDeliver"))
                LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrder"))
                LoadProperty(_CostExclusiveProperty, .GetDecimal("ForeignCost"))
                LoadProperty(_CostInclusiveProperty, .GetDecimal("ForeignCostIncl"))
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
                ' The discount percentage is rounded to two places, away from zero, on load.
                LoadProperty(_DiscountPercentageProperty, Decimal.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityCreditedProperty, .GetDecimal("QuantityCredited"))
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered"))
                LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))
                ' Must follow the QuantityDeliver and cost loads above, since Quantity reads
                ' QuantityDeliver. The stored unit cost is kept when quantity is 0 or when unit ×
                ' quantity, rounded to the currency's decimals, equals the stored cost. Otherwise
                ' it is re-derived from the cost. Example with 2 decimals: unit 3.333 × 3 = 9.999,
                ' which rounds to 10.00. Stored cost 10.00 keeps 3.333; stored cost 9.99 gives
                ' 9.99 ÷ 3 = 3.33.
                LoadProperty(_UnitCostExclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitCostExclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostExclusive, UnitCostExclusive, CostExclusive.SafeDivide(Quantity)))
                ' Applies the same consistency check to the tax-inclusive unit cost against the
                ' inclusive total.
                LoadProperty(_UnitCostInclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitCostInclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostInclusive, UnitCostInclusive, CostInclusive.SafeDivide(Quantity)))
            End With
            ' Loaded after the reader block so the lookup uses the Id just read.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseDeliveryLine).Name, Id))
        End Sub

        ''' <summary>
        ''' A line with Account 0 writes nothing and also skips its children and both hooks.
        ''' </summary>
        Protected Overloads Sub OnInsertUpdate(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
            If Account = 0 Then Exit Sub

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                OnBeforeInsertUpdate(IsPosted)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergePurchaseDeliveryLine]"
                    With cmd
                        ' The id goes in and out: the merge procedure returns the stored id, which
                        ' is read back for new lines after execution.
                        Dim idParameter As SqlClient.SqlParameter = .Parameters.AddWithValue("@PurchaseDeliveryLineId", Id)
                        idParameter.Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@PurchaseDeliveryId", parent.Id)
                        ' Account goes into a different parameter depending on the line type, and
                        ' some types also send Account2 and Charge. A type not listed here sends
                        ' only the common parameters below.
                        Select Case AccountType
                            Case PurchaseLineType.GL : .Parameters.AddWithValue("@AccountId", Account)
                            Case PurchaseLineType.IC : .Parameters.AddWithValue("@ProductId", Account)
                            Case PurchaseLineType.JC
                                .Parameters.AddWithValue("@JobId", Account)
                                .Parameters.AddWithValue("@Charge", Charge)
                            Case PurchaseLineType.JS
                                .Parameters.AddWithValue("@JobId", Account)
                                .Parameters.AddWithValue("@ProductId", Account2)
                                .Parameters.AddWithValue("@Charge", Charge)
                            Case PurchaseLineType.FA : .Parameters.AddWithValue("@FixedAssetId", Account)
                            Case PurchaseLineType.SV
                                .Parameters.AddWithValue("@ServiceRequestId", Account)
                                .Parameters.AddWithValue("@ProductId", Account2)
                                .Parameters.AddWithValue("@Charge", Charge)
                            Case PurchaseLineType.SP
                                .Parameters.AddWithValue("@StructuredProductId", Account)
                                .Parameters.AddWithValue("@ProductId", Account2)
                        End Select
                        .Parameters.AddWithValue("@PurchaseLineTypeId", Convert.ToInt32(AccountType))
                        .Parameters.AddWithValue("@LineNo", LineNo)
                        .Parameters.AddWithValue("@SourceDocumentId", SourceDocumentId)
                        .Parameters.AddWithValue("@SourceDocumentType", SourceDocumentType)
                        .Parameters.AddWithValue("@SourceDocumentNumber", SourceDocumentNumber)
                        .Parameters.AddWithValue("@SourceLineId", SourceLineId)
                        .Parameters.AddWithValue("@SourceOrderId", SourceOrderId)
                        ' A zero order-line link is sent as DBNull unless the line is posted; any
                        ' nonzero link is always sent.
                        .Parameters.AddWithValue("@SourceOrderLineId", IIf(IsPosted Or SourceOrderLineId <> 0, SourceOrderLineId, DBNull.Value))
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .Parameters.AddWithValue("@ProjectId", Project)
                        .Parameters.AddWithValue("@LocationId", Location)
                        .Parameters.AddWithValue("@PricingMethodId", PricingMethod)
                        .Parameters.AddWithValue("@QuantityDeliver", QuantityDeliver)
                        .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        .Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@QuantityOrder", QuantityOrder)
                        ' Invoiced quantity and adjustment carry values only when posted and are 0
                        ' otherwise. Stock value and the landed-cost fields below go as DBNull
                        ' unless posted.
                        .Parameters.AddWithValue("@QuantityInvoiced", If(IsPosted, HistoricalQuantityInvoiced, 0))
                        .Parameters.AddWithValue("@QuantityInvoiceAdjustment", If(IsPosted, QuantityInvoiceAdjustment, 0))
                        .Parameters.AddWithValue("@StockValue", IIf(IsPosted, BaseStockValue, DBNull.Value))
                        ' Unprefixed cost, discount, tax and total parameters take base-currency
                        ' values; the Foreign-prefixed ones further down take the
                        ' document-currency values.
                        .Parameters.AddWithValue("@UnitCost", BaseUnitCostExclusive)
                        .Parameters.AddWithValue("@UnitCostIncl", BaseUnitCostInclusive)
                        .Parameters.AddWithValue("@Cost", BaseCostExclusive)
                        .Parameters.AddWithValue("@CostIncl", BaseCostInclusive)
                        .Parameters.AddWithValue("@DiscountPercentage", DiscountPercentage)
                        .Parameters.AddWithValue("@Discount", BaseDiscount)
                        .Parameters.AddWithValue("@TaxCodeId", TaxCode)
                        .Parameters.AddWithValue("@Tax", BaseTax)
                        .Parameters.AddWithValue("@DeliveryDate", DeliveryDate)
                        .Parameters.AddWithValue("@Total", BaseTotal)
                        .Parameters.AddWithValue("@ForeignStockValue", IIf(IsPosted, StockValue, DBNull.Value))
                        .Parameters.AddWithValue("@ForeignUnitCost", UnitCostExclusive)
                        .Parameters.AddWithValue("@ForeignUnitCostIncl", UnitCostInclusive)
                        .Parameters.AddWithValue("@ForeignCost", CostExclusive)
                        .Parameters.AddWithValue("@ForeignCostIncl", CostInclusive)
                        .Parameters.AddWithValue("@ForeignDiscount", Discount)
                        .Parameters.AddWithValue("@ForeignTax", Tax)
                        .Parameters.AddWithValue("@ForeignTotal", Total)
                        .Parameters.AddWithValue("@BaseLandedCost", IIf(IsPosted, BaseLandedCost, DBNull.Value))
                        .Parameters.AddWithValue("@ForeignLandedCost", IIf(IsPosted, LandedCost, DBNull.Value))
                        .Parameters.AddWithValue("@LandedCharge", IIf(IsPosted, LandedCharge, DBNull.Value))
                        .Parameters.AddWithValue("@CostCentreId", CostCentre)
                        .Parameters.AddWithValue("@StageId", Stage)
                        .Parameters.AddWithValue("@CostCategoryId", CostCategory)
                        .Parameters.AddWithValue("@Notes", Notes)
                        .Parameters.AddWithValue("@ApplicationKey", "<application-key>")

                        .ExecuteNonQuery()
                        ' Only new lines adopt the returned id; existing lines keep theirs.
                        If IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))
                    End With
                    ' Children are saved after the line row is written and, for new lines, after
                    ' the new id is loaded.
                    FieldManager.UpdateChildren(Me, IsPosted)
                End Using
                OnAfterInsertUpdate(IsPosted)
            End Using
        End Sub

        ''' <summary>
        ''' Deletes by Id alone; the parent argument plays no part in the call.
        ''' </summary>
        Protected Overloads Sub OnDeleteSelf(ByVal parent As PurchaseDelivery)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deletePurchaseDeliveryLine]"
                    With cmd
                        .Parameters.AddWithValue("@PurchaseDeliveryLineId", Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region " ClonePurchaseLine "
        ''' <summary>
        ''' After the base clone, the order quantity is set to the delivered quantity, and
        ''' back-order, invoice, return and credit quantities are cleared so the copy carries no
        ''' downstream history. Rules are then run explicitly, because LoadProperty does not trigger
        ''' them.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()

            LoadProperty(_QuantityOrderProperty, QuantityDeliver)
            LoadProperty(_QuantityBackOrderProperty, 0D)
            LoadProperty(_QuantityDeliverProperty, QuantityDeliver)
            LoadProperty(_QuantityInvoiceProperty, 0D)
            LoadProperty(_QuantityReturnProperty, 0D)
            LoadProperty(_QuantityCreditProperty, 0D)

            CheckRules(ValidationRuleState.OnFetch)

        End Sub
#End Region

    End Class

End Namespace
