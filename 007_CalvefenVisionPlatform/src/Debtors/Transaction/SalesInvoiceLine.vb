' Base class for invoice lines of a sales transaction, built on the generic SalesLine and
' specialised by line-type subclasses. As the user edits, PropertyHasChanged and UpdateQuantities
' keep the order, deliver and invoice quantities consistent with each other. CSLA rules then check
' those quantities against sales order and delivery licensing and against the customer's
' stop-order and stop-delivery flags. Subclasses call OnFetch to load a line from a data reader,
' OnInsertUpdate to save it through the mergeSalesInvoiceLine stored procedure, and OnDeleteSelf
' to remove it, each from their own data portal child methods. Which account-like columns are read
' or written depends on AccountType.
Imports Csla.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Licensing

Namespace Debtors.Transaction

    ''' <summary>
    ''' Invoice Line
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class SalesInvoiceLine
        Inherits SalesLine(Of SalesInvoiceLine)

#Region "Members"

        ''' <summary>
        ''' Both values are exposed read-only. HistoricalQuantityDelivered is sent to the database
        ''' as QuantityDelivered only on posted saves.
        ''' </summary>
        Protected Shared ReadOnly _HistoricalQuantityDeliveredProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SalesInvoiceLine), New PropertyInfo(Of Decimal)("HistoricalQuantityDelivered"))
        Protected Shared ReadOnly _DeliveredCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SalesInvoiceLine), New PropertyInfo(Of Decimal)("DeliveredCost"))

#End Region

#Region "Properties"

#Region "Core"

        ''' <summary>
        ''' For an invoice line the generic quantity is the invoiced quantity. Writing Quantity goes
        ''' through QuantityInvoice, so it triggers the same quantity syncing as editing
        ''' QuantityInvoice directly.
        ''' </summary>
        Public Overrides Property Quantity() As Decimal
            Get
                Return QuantityInvoice
            End Get
            Set(ByVal value As Decimal)
                QuantityInvoice = value
            End Set
        End Property

#End Region

#Region "Read Only"

        Protected ReadOnly Property HistoricalQuantityDelivered() As Decimal
            Get
                Return GetProperty(_HistoricalQuantityDeliveredProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveredCost() As Decimal
            Get
                Return GetProperty(_DeliveredCostProperty)
            End Get
        End Property

        Friend ReadOnly Property BaseDeliveredCost() As Decimal
            Get
                ' Converts the foreign delivered cost to base currency by dividing by ExchangeRate
                ' and rounding half away from zero to the base currency's decimals. For example,
                ' 100 / 8 gives 12.50, and 10 / 3 gives 3.33. An ExchangeRate of zero raises
                ' DivideByZeroException.
                Return Decimal.Round(Me.DeliveredCost / Me.ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#End Region

#Region "Business Methods"

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            ' Only edits to the deliver or invoice quantity start the syncing of the other
            ' quantities. Changes to QuantityOrder are left to the validation rules.
            If propertyName.Equals(_QuantityDeliverProperty.Name) OrElse _
                propertyName.Equals(_QuantityInvoiceProperty.Name) Then
                UpdateQuantities(propertyName)
            End If
        End Sub

        Private Sub UpdateQuantities(ByVal PropertyName As String)

            ' Quantities are rewritten only while the root transaction is not processed, so
            ' processed invoices keep their stored quantities.
            If Parent Is Nothing OrElse Not DirectCast(Me.Parent, ISalesTransactionLineList).RootParent.IsProcessed Then
                With DirectCast(DirectCast(Me.Parent, ISalesTransactionLineList).RootParent.TransactionLines, SalesInvoiceLineList)
                    ' List change notifications are turned off while several quantities are
                    ' rewritten, so a bound list does not refresh once per assignment. The Finally
                    ' block restores the earlier setting even if an assignment throws.
                    Dim RaiseEvents As Boolean = .RaiseListChangedEvents
                    .RaiseListChangedEvents = False
                    Try
                        If PropertyName = _QuantityInvoiceProperty.Name Then
                            If SourceOrderLineId Then
                                ' For a line taken from an order, the delivery is whatever the
                                ' invoice adds beyond what has already been delivered. With net
                                ' invoiced 4, invoice 3 and net delivered 5, the total 7 exceeds
                                ' 5, so QuantityDeliver becomes 4 + 3 - 5 = 2. With invoice 1
                                ' instead, 5 is not above 5, so QuantityDeliver becomes 0.
                                QuantityDeliver = If(Math.Abs(QuantityNetInvoiced) + Math.Abs(QuantityInvoice) > Math.Abs(QuantityNetDelivered), QuantityNetInvoiced + QuantityInvoice - QuantityNetDelivered, 0)
                            ElseIf SourceOrderLineId = 0 Then
                                QuantityDeliver = QuantityInvoice
                            End If
                        End If
                        ' The order quantity is raised when the line has no source order line, or
                        ' when it has no source line and the order is smaller in magnitude than
                        ' both the deliver and invoice quantities.
                        If ((Not SourceLineId > 0 AndAlso (Math.Abs(QuantityOrder) < Math.Abs(QuantityDeliver) AndAlso Math.Abs(QuantityOrder) < Math.Abs(QuantityInvoice))) OrElse
                            SourceOrderLineId = 0) Then

                            ' Whichever of deliver and invoice is larger in magnitude becomes the
                            ' order quantity, keeping its sign; a tie takes the invoice quantity.
                            ' For example, deliver 5 and invoice 3 give an order of 5.
                            QuantityOrder = If(Math.Abs(QuantityDeliver) > Math.Abs(QuantityInvoice), QuantityDeliver, QuantityInvoice)

                        End If

                        If PropertyName = _QuantityInvoiceProperty.Name Then
                            ' Without the sales deliveries licence, the delivery always mirrors
                            ' the invoice, overriding the value worked out above. When the licence
                            ' is present and the order customer has stop deliveries set, the
                            ' delivery is forced to 0.
                            If Not LicenseRights.ModuleRights.HasSalesDeliveries Then
                                QuantityDeliver = QuantityInvoice
                            ElseIf Parent IsNot Nothing AndAlso DirectCast(Me.Parent, ISalesTransactionLineList).RootParent.OrderCustomerDetails.StopDeliveries Then
                                QuantityDeliver = 0
                            End If
                            If Not LicenseRights.ModuleRights.HasSalesOrders Then
                                ' Without the sales orders licence, the order mirrors the invoice
                                ' and its rules are checked at once. Through the dependent
                                ' properties, that check also re-runs the deliver and invoice
                                ' rules.
                                QuantityOrder = QuantityInvoice
                                CheckRules(DirectCast(_QuantityOrderProperty, Csla.Core.IPropertyInfo))
                            ElseIf Parent IsNot Nothing AndAlso Not SourceOrderLineId > 0 AndAlso DirectCast(Me.Parent, ISalesTransactionLineList).RootParent.OrderCustomerDetails.StopOrders Then
                                QuantityOrder = 0
                            End If
                        End If

                    Finally
                        .RaiseListChangedEvents = RaiseEvents
                    End Try
                End With

            End If


        End Sub

        ''' <summary>
        ''' Empty hooks for subclasses. OnInsertUpdate calls the first after opening the connection
        ''' and before building the command, and the second after the command and child updates
        ''' finish.
        ''' </summary>
        Protected Overridable Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
        End Sub

        Protected Overridable Sub OnAfterInsertUpdate(ByVal IsPosted As Boolean)
        End Sub

#End Region

#Region "Enable/Disable Property Functions"

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' The credit, return, back-order and allocated quantities are never editable on an
            ' invoice line.
            If propertyName.Equals(_QuantityCreditProperty.Name) OrElse _
                propertyName.Equals(_QuantityReturnProperty.Name) OrElse _
                propertyName.Equals(_QuantityBackOrderProperty.Name) OrElse _
                propertyName.Equals(_QuantityAllocatedProperty.Name) Then
                Return False
            End If
            ' Once a line is linked to an order line, its type and account are fixed.
            If Not SourceOrderLineId = 0 AndAlso (propertyName.Equals(_AccountTypeProperty.Name) OrElse propertyName.Equals(_AccountProperty.Name)) Then
                Return False
            End If

            ' A line from a SalesDelivery document that is attached to a list locks every property
            ' whose name contains "Quantity", such as QuantityInvoice and QuantityOrder. The match
            ' is by substring and is case-sensitive.
            If SourceDocumentType = "SalesDelivery" AndAlso propertyName.Contains("Quantity") AndAlso Me.Parent IsNot Nothing Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Calculations
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf QuantityChanged, _QuantityInvoiceProperty, -1)
            ' On QuantityInvoice, QuantityChanged at priority -1 runs before every other rule, and
            ' CalculateTax and ValidateQuantityInvoiced follow at priority 1.
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf CalculateTax, _QuantityInvoiceProperty, 1)

            'Dependent upon the processing
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf QuantityOrderRequired, _QuantityOrderProperty, 1)

            'Invoicing
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf ValidateQuantityInvoiced, _QuantityInvoiceProperty, 1)
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf ValidateQuantityDelivered, _QuantityDeliverProperty, 1)

            'Ordering
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf ValidateQuantityOrdered, _QuantityOrderProperty, 1)
            ' The invoice and delivery checks are also attached to QuantityOrder at priority 2, so
            ' editing the order quantity validates the other two against it.
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf ValidateQuantityInvoiced, _QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf ValidateQuantityDelivered, _QuantityOrderProperty, 2)

            ' The licence and stop checks run at priority 3, after the range checks on the same
            ' properties.
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf ValidateQuantityOrderBasedOnLicensingAndStops, _QuantityOrderProperty, 3)
            ValidationRules.AddRule(Of SalesInvoiceLine)(AddressOf ValidateQuantityDeliverBasedOnLicensingAndStops, _QuantityDeliverProperty, 3)

            ' Changing QuantityOrder re-runs the deliver and invoice rules. Changing
            ' QuantityInvoice re-runs the rules registered under the name "WarningTotal".
            ValidationRules.AddDependentProperty(_QuantityOrderProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_QuantityOrderProperty, _QuantityInvoiceProperty)
            ValidationRules.AddDependentProperty(_QuantityInvoiceProperty.Name, "WarningTotal")
        End Sub

        Private Shared Function ValidateQuantityOrderBasedOnLicensingAndStops(target As SalesInvoiceLine, e As RuleArgs) As Boolean

            If target.Parent IsNot Nothing AndAlso (DirectCast(target.Parent, ISalesTransactionLineList).RootParent.IsProcessed OrElse target.RootParent.AutoGeneratedTransaction) Then Return True

            With target

                ' Fails when the order quantity differs from the invoice quantity and there is no
                ' sales orders licence, matching what UpdateQuantities enforces.
                If .QuantityOrder <> .QuantityInvoice AndAlso Not LicenseRights.ModuleRights.HasSalesOrders Then
                    e.Description = "Quantity order must be the same as quantity invoice as there is no licensing for sales orders."
                    Return False
                End If

                ' Fails for a nonzero order on a line without a source order line while the order
                ' customer has stop orders set.
                If .QuantityOrder <> 0 AndAlso
                  Not .Parent Is Nothing AndAlso
                  (Not .SourceOrderLineId > 0) AndAlso
                  DirectCast(.Parent, ISalesTransactionLineList).RootParent.OrderCustomerDetails.StopOrders Then
                    e.Description = "This is a new line and stop orders is turned on, so the line is invalid and needs to be removed."
                    Return False
                End If

                Return True
            End With

        End Function

        Private Shared Function ValidateQuantityDeliverBasedOnLicensingAndStops(target As SalesInvoiceLine, e As RuleArgs) As Boolean

            If target.Parent IsNot Nothing AndAlso DirectCast(target.Parent, ISalesTransactionLineList).RootParent.IsProcessed Then Return True

            With target

                If .QuantityDeliver <> .QuantityInvoice AndAlso Not LicenseRights.ModuleRights.HasSalesDeliveries Then
                    e.Description = "Quantity deliver must be the same as quantity invoice as there is no licensing for sales deliveries."
                    Return False
                End If

                ' Stop deliveries is read here from DeliveryCustomerDetails, while
                ' UpdateQuantities reads it from OrderCustomerDetails.
                If .QuantityDeliver <> 0 AndAlso
                   Not .Parent Is Nothing AndAlso
                   DirectCast(.Parent, ISalesTransactionLineList).RootParent.DeliveryCustomerDetails.StopDeliveries Then
                    e.Description = "Quantity deliver must be zero because stop deliveries is turned on."
                    Return False
                End If

                Return True
            End With

        End Function

#End Region

#Region "Constructors"

        Protected Sub New()
        End Sub

#End Region

#Region "Factory Methods"

        Protected Overloads Sub Child_Create()
            ' New lines get an id from GetNextId. After the first insert it is replaced by the id
            ' that the stored procedure returns.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_QuantityInvoiceProperty, Decimal.One)
            LoadProperty(_QuantityDeliverProperty, Decimal.One)
            LoadProperty(_QuantityOrderProperty, Decimal.One)
            LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            ' Extended properties are loaded for id 0 because the line has no database id yet.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesInvoiceLine).Name, 0))
            MyBase.Child_Create()
        End Sub

        Protected Sub OnFetch(ByVal edr As Data.ExtendedSafeDataReader, ByVal AccountType As Enumerations.SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)

            With edr
                LoadProperty(_IdProperty, .GetInteger("SalesInvoiceLineId"))
                LoadProperty(_AccountTypeProperty, AccountType)
                ' AccountType decides which column fills Account. IC and IR share the product
                ' columns; SP puts the structured product in Account and the product in Account2.
                ' Types not listed here leave Account unloaded.
                Select Case AccountType
                    Case Enumerations.SalesLineType.GL
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    Case Enumerations.SalesLineType.IC, Enumerations.SalesLineType.IR
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        LoadProperty(_PricingMethodProperty, .GetEnum(Of Enumerations.PricingMethod)("PricingMethodId"))
                        LoadProperty(_BaseQuantityManufactureProperty, .GetDecimal("BaseQuantityManufacture"))
                    Case Enumerations.SalesLineType.JC
                        LoadProperty(_AccountProperty, .GetInteger("JobId"))
                    Case Enumerations.SalesLineType.SV
                        LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                    Case Enumerations.SalesLineType.SP
                        LoadProperty(_AccountProperty, .GetInteger("StructuredProductId"))
                        LoadProperty(_Account2Property, .GetInteger("ProductId"))
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                        LoadProperty(_PricingMethodProperty, .GetEnum(Of Enumerations.PricingMethod)("PricingMethodId"))
                        LoadProperty(_BaseQuantityManufactureProperty, .GetDecimal("BaseQuantityManufacture"))
                    Case Enumerations.SalesLineType.SB
                        LoadProperty(_AccountProperty, .GetInteger("MeterBillingLineId"))
                    Case Enumerations.SalesLineType.DP
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                End Select
                
                ' This first load of UnitCost is replaced further down by the cost per unit of
                ' measure.
                LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost"))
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
                LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrder"))
                LoadProperty(_QuantityAllocatedProperty, .GetDecimal("QuantityAllocated"))
                LoadProperty(_QuantityDeliverProperty, .GetDecimal("QuantityDeliver"))
                LoadProperty(_QuantityInvoiceProperty, .GetDecimal("QuantityInvoice"))
                LoadProperty(_ChargeExclusiveProperty, .GetDecimal("ForeignCharge"))
                LoadProperty(_ChargeInclusiveProperty, .GetDecimal("ForeignChargeIncl"))
                LoadProperty(_UnitChargeExclusiveProperty, .GetDecimal("ForeignUnitCharge"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetDecimal("ForeignUnitChargeIncl"))
                ' The discount is rounded to 2 places, half away from zero, so 12.345 becomes
                ' 12.35.
                LoadProperty(_DiscountPercentageProperty, Decimal.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_PriorityProperty, .GetBoolean("Priority"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))

                ' The running totals from other documents are loaded here and are not sent back on
                ' save.
                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityCreditedProperty, .GetDecimal("QuantityCredited"))
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced"))

                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered"))
                LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))
                LoadProperty(_QuantityPackedProperty, .GetDecimal("QuantityPacked"))
                LoadProperty(_QuantityPickingProperty, .GetDecimal("QuantityPicking"))

                ' The stored UnitCost is divided by UnitOfMeasureFactor. For example, 24 with a
                ' factor of 12 gives 2. OnInsertUpdate multiplies by the factor again when saving.
                LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost").SafeDivide(.GetDecimal("UnitOfMeasureFactor")))
                ' This must run after the quantity and charges are loaded. The stored unit charge
                ' is kept when the quantity is zero, or when unit × quantity, rounded to the
                ' currency's decimals, equals the stored charge. Otherwise it becomes charge /
                ' quantity. For example, unit 3.33 × 3 gives 9.99, which differs from a charge of
                ' 10.00, so the unit charge becomes 10 / 3.
                LoadProperty(_UnitChargeExclusiveProperty, If(Me.Quantity = 0 OrElse Decimal.Round(Me.UnitChargeExclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = Me.ChargeExclusive,
                                                      Me.UnitChargeExclusive, Me.ChargeExclusive.SafeDivide(Me.Quantity)))
                LoadProperty(_UnitChargeInclusiveProperty, If(Me.Quantity = 0 OrElse Decimal.Round(Me.UnitChargeInclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = Me.ChargeInclusive,
                                                      Me.UnitChargeInclusive, Me.ChargeInclusive.SafeDivide(Me.Quantity)))
            End With

            ' Loaded after the Id so that the extended properties are keyed by the fetched line
            ' id.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesInvoiceLine).Name, Me.Id))

        End Sub

        Protected Sub OnInsertUpdate(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)
            ' A line with Account 0 is not saved at all, and neither hook runs for it.
            If Not Account = 0 Then
                Using OCM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    OnBeforeInsertUpdate(IsPosted)

                    Using co As SqlCommand = OCM.Connection.CreateCommand
                        co.CommandType = CommandType.StoredProcedure
                        co.CommandText = "[dr].[mergeSalesInvoiceLine]"
                        With co.Parameters
                            ' The id is both sent and returned. A new line sends its temporary id
                            ' and reads back the database id after execution.
                            Dim lineId As SqlClient.SqlParameter = .AddWithValue("@SalesInvoiceLineId", Id)
                            lineId.Direction = ParameterDirection.InputOutput
                            .AddWithValue("@SalesInvoiceId", parent.Id)
                            ' Only the identifying column for the line's type is sent. Types
                            ' without a case here, such as DP, send no account column. IC and SP
                            ' send BaseQuantityManufacture only while the invoice is unposted.
                            Select Case AccountType
                                Case Enumerations.SalesLineType.GL
                                    .AddWithValue("@AccountId", Account)
                                Case Enumerations.SalesLineType.IC
                                    .AddWithValue("@ProductId", Account)
                                    .AddWithValue("@AssemblyId", Assembly)
                                    If Not IsPosted Then
                                        .AddWithValue("@BaseQuantityManufacture", BaseQuantityManufacture)
                                    End If
                                Case Enumerations.SalesLineType.JC
                                    .AddWithValue("@JobId", Account)
                                Case Enumerations.SalesLineType.SV
                                    .AddWithValue("@ServiceRequestId", Account)
                                Case Enumerations.SalesLineType.IR
                                    .AddWithValue("@ProductId", Account) 'IR now saves straight to IMProduct, so for invoicing we are previewing the account.
                                Case Enumerations.SalesLineType.SP
                                    .AddWithValue("@StructuredProductId", Account)
                                    .AddWithValue("@ProductId", Account2)
                                    .AddWithValue("@AssemblyId", Assembly)
                                    If Not IsPosted Then
                                        .AddWithValue("@BaseQuantityManufacture", BaseQuantityManufacture)
                                    End If
                                Case Enumerations.SalesLineType.SB
                                    .AddWithValue("@MeterBillingLineId", Account)
                            End Select
                            .AddWithValue("@SalesLineTypeId", Convert.ToInt32(AccountType))
                            .AddWithValue("@LineNo", LineNo)
                            .AddWithValue("@SourceDocumentId", SourceDocumentId)
                            .AddWithValue("@SourceDocumentType", SourceDocumentType)
                            .AddWithValue("@SourceDocumentNumber", SourceDocumentNumber)
                            .AddWithValue("@SourceLineId", SourceLineId)
                            .AddWithValue("@SourceOrderId", SourceOrderId)
                            ' An unposted line that is not linked to an order line sends a
                            ' database null rather than 0.
                            .AddWithValue("@SourceOrderLineId", IIf(IsPosted Or SourceOrderLineId <> 0, SourceOrderLineId, DBNull.Value))
                            .AddWithValue("@Description", Description)
                            .AddWithValue("@AnalysisCodeId", AnalysisCode)
                            .AddWithValue("@SalesRepresentativeId", SalesRepresentative)
                            .AddWithValue("@ProjectId", Project)
                            .AddWithValue("@LocationId", Location)
                            .AddWithValue("@PricingMethodId", PricingMethod)
                            .AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                            .AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                            .AddWithValue("@QuantityOrder", QuantityOrder)
                            .AddWithValue("@QuantityDeliver", QuantityDeliver)
                            .AddWithValue("@QuantityInvoice", QuantityInvoice)
                            ' Delivered quantity, invoiced cost and delivered cost are written
                            ' only on posted saves; unposted saves send zero. Delivered cost is
                            ' sent only for ICSalesInvoiceLine.
                            .AddWithValue("@QuantityDelivered", If(IsPosted, HistoricalQuantityDelivered, Decimal.Zero))
                            .AddWithValue("@InvoicedCost", If(IsPosted, BaseCost, Decimal.Zero))
                            .AddWithValue("@DeliveredCost", If(IsPosted AndAlso TypeOf Me Is ICSalesInvoiceLine, BaseDeliveredCost, 0))
                            ' The unit cost is sent when the invoice is posted, or for an IC line
                            ' whose product allows unit cost edits; otherwise it is null. It is
                            ' multiplied by UnitOfMeasureFactor, which reverses the division in
                            ' OnFetch.
                            .AddWithValue("@UnitCost", IIf(IsPosted OrElse TryCast(Me, ICSalesInvoiceLine)?.ProductDetails.AllowUnitCostEdit, BaseUnitCost * UnitOfMeasureFactor, DBNull.Value))
                            .AddWithValue("@UnitCharge", BaseUnitChargeExclusive)
                            .AddWithValue("@UnitChargeIncl", BaseUnitChargeInclusive)
                            .AddWithValue("@Charge", BaseChargeExclusive)
                            .AddWithValue("@ChargeIncl", BaseChargeInclusive)
                            .AddWithValue("@DiscountPercentage", DiscountPercentage)
                            .AddWithValue("@Discount", BaseDiscount)
                            .AddWithValue("@TaxCodeId", TaxCode)
                            .AddWithValue("@Tax", BaseTax)
                            .AddWithValue("@DeliveryDate", DeliveryDate)
                            .AddWithValue("@Total", BaseTotal)
                            .AddWithValue("@ForeignInvoicedCost", If(IsPosted, Cost, Decimal.Zero))
                            .AddWithValue("@ForeignDeliveredCost", If(IsPosted AndAlso TypeOf Me Is ICSalesInvoiceLine, DeliveredCost, 0))
                            .AddWithValue("@ForeignUnitCost", IIf(IsPosted, UnitCost, DBNull.Value)) 'voucher
                            .AddWithValue("@ForeignUnitCharge", UnitChargeExclusive)
                            .AddWithValue("@ForeignUnitChargeIncl", UnitChargeInclusive)
                            .AddWithValue("@ForeignCharge", ChargeExclusive)
                            .AddWithValue("@ForeignChargeIncl", ChargeInclusive)
                            .AddWithValue("@ForeignDiscount", Discount)
                            .AddWithValue("@ForeignTax", Tax)
                            .AddWithValue("@ForeignTotal", Total)
                            .AddWithValue("@Notes", Notes)
                            .AddWithValue("@Priority", Priority)

                            ' The sourcing parameters are added only when the line has SourcedFrom
                            ' details.
                            If Not SourcedFrom Is Nothing Then
                                .AddWithValue("@SourceFromLocationId", SourcedFrom.SourceFromLocation)
                                .AddWithValue("@SourceFromQuantity", SourcedFrom.SourceFromQuantity)
                                .AddWithValue("@SourceFromProductChoiceId", SourcedFrom.MethodChoice)
                            End If

                            .AddWithValue("@ApplicationKey", "Vision453609U")
                            co.ExecuteNonQuery()
                            ' For a new line, the parent's materials are remapped from the
                            ' temporary id to the returned id before the line takes the new id.
                            ' UpdateLineId reads the old id from Me.Id, so this order matters.
                            If Me.IsNew Then
                                parent.Materials.UpdateLineId(Me.Id, Convert.ToInt32(lineId.Value))
                                LoadProperty(_IdProperty, Convert.ToInt32(lineId.Value))
                            End If
                        End With

                        ' A posted save updates only the extended properties; an unposted save
                        ' updates every child held by the field manager.
                        If IsPosted Then
                            DataPortal.UpdateChild(ExtendedProperties, Me, IsPosted)
                        Else
                            FieldManager.UpdateChildren(Me, IsPosted)
                        End If
                    End Using

                    OnAfterInsertUpdate(IsPosted)

                End Using
            End If
        End Sub

        Protected Sub OnDeleteSelf(ByVal parent As SalesInvoice)
            ' The line is deleted by Id alone; the parent is not used.
            Using OCM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using co As SqlCommand = OCM.Connection.CreateCommand
                    co.CommandType = CommandType.StoredProcedure
                    co.CommandText = "[dr].[deleteSalesInvoiceLine]"
                    With co.Parameters
                        .AddWithValue("@SalesInvoiceLineId", Id)
                    End With
                    co.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The copy starts from the old invoiced quantity. QuantityInvoice is set last, so the
        ''' earlier assignments still read the original value. For a DP line with invoice 5, the
        ''' order becomes 5 while deliver and invoice become 0. For other line types, all three
        ''' become 5. Back-order, return and credit are cleared, and the rules are then re-run in
        ''' the fetch state.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()
            LoadProperty(_QuantityOrderProperty, QuantityInvoice)
            LoadProperty(_QuantityBackOrderProperty, 0)
            LoadProperty(_QuantityDeliverProperty, If(AccountType = Enumerations.SalesLineType.DP, 0, QuantityInvoice))
            LoadProperty(_QuantityInvoiceProperty, If(AccountType = Enumerations.SalesLineType.DP, 0, QuantityInvoice))
            LoadProperty(_QuantityReturnProperty, 0)
            LoadProperty(_QuantityCreditProperty, 0)
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

#End Region

    End Class

End Namespace
