' Keeps the ordered, delivered and invoiced quantities of a purchase invoice line in step, and
' reads and writes the line through stored procedures. A change to the invoice or delivery
' quantity goes through PropertyHasChanged into UpdateQuantities, which recomputes the other
' quantities while list change events are muted. Validation rules then check the result against
' purchase order and delivery licensing, and the licensing rules are given the highest priority so
' their messages are not overwritten. OnFetch loads a row and reconciles unit costs with totals.
' OnInsertUpdate saves base and foreign amounts, wraps the save in before and after hooks that
' subclasses may override, and then saves child objects.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Transaction

    ''' <summary>
    ''' Subclasses provide the concrete line kinds; Serializable lets CSLA copy the object graph
    ''' when it clones or moves it.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class PurchaseInvoiceLine
        Inherits PurchaseLine(Of PurchaseInvoiceLine)

#Region " Business Properties & Methods "

#Region " Properties "

        ''' <summary>
        ''' Read-only value that OnInsertUpdate sends as the delivered quantity, but only when the
        ''' line is posted.
        ''' </summary>
        Protected Shared ReadOnly _HistoricalQuantityDeliveredProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(PurchaseInvoiceLine), New PropertyInfo(Of Decimal)("HistoricalQuantityDelivered"))

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Maps the base class's generic quantity onto the invoice quantity, so base calculations
        ''' and the unit cost checks in OnFetch work per invoiced unit.
        ''' </summary>
        Protected Overrides Property Quantity() As Decimal
            Get
                Return QuantityInvoice
            End Get
            Set(value As Decimal)
                QuantityInvoice = value
            End Set
        End Property

#End Region

#Region " Custom "

        Public ReadOnly Property HistoricalQuantityDelivered() As Decimal
            Get
                Return GetProperty(_HistoricalQuantityDeliveredProperty)
            End Get
        End Property

#End Region

#Region " PropertyHasChange Methods "

        ''' <summary>
        ''' The base handler runs first; only changes to the delivery or invoice quantity go on to
        ''' recompute the linked quantities.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            If propertyName.Equals(_QuantityDeliverProperty.Name) OrElse propertyName.Equals(_QuantityInvoiceProperty.Name) Then UpdateQuantities(propertyName)

        End Sub

#End Region

#Region " Business Methods "

#Region " Private "

        ''' <summary>
        ''' Any value assigned here under the delivery name runs only the order step, because both
        ''' invoice blocks test PropertyName; this bounds the cascade.
        ''' </summary>
        Private Sub UpdateQuantities(ByVal PropertyName As String)

            'Lets not update order or deliver if already processed.
            If Parent IsNot Nothing AndAlso Not CType(Parent, IPurchaseTransactionLineList).RootParent.IsProcessed Then
                ' Muting events on the root's whole line list stops every assignment below from
                ' raising a list change while the quantities are half updated.
                With CType(CType(Parent, IPurchaseTransactionLineList).RootParent.TransactionLines, PurchaseInvoiceLineList)
                    ' The earlier flag is kept so the Finally block restores it, even when an
                    ' assignment throws, rather than leaving events on or off.
                    Dim raiseEvents As Boolean = .RaiseListChangedEvents
                    Try
                        .RaiseListChangedEvents = False

                        'We need to update the deliver quantities as well.
                        If PropertyName = _QuantityInvoiceProperty.Name Then
                            If SourceOrderLineId <> 0 Then
                                ' Example: NetInvoiced 2, Invoice 3, NetDelivered 4 gives 5 > 4,
                                ' so deliver becomes (2 + 3) - 4 = 1; with NetDelivered 6 the test
                                ' 5 > 6 fails and deliver becomes 0.
                                QuantityDeliver = If((Math.Abs(QuantityNetInvoiced) + Math.Abs(QuantityInvoice)) > Math.Abs(QuantityNetDelivered), (QuantityNetInvoiced + QuantityInvoice) - QuantityNetDelivered, 0)
                            ElseIf SourceOrderLineId = 0 Then
                                ' A line with no source order line delivers exactly what it
                                ' invoices.
                                QuantityDeliver = QuantityInvoice
                            End If
                        End If

                        ' The order quantity is raised when the line has no source line and the
                        ' order is smaller in magnitude than both other quantities, and it is
                        ' always reset when there is no source order line.
                        If (SourceLineId <= 0 AndAlso Math.Abs(QuantityOrder) < Math.Abs(QuantityDeliver) AndAlso Math.Abs(QuantityOrder) < Math.Abs(QuantityInvoice)) OrElse SourceOrderLineId = 0 Then
                            ' Takes whichever quantity is larger in magnitude; for deliver 1 and
                            ' invoice 3 the order becomes 3, and on equal magnitudes the invoice
                            ' quantity wins.
                            QuantityOrder = If(Math.Abs(QuantityDeliver) > Math.Abs(QuantityInvoice), QuantityDeliver, QuantityInvoice)
                        End If

                        'Check out if deliveries and orders are licensed to gather their values from invoice. 
                        If PropertyName = _QuantityInvoiceProperty.Name Then

                            ' These steps run after the calculations above, so without a licence
                            ' they override whatever delivery or order value was worked out.
                            If Not Licensing.LicenseRights.ModuleRights.HasPurchaseDeliveries Then
                                QuantityDeliver = QuantityInvoice
                            End If

                            If Not Licensing.LicenseRights.ModuleRights.HasPurchaseOrders Then
                                QuantityOrder = QuantityInvoice
                                ' Rechecks the order rules at once, because the value was forced
                                ' here.
                                CheckRules(_QuantityOrderProperty)
                            End If

                        End If

                    Finally
                        .RaiseListChangedEvents = raiseEvents
                    End Try
                End With
            End If


        End Sub

        Protected Overridable Sub OnBeforeInsertUpdate(IsPosted As Boolean)


        End Sub

        Protected Overridable Sub OnAfterInsertUpdate(IsPosted As Boolean)


        End Sub

#End Region

#End Region

#Region " Authorization Rules "

        ''' <summary>
        ''' The checks run in order, so the read-only quantity fields are refused before any other
        ''' condition is tried.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_QuantityCreditProperty.Name) OrElse propertyName.Equals(_QuantityReturnProperty.Name) OrElse propertyName.Equals(_QuantityBackOrderProperty.Name) Then

                Return False 'These properties are readonly and only maintained by the programme.

            ElseIf SourceOrderLineId <> 0 AndAlso (propertyName.Equals(_AccountTypeProperty.Name) OrElse propertyName.Equals(_AccountProperty.Name)) Then

                Return False

            ElseIf SourceDocumentType = "PurchaseDelivery" AndAlso
            propertyName.Contains("Quantity") AndAlso
            Parent IsNot Nothing Then

                Return False

            Else

                Return MyBase.CanWriteProperty(propertyName)

            End If

        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' CSLA runs rules in ascending priority, so QuantityChanged (-1) runs before tax and range
        ''' checks (1), and the licensing checks (3) run last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf QuantityChanged, _QuantityInvoiceProperty, -1)
            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf CalculateTax, _QuantityInvoiceProperty, 1)
            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf QuantityOrderRequired, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf ValidateQuantityInvoiced, _QuantityInvoiceProperty, 1)
            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf ValidateQuantityDelivered, _QuantityDeliverProperty, 1)
            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf ValidateQuantityOrdered, _QuantityOrderProperty, 1)
            ' Priority 2 reruns the invoice and delivery checks whenever the order quantity
            ' changes, after the order's own checks.
            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf ValidateQuantityInvoiced, _QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf ValidateQuantityDelivered, _QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf ValidateQuantityOrderBasedOnLicensingAndStops, _QuantityOrderProperty, 3) 'I need to make sure these rules get run last or otherwise custom errors will be overwritten.
            ValidationRules.AddRule(Of PurchaseInvoiceLine)(AddressOf ValidateQuantityDeliverBasedOnLicensingAndStops, _QuantityDeliverProperty, 3) 'I need to make sure these rules get run last or otherwise custom errors will be overwritten.

            ' Checking the order quantity also rechecks the delivery and invoice rules, since each
            ' rule compares against the others.
            ValidationRules.AddDependentProperty(_QuantityOrderProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_QuantityOrderProperty, _QuantityInvoiceProperty)
            ' An invoice quantity change also rechecks the rules attached to WarningTotal.
            ValidationRules.AddDependentProperty(_QuantityInvoiceProperty.Name, "WarningTotal")

        End Sub

        ''' <summary>
        ''' Fails only when the order and invoice quantities differ and purchase orders are not
        ''' licensed; for example, order 5 against invoice 3 without that licence fails with the
        ''' message below.
        ''' </summary>
        Private Shared Function ValidateQuantityOrderBasedOnLicensingAndStops(ByVal target As PurchaseInvoiceLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            'There is no point having invalid values in order fields if the transaction has already been processed with valid values (Dont block user from saving them)
            If target.Parent IsNot Nothing AndAlso CType(target.Parent, IPurchaseTransactionLineList).RootParent.IsProcessed Then Return True

            With target
                If .QuantityOrder <> .QuantityInvoice Then
                    If Licensing.LicenseRights.ModuleRights.HasPurchaseOrders = False Then
                        e.Description = "Quantity order must be the same as quantity invoice as there is no licensing for purchase orders."
                        Return False
                    End If
                End If
            End With

            Return True

        End Function

        ''' <summary>
        ''' Mirrors the order check for delivery: with no delivery licence, the delivery quantity
        ''' has to equal the invoice quantity unless the root is processed.
        ''' </summary>
        Private Shared Function ValidateQuantityDeliverBasedOnLicensingAndStops(ByVal target As PurchaseInvoiceLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.Parent IsNot Nothing AndAlso CType(target.Parent, IPurchaseTransactionLineList).RootParent.IsProcessed Then Return True

            With target
                If .QuantityDeliver <> .QuantityInvoice Then
                    If Licensing.LicenseRights.ModuleRights.HasPurchaseDeliveries = False Then
                        e.Description = "Quantity deliver must be the same as quantity invoice as there is no licensing for purchase deliveries."
                        Return False
                    End If
                End If
            End With

            Return True

        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so that only subclasses and the CSLA data portal create instances.
        ''' </summary>
        Protected Sub New()
        End Sub

#End Region

#Region " Child Methods "

#Region " Create "

        ''' <summary>
        ''' LoadProperty sets values without running rules or PropertyHasChanged, so these defaults
        ''' do not set off the quantity cascade.
        ''' </summary>
        Protected Overloads Sub Child_Create()

            ' GetNextId supplies the Id a new line holds until OnInsertUpdate reads the stored Id
            ' back.
            LoadProperty(_IdProperty, GetNextId)

            'Default quantites to 1 so when users select line, things will happy.
            LoadProperty(_QuantityInvoiceProperty, 1)
            LoadProperty(_QuantityDeliverProperty, 1)
            LoadProperty(_QuantityOrderProperty, 1)

            LoadProperty(_DeliveryDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            ' Extended properties are keyed by the type name and Id 0, because the line has no
            ' stored Id yet.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseInvoiceLine).Name, 0))

            ' The base creation runs after these defaults are loaded.
            MyBase.Child_Create()
        End Sub

#End Region

#Region " Fetch "

        ''' <summary>
        ''' Columns prefixed Foreign go into the unprefixed cost properties and Tax goes into
        ''' BaseTax, matching the parameters that OnInsertUpdate writes.
        ''' </summary>
        Protected Sub OnFetch(edr As ExtendedSafeDataReader, accountType As Core.Enumerations.PurchaseLineType, currencyDetails As Platform.Common.CurrencyDetailInfo)

            'Caution: You can use this in your custom child purchase classes, but make sure you cast them as children.
            With edr
                '(the cast) This should only apply to the child objects, not simple properties.
                LoadProperty(_IdProperty, .GetInteger("PurchaseInvoiceLineId"))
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
                LoadProperty(_QuantityInvoiceProperty, .GetDecimal("QuantityInvoice"))
                LoadProperty(_QuantityDeliverProperty, .GetDecimal("QuantityDeliver"))
                LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrder"))
                LoadProperty(_CostExclusiveProperty, .GetDecimal("ForeignCost"))
                LoadProperty(_CostInclusiveProperty, .GetDecimal("ForeignCostIncl"))
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
                ' Rounded to 2 places away from zero, so 12.345 loads as 12.35.
                LoadProperty(_DiscountPercentageProperty, Math.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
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
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))

                'This was necessary to make sure foreign calcs are correct. Unit and total calculations must be based according to the quantity.
                LoadProperty(_UnitCostExclusiveProperty, If(Quantity = 0 OrElse Math.Round(UnitCostExclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostExclusive, UnitCostExclusive, CostExclusive.SafeDivide(Quantity)))
                LoadProperty(_UnitCostInclusiveProperty, If(Quantity = 0 OrElse Math.Round(UnitCostInclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostInclusive, UnitCostInclusive, CostInclusive.SafeDivide(Quantity)))

            End With 'edr.

            ' Loaded after the Id is set, so the extended properties match the stored line.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseInvoiceLine).Name, Id))

        End Sub

#End Region

#Region " Insert, Update & Delete "

        ''' <summary>
        ''' IsPosted changes which values are sent for the order line, the delivered quantity and
        ''' the stock values, and it is also passed to the hooks and to the child updates.
        ''' </summary>
        Protected Sub OnInsertUpdate(parent As PurchaseInvoice, IsPosted As Boolean)
            ' A line with no account is not saved at all; the hooks and child updates are skipped
            ' as well.
            If Account = 0 Then Exit Sub 'Nothing to update!

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The hook runs inside the connection scope, so subclass work shares the save's
                ' connection.
                OnBeforeInsertUpdate(IsPosted)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergePurchaseInvoiceLine]"

                    With cmd
                        ' InputOutput lets the procedure return the Id assigned to a new line.
                        Dim IdParam As SqlClient.SqlParameter = .Parameters.AddWithValue("@PurchaseInvoiceLineId", Id)
                        IdParam.Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@PurchaseInvoiceId", parent.Id)

                        ' Each line type sends Account under its own parameter name, and some
                        ' types also send Account2 and Charge; a type not listed sends no account
                        ' parameter.
                        Select Case AccountType
                            Case Core.Enumerations.PurchaseLineType.GL
                                .Parameters.AddWithValue("@AccountId", Account)
                                'I will not load 2nd account for GL lines. That account is only involved on load. It is not purchased against.
                                '**Line carefully if you are adding the account 2 parameter to other lines.
                            Case Core.Enumerations.PurchaseLineType.IC
                                .Parameters.AddWithValue("@ProductId", Account)
                            Case Core.Enumerations.PurchaseLineType.JC
                                .Parameters.AddWithValue("@JobId", Account)
                                .Parameters.AddWithValue("@Charge", Charge)
                            Case Core.Enumerations.PurchaseLineType.JS
                                .Parameters.AddWithValue("@JobId", Account)
                                .Parameters.AddWithValue("@ProductId", Account2)
                                .Parameters.AddWithValue("@Charge", Charge)
                            Case Core.Enumerations.PurchaseLineType.FA
                                .Parameters.AddWithValue("@FixedAssetId", Account)
                            Case Core.Enumerations.PurchaseLineType.SV
                                .Parameters.AddWithValue("@ServiceRequestId", Account)
                                .Parameters.AddWithValue("@ProductId", Account2)
                                .Parameters.AddWithValue("@Charge", Charge)
                            Case Core.Enumerations.PurchaseLineType.SP
                                ' For structured product lines the roles are swapped: Account2 is
                                ' the product and Account is the structured product.
                                .Parameters.AddWithValue("@ProductId", Account2)
                                .Parameters.AddWithValue("@StructuredProductId", Account)
                        End Select

                        .Parameters.AddWithValue("@PurchaseLineTypeId", CInt(AccountType))
                        .Parameters.AddWithValue("@LineNo", Me.LineNo)
                        .Parameters.AddWithValue("@SourceDocumentId", SourceDocumentId)
                        .Parameters.AddWithValue("@SourceDocumentType", SourceDocumentType)
                        .Parameters.AddWithValue("@SourceDocumentNumber", SourceDocumentNumber)
                        .Parameters.AddWithValue("@SourceLineId", SourceLineId)
                        .Parameters.AddWithValue("@SourceOrderId", SourceOrderId)
                        ' IIf evaluates both branches, and it sends DBNull only for an unposted
                        ' line that has no order line.
                        .Parameters.AddWithValue("@SourceOrderLineId", IIf(IsPosted Or SourceOrderLineId <> 0, SourceOrderLineId, DBNull.Value))

                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .Parameters.AddWithValue("@ProjectId", Project)
                        .Parameters.AddWithValue("@LocationId", Location)
                        .Parameters.AddWithValue("@PricingMethodId", PricingMethod)
                        .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        .Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)

                        .Parameters.AddWithValue("@QuantityInvoice", QuantityInvoice)
                        .Parameters.AddWithValue("@QuantityOrder", QuantityOrder)
                        .Parameters.AddWithValue("@QuantityDeliver", QuantityDeliver)
                        ' Unposted lines send 0 for the delivered quantity.
                        .Parameters.AddWithValue("@QuantityDelivered", If(IsPosted, HistoricalQuantityDelivered, 0D))

                        'IIf IsPosted Then It is a straight update....
                        If TypeOf Me Is ICPurchaseInvoiceLine Then
                            ' Posted stock lines add the inventory on hand adjustment to the stock
                            ' value; unposted lines send DBNull.
                            .Parameters.AddWithValue("@StockValue", IIf(IsPosted, BaseStockValue + CType(Me, ICPurchaseInvoiceLine).BaseInventoryOnHandAdjustment, DBNull.Value))
                        Else
                            .Parameters.AddWithValue("@StockValue", IIf(IsPosted, BaseStockValue, DBNull.Value))
                        End If
                        ' The amounts below use the Base properties, and the Foreign group further
                        ' down uses the unprefixed properties.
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

                        'If IsPosted Then It is a straight update.
                        '&
                        'Caution: Foreign stock must be adjusted back to "Item Cost).
                        '**This is because warning totals are calculated from these fields.
                        If TypeOf Me Is ICPurchaseInvoiceLine Then
                            .Parameters.AddWithValue("@ForeignStockValue", IIf(IsPosted, StockValue + CType(Me, ICPurchaseInvoiceLine).InventoryOnHandAdjustment, DBNull.Value))
                        Else
                            .Parameters.AddWithValue("@ForeignStockValue", IIf(IsPosted, StockValue, DBNull.Value))
                        End If
                        .Parameters.AddWithValue("@ForeignUnitCost", UnitCostExclusive)
                        .Parameters.AddWithValue("@ForeignUnitCostIncl", UnitCostInclusive)
                        .Parameters.AddWithValue("@ForeignCost", CostExclusive)
                        .Parameters.AddWithValue("@ForeignCostIncl", CostInclusive)
                        .Parameters.AddWithValue("@ForeignDiscount", Discount)
                        .Parameters.AddWithValue("@ForeignTax", Tax)
                        .Parameters.AddWithValue("@ForeignTotal", Total)

                        .Parameters.AddWithValue("@CostCentreId", CostCentre)
                        .Parameters.AddWithValue("@StageId", Stage)
                        .Parameters.AddWithValue("@CostCategoryId", CostCategory)
                        .Parameters.AddWithValue("@Notes", Notes)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        .ExecuteNonQuery()
                        ' Only new lines take the Id returned by the procedure; existing lines
                        ' keep their Id.
                        If Me.IsNew Then LoadProperty(_IdProperty, CInt(IdParam.Value))
                    End With

                    ' Child objects are saved after the line row is written, so a new line already
                    ' has its stored Id at that point.
                    MyBase.FieldManager.UpdateChildren(Me, IsPosted)
                End Using

                ' Runs after the command is disposed but while the connection manager is still
                ' open.
                OnAfterInsertUpdate(IsPosted)
            End Using

        End Sub

        ''' <summary>
        ''' Deletes the stored row by the line's Id, on a company connection opened through the
        ''' connection manager.
        ''' </summary>
        Protected Sub OnDeleteSelf(parent As PurchaseInvoice)

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deletePurchaseInvoiceLine]"

                    With cmd
                        .Parameters.AddWithValue("@PurchaseInvoiceLineId", Id)
                        .ExecuteNonQuery()
                    End With
                End Using

            End Using

        End Sub

#End Region

#End Region

#Region " Other Methods "

        ''' <summary>
        ''' After the base clone, the copy is reset to a fresh line whose order and delivery equal
        ''' the invoice quantity and whose back order, return and credit are zero.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()

            'Set quantities to be the same. 
            LoadProperty(_QuantityOrderProperty, QuantityInvoice)
            LoadProperty(_QuantityBackOrderProperty, 0D)
            LoadProperty(_QuantityDeliverProperty, QuantityInvoice)
            LoadProperty(_QuantityInvoiceProperty, QuantityInvoice)
            LoadProperty(_QuantityReturnProperty, 0D)
            LoadProperty(_QuantityCreditProperty, 0D)

            ' The values above are loaded without running rules, so the rules are checked again
            ' here.
            CheckRules(Validation.ValidationRuleState.OnFetch)

        End Sub

#End Region

#End Region

    End Class

End Namespace
