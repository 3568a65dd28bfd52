' Represents one line of a purchase credit and keeps its credited, returned and back-ordered
' quantities consistent while the credit is still unprocessed. The base class's generic Quantity
' is mapped onto the credited quantity, so shared cost and tax logic works in credit terms.
' Property changes cascade into UpdateQuantities, CanWriteProperty locks fields that an order link
' or licence makes fixed, and the validation rules check the same quantities against invoiced
' history and licensed modules, skipping every check once the root credit is processed.
' Child_Create or OnFetch fills the fields, OnInsertUpdate writes them through a merge stored
' procedure between two overridable hooks and then saves children, and OnDeleteSelf removes the
' row.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Data
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Extensions
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports System.ComponentModel

Namespace Creditors.Transaction

    ''' <summary>
    ''' Must be subclassed; the subclasses supply the creation, fetch and save entry points that
    ''' call the protected helpers below.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class PurchaseCreditLine : Inherits PurchaseLine(Of PurchaseCreditLine)

        ''' <summary>
        ''' Read only inside the assembly and sent as the returned quantity when a posted line is
        ''' saved; unposted saves send zero instead.
        ''' </summary>
        Protected Shared ReadOnly _HistoricalQuantityReturnedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(PurchaseCreditLine), New PropertyInfo(Of Decimal)("HistoricalQuantityReturned"))

#Region " Quantity "

        ''' <summary>
        ''' Credited quantity stands in for the base class's quantity, so base calculations and the
        ''' cost reconciliation in OnFetch all divide or multiply by QuantityCredit.
        ''' </summary>
        Protected Overrides Property Quantity As Decimal
            Get
                Return Me.QuantityCredit
            End Get
            Set(value As Decimal)
                Me.QuantityCredit = value
            End Set
        End Property

        ''' <summary>
        ''' The quantity handed back to an order is the back-ordered quantity.
        ''' </summary>
        Protected Overrides ReadOnly Property QuantityForOrder As Decimal
            Get
                Return Me.QuantityBackOrder
            End Get
        End Property

        Friend ReadOnly Property HistoricalQuantityReturned As Decimal
            Get
                Return GetProperty(_HistoricalQuantityReturnedProperty)
            End Get
        End Property

        ''' <summary>
        ''' When the root credit has an order, a copied line starts with no back order and no
        ''' return, so it cannot double-count against that order. RootParent must be a
        ''' PurchaseCredit or the cast fails.
        ''' </summary>
        Public Overrides Function Copy() As Core.Transaction.ITransactionLine
            Dim line As PurchaseCreditLine = DirectCast(MyBase.Copy(), PurchaseCreditLine)

            If DirectCast(Me.RootParent, PurchaseCredit).HasOrder Then
                line.LoadProperty(_QuantityBackOrderProperty, 0D)
                line.LoadProperty(_QuantityReturnProperty, 0D)
            End If

            Return line
        End Function

        ''' <summary>
        ''' Only credited and returned quantity changes trigger the cascade; other properties go
        ''' straight to the base handling.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(propertyName As String)
            MyBase.OnPropertyChanged(propertyName)

            If propertyName.Equals(_QuantityCreditProperty.Name) OrElse _
               propertyName.Equals(_QuantityReturnProperty.Name) Then
                UpdateQuantities(propertyName)
            End If
        End Sub

        ''' <summary>
        ''' Recalculates dependent quantities only while the root credit is unprocessed. For an
        ''' order-linked line, a credit of 5 against 3 net delivered sets the return to 3, while a
        ''' credit of 2 sets the return to 2; absolute values are compared so negative quantities
        ''' are capped the same way.
        ''' </summary>
        Private Sub UpdateQuantities(propertyName As String)

            If Me.Parent Is Nothing OrElse _
               Not DirectCast(Me.Parent, IPurchaseTransactionLineList).RootParent.IsProcessed Then

                Dim lines As PurchaseCreditLineList = DirectCast(DirectCast(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionLines, PurchaseCreditLineList)
                ' List change events are suppressed while several quantities change together, and
                ' the previous setting is put back in the Finally block even if a step throws.
                Dim raiseEvents As Boolean = lines.RaiseListChangedEvents
                lines.RaiseListChangedEvents = False

                Try
                    If propertyName = _QuantityCreditProperty.Name Then

                        ' The cap against net delivered applies only to lines linked to an order
                        ' line.
                        If Me.SourceOrderLineId > 0 Then
                            Me.QuantityReturn = If(
                                Math.Abs(Me.QuantityCredit) > Math.Abs(Me.QuantityNetDelivered), Me.QuantityNetDelivered, Me.QuantityCredit)
                            Me.CheckRules(_QuantityCreditProperty)
                        End If
                    ElseIf propertyName = _QuantityReturnProperty.Name Then
                        If Me.SourceOrderLineId > 0 Then
                            ' On an order-linked line, whatever is returned is also put on back
                            ' order.
                            Me.QuantityBackOrder = Me.QuantityReturn
                            Me.CheckRules(_QuantityReturnProperty)
                        End If
                    End If

                    ' Without the deliveries licence, return must mirror credit; this matches
                    ' ValidateQuantityReturnBasedOnLicensingAndStops so that rule never fails
                    ' after an edit.
                    If Not LicenseRights.ModuleRights.HasPurchaseDeliveries Then
                        Me.QuantityReturn = Me.QuantityCredit
                    End If

                    ' Without the orders licence, back order is forced to zero, matching
                    ' ValidateQuantityBackOrderBasedOnLicensingAndStops.
                    If Not LicenseRights.ModuleRights.HasPurchaseOrders Then
                        Me.QuantityBackOrder = 0
                    End If
                Finally
                    lines.RaiseListChangedEvents = raiseEvents
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Empty by default; OnInsertUpdate calls it after opening the connection manager and
        ''' before building the merge command.
        ''' </summary>
        Protected Overridable Sub OnBeforeInsertUpdate(IsPosted As Boolean)
        End Sub

        ''' <summary>
        ''' Empty by default; runs after the merge and the child updates, still inside the same
        ''' connection manager scope.
        ''' </summary>
        Protected Overridable Sub OnAfterInsertUpdate(IsPosted As Boolean)
        End Sub

        ''' <summary>
        ''' Deliver, invoice and order quantities are never writable on a credit line; the remaining
        ''' checks depend on how the line is linked to an order.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_QuantityDeliverProperty.Name) OrElse _
                propertyName.Equals(_QuantityInvoiceProperty.Name) OrElse _
                propertyName.Equals(_QuantityOrderProperty.Name) Then

                Return False
            End If

            ' Any non-zero order line link freezes the account type and account.
            If Not Me.SourceOrderLineId = 0 Then

                ' Do not update the account type and charge code of a line when it is attached to an order.
                If propertyName.Equals(_AccountTypeProperty.Name) OrElse _
                    propertyName.Equals(_AccountProperty.Name) Then

                    Return False
                End If
            End If

            ' Credited and returned quantities are fixed for lines that carry an order but no
            ' order line.
            If propertyName.Equals(_QuantityReturnProperty.Name) OrElse _
               propertyName.Equals(_QuantityCreditProperty.Name) Then

                ' we can not change Quantities for a line that was created by splitting an order line (i.e. delivery free order)
                If Me.SourceOrderId <> 0 AndAlso Me.SourceOrderLineId = 0 Then
                    Return False
                End If
            End If

            ' A line with no order link on a credit that does have an order cannot take returns or
            ' back orders, since there is no order line to return against.
            If propertyName.Equals(_QuantityReturnProperty.Name) OrElse _
               propertyName.Equals(_QuantityBackOrderProperty.Name) Then

                If Me.SourceOrderId = 0 AndAlso Me.SourceOrderLineId = 0 Then
                    Dim credit As PurchaseCredit = TryCast(Me.RootParent, PurchaseCredit)
                    ' The null-conditional comparison yields Nothing when the root is not a
                    ' PurchaseCredit, which If treats as false, so such lines fall through to the
                    ' base check.
                    If credit?.HasOrder = True Then Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function
#End Region
#Region " Business Rules "

        ''' <summary>
        ''' Priority -1 makes QuantityChanged run before the default-priority tax and quantity
        ''' rules, and the licensing rules at priority 2 run last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of PurchaseCreditLine)(AddressOf QuantityChanged, _QuantityCreditProperty, -1)

            ValidationRules.AddRule(Of PurchaseCreditLine)(AddressOf CalculateTax, _QuantityCreditProperty)
            ValidationRules.AddRule(Of PurchaseCreditLine)(AddressOf ValidateQuantityCredited, _QuantityCreditProperty)

            ValidationRules.AddRule(Of PurchaseCreditLine)(AddressOf ValidateQuantityReturned, _QuantityReturnProperty)
            ValidationRules.AddRule(Of PurchaseCreditLine)(AddressOf ValidateQuantityBackOrdered, _QuantityBackOrderProperty)

            ValidationRules.AddRule(Of PurchaseCreditLine)(AddressOf ValidateQuantityBackOrderBasedOnLicensingAndStops, _QuantityBackOrderProperty, 2)
            ValidationRules.AddRule(Of PurchaseCreditLine)(AddressOf ValidateQuantityReturnBasedOnLicensingAndStops, _QuantityReturnProperty, 2)

            ' Changing the credited quantity also rechecks back-order rules, because
            ' UpdateQuantities can move back order when credit changes.
            ValidationRules.AddDependentProperty(_QuantityCreditProperty, _QuantityBackOrderProperty)

            ' Re-evaluates the WarningTotal rules whenever the credited quantity changes.
            ValidationRules.AddDependentProperty(_QuantityCreditProperty.Name, "WarningTotal")
        End Sub

        ''' <summary>
        ''' Limits an order-linked credit to what is still uncredited: with 10 invoiced and 4
        ''' already credited, up to 6 passes and 7 fails. Signs are ignored through Math.Abs.
        ''' </summary>
        Private Shared Function ValidateQuantityCredited(target As PurchaseCreditLine, e As RuleArgs) As Boolean

            If target.Parent IsNot Nothing AndAlso _
                DirectCast(target.Parent, IPurchaseTransactionLineList).RootParent.IsProcessed Then

                Return True
            End If

            With target
                If .SourceOrderLineId > 0 AndAlso Math.Abs(.QuantityCredit) > (Math.Abs(.QuantityInvoiced) - Math.Abs(.QuantityCredited)) Then
                    e.Description = "Quantity credit cannot be greater than the quantity invoiced less what has been credited."
                    Return False
                End If
            End With

            Return True

        End Function

        ''' <summary>
        ''' Passes for processed credits; otherwise any non-zero back order fails when purchase
        ''' orders are not licensed.
        ''' </summary>
        Private Shared Function ValidateQuantityBackOrderBasedOnLicensingAndStops(target As PurchaseCreditLine, e As RuleArgs) As Boolean

            If target.Parent IsNot Nothing AndAlso _
                DirectCast(target.Parent, IPurchaseTransactionLineList).RootParent.IsProcessed Then

                Return True
            End If

            If Not target.QuantityBackOrder = 0 AndAlso Not LicenseRights.ModuleRights.HasPurchaseOrders Then
                e.Description = "Quantity back order must be zero as there is no licensing for purchase orders."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Passes for processed credits; otherwise, without the deliveries licence, return must
        ''' equal credit exactly.
        ''' </summary>
        Private Shared Function ValidateQuantityReturnBasedOnLicensingAndStops(target As PurchaseCreditLine, e As RuleArgs) As Boolean

            If target.Parent IsNot Nothing AndAlso _
                DirectCast(target.Parent, IPurchaseTransactionLineList).RootParent.IsProcessed Then

                Return True
            End If

            With target
                If Not .QuantityReturn = .QuantityCredit AndAlso Not LicenseRights.ModuleRights.HasPurchaseDeliveries Then
                    e.Description = "Quantity return must be the same as quantity credit as there is no licensing for purchase returns."
                    Return False
                End If
            End With

            Return True
        End Function

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Protected so instances are only created through subclasses and the CSLA child factory
        ''' methods.
        ''' </summary>
        Protected Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' New lines default to a credit of 1. Return starts at 1 only without the deliveries
        ''' licence, so the return licensing rule is satisfied from the start; otherwise return
        ''' starts at 0. Extended properties are loaded for id 0 because no stored id exists yet.
        ''' </summary>
        Protected Overloads Sub Child_Create()
            MyBase.LoadProperty(_IdProperty, GetNextId())
            MyBase.LoadProperty(_QuantityCreditProperty, 1D)
            MyBase.LoadProperty(_QuantityReturnProperty, If(Not LicenseRights.ModuleRights.HasPurchaseDeliveries, 1D, 0D))
            MyBase.LoadProperty(Of Core.ExtendedProperties.ExtendedPropertyList)(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(GetType(PurchaseCreditLine).Name, 0))
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Loads a stored row, mostly in foreign currency amounts, then reconciles unit costs
        ''' against line costs using the currency's decimal places.
        ''' </summary>
        Protected Sub OnFetch(edr As ExtendedSafeDataReader, _
                              accountType As PurchaseLineType, _
                              currencyDetails As CurrencyDetailInfo)

            With edr
                MyBase.LoadProperty(_IdProperty, .GetInteger("PurchaseCreditLineId"))
                MyBase.LoadProperty(_AccountTypeProperty, accountType)
                MyBase.LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                MyBase.LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                MyBase.LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                MyBase.LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                MyBase.LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                MyBase.LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                MyBase.LoadProperty(_DescriptionProperty, .GetString("Description"))
                MyBase.LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                MyBase.LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                MyBase.LoadProperty(_QuantityCreditProperty, .GetDecimal("QuantityCredit"))
                MyBase.LoadProperty(_QuantityReturnProperty, .GetDecimal("QuantityReturn"))
                MyBase.LoadProperty(_QuantityBackOrderProperty, .GetDecimal("QuantityBackorder"))
                MyBase.LoadProperty(_CostExclusiveProperty, .GetDecimal("ForeignCost"))
                MyBase.LoadProperty(_CostInclusiveProperty, .GetDecimal("ForeignCostIncl"))
                MyBase.LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                MyBase.LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
                ' Discount is rounded to two places away from zero, so 12.345 loads as 12.35.
                MyBase.LoadProperty(_DiscountPercentageProperty, Math.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
                MyBase.LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                MyBase.LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                MyBase.LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))
                MyBase.LoadProperty(_NotesProperty, .GetString("Notes"))
                MyBase.LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                MyBase.LoadProperty(_QuantityCreditedProperty, .GetDecimal("QuantityCredited"))
                MyBase.LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced"))
                MyBase.LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered"))
                MyBase.LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))
                MyBase.LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                MyBase.LoadProperty(_StageProperty, .GetInteger("StageId"))
                MyBase.LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))

                'Only the foreign cost or the unit cost is stored in the UI and datebase.  
                'The other cost has to be calculated from these costs.
                MyBase.LoadProperty(_UnitCostExclusiveProperty, If(Me.Quantity = 0 OrElse Math.Round(Me.UnitCostExclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = Me.CostExclusive, Me.UnitCostExclusive, Me.CostExclusive.SafeDivide(Me.Quantity)))
                ' Here Quantity is the QuantityCredit just loaded. With quantity 3, unit cost
                ' 3.33, line cost 10.00 and 2 decimals, 3.33 times 3 rounds to 9.99, not 10.00, so
                ' the unit cost becomes 10.00 divided by 3; a zero quantity keeps the stored unit
                ' cost.
                MyBase.LoadProperty(_UnitCostInclusiveProperty, If(Me.Quantity = 0 OrElse Math.Round(Me.UnitCostInclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = Me.CostInclusive, Me.UnitCostInclusive, Me.CostInclusive.SafeDivide(Me.Quantity)))

            End With

            ' Extended properties are fetched after the id is loaded so they bind to this line's
            ' stored id.
            MyBase.LoadProperty(Of Core.ExtendedProperties.ExtendedPropertyList)(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(GetType(PurchaseCreditLine).Name, Me.Id))

        End Sub

        ''' <summary>
        ''' Saves the line through the merge procedure; IsPosted decides whether the historical
        ''' return and stock values are sent or left empty.
        ''' </summary>
        Protected Sub OnInsertUpdate(parent As PurchaseCredit, _
                                     IsPosted As Boolean)

            ' Lines with no account are skipped entirely: no hooks run and nothing is written.
            If Me.Account <> 0 Then
                Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Me.OnBeforeInsertUpdate(IsPosted)
                    Using cmd = ctx.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[cr].[mergePurchaseCreditLine]"

                        With cmd.Parameters
                            ' InputOutput lets the procedure hand back the id assigned to a new
                            ' line.
                            With .AddWithValue("@PurchaseCreditLineId", Me.Id)
                                .Direction = ParameterDirection.InputOutput
                            End With
                            .AddWithValue("@PurchaseCreditId", parent.Id)
                            ' The account fields map to different parameters per line type; job,
                            ' job stock and service types use Account2 as the product where shown,
                            ' and the structured product type sends Account2 as the product and
                            ' Account as the structured product.
                            Select Case Me.AccountType
                                Case PurchaseLineType.GL
                                    .AddWithValue("@AccountId", Me.Account)
                                Case PurchaseLineType.IC
                                    .AddWithValue("@ProductId", Me.Account)
                                Case PurchaseLineType.JC
                                    .AddWithValue("@JobId", Me.Account)
                                    .AddWithValue("@Charge", Me.Charge)
                                Case PurchaseLineType.JS
                                    .AddWithValue("@JobId", Me.Account)
                                    .AddWithValue("@ProductId", Me.Account2)
                                    .AddWithValue("@Charge", Me.Charge)
                                Case PurchaseLineType.FA
                                    .AddWithValue("@FixedAssetId", Me.Account)
                                Case PurchaseLineType.SV
                                    .AddWithValue("@ServiceRequestId", Me.Account)
                                    .AddWithValue("@ProductId", Me.Account2)
                                Case PurchaseLineType.SP
                                    .AddWithValue("@ProductId", Me.Account2)
                                    .AddWithValue("@StructuredProductId", Me.Account)
                            End Select

                            .AddWithValue("@PurchaseLineTypeId", Convert.ToInt32(Me.AccountType))
                            .AddWithValue("@LineNo", Me.LineNo)
                            .AddWithValue("@SourceDocumentId", Me.SourceDocumentId)
                            .AddWithValue("@SourceDocumentType", Me.SourceDocumentType)
                            .AddWithValue("@SourceDocumentNumber", Me.SourceDocumentNumber)
                            .AddWithValue("@SourceLineId", Me.SourceLineId)
                            .AddWithValue("@SourceOrderId", Me.SourceOrderId)
                            ' An unposted line with no order line link sends NULL rather than zero
                            ' for the order line.
                            .AddWithValue("@SourceOrderLineId", IIf(IsPosted = True Or Me.SourceOrderLineId <> 0, Me.SourceOrderLineId, DBNull.Value))
                            .AddWithValue("@Description", Me.Description)
                            .AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                            .AddWithValue("@ProjectId", Me.Project)
                            .AddWithValue("@LocationId", Me.Location)
                            .AddWithValue("@PricingMethodId", Me.PricingMethod)
                            .AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                            .AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)
                            .AddWithValue("@QuantityCredit", Me.QuantityCredit)
                            .AddWithValue("@QuantityReturn", Me.QuantityReturn)
                            .AddWithValue("@QuantityBackorder", Me.QuantityBackOrder)
                            .AddWithValue("@QuantityReturned", If(IsPosted, Me.HistoricalQuantityReturned, 0D))
                            ' Stock values, base and foreign, are only recorded for posted saves
                            ' and are NULL otherwise.
                            .AddWithValue("@StockValue", IIf(IsPosted = True, Me.BaseStockValue, DBNull.Value))
                            .AddWithValue("@UnitCost", Me.BaseUnitCostExclusive)
                            .AddWithValue("@UnitCostIncl", Me.BaseUnitCostInclusive)
                            .AddWithValue("@Cost", Me.BaseCostExclusive)
                            .AddWithValue("@CostIncl", Me.BaseCostInclusive)
                            .AddWithValue("@DiscountPercentage", Me.DiscountPercentage)
                            .AddWithValue("@Discount", Me.BaseDiscount)
                            .AddWithValue("@TaxCodeId", Me.TaxCode)
                            .AddWithValue("@Tax", Me.BaseTax)
                            .AddWithValue("@Total", Me.BaseTotal)
                            .AddWithValue("@ForeignStockValue", IIf(IsPosted = True, Me.StockValue, DBNull.Value))
                            .AddWithValue("@ForeignUnitCost", Me.UnitCostExclusive)
                            .AddWithValue("@ForeignUnitCostIncl", Me.UnitCostInclusive)
                            .AddWithValue("@ForeignCost", Me.CostExclusive)
                            .AddWithValue("@ForeignCostIncl", Me.CostInclusive)
                            .AddWithValue("@ForeignDiscount", Me.Discount)
                            .AddWithValue("@ForeignTax", Me.Tax)
                            .AddWithValue("@ForeignTotal", Me.Total)
                            .AddWithValue("@CostCentreId", Me.CostCentre)
                            .AddWithValue("@StageId", Me.Stage)
                            .AddWithValue("@CostCategoryId", Me.CostCategory)
                            .AddWithValue("@Notes", Me.Notes)
                            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        End With

                        cmd.ExecuteNonQuery()

                        If MyBase.IsNew Then
                            ' Only new lines read the id back, so children saved next see the
                            ' stored id.
                            MyBase.LoadProperty(_IdProperty, Convert.ToInt32(DirectCast(cmd.Parameters("@PurchaseCreditLineId"), SqlParameter).Value))
                        End If

                        ' Children are saved after the line row exists, passing the same posted
                        ' flag down.
                        Me.FieldManager.UpdateChildren(Me, IsPosted)

                    End Using
                    Me.OnAfterInsertUpdate(IsPosted)

                End Using
            End If

        End Sub

        ''' <summary>
        ''' Deletes only this line's row by id; the parent argument is not used here.
        ''' </summary>
        Protected Sub OnDeleteSelf(parent As PurchaseCredit)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deletePurchaseCreditLine]"
                    With cmd.Parameters
                        .AddWithValue("@PurchaseCreditLineId", Me.Id)
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Copy "

        ''' <summary>
        ''' A cloned line drops all order, delivery, invoice, return and back-order quantities,
        ''' keeping only the credited quantity.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()

            Me.LoadProperty(_QuantityOrderProperty, 0D)
            Me.LoadProperty(_QuantityBackOrderProperty, 0D)
            Me.LoadProperty(_QuantityDeliverProperty, 0D)
            Me.LoadProperty(_QuantityInvoiceProperty, 0D)
            Me.LoadProperty(_QuantityReturnProperty, 0D)
            Me.LoadProperty(_QuantityCreditProperty, Me.QuantityCredit)
            ' Rules are rerun in the fetch state so the cleared quantities are validated against
            ' the clone's new values.
            Me.CheckRules(ValidationRuleState.OnFetch)
        End Sub

#End Region

    End Class

End Namespace
