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
    ''' Delivery line. Quantity is the quantity delivered; on a line not drawn from an order line
    ''' the ordered quantity follows it.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class SalesDeliveryLine
        Inherits SalesLine(Of SalesDeliveryLine)

#Region "Members"

        Protected Shared ReadOnly _HistoricalQuantityInvoicedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SalesDeliveryLine), New PropertyInfo(Of Decimal)("HistoricalQuantityInvoiced"))

#End Region

#Region "Properties"

        Public Overrides Property Quantity() As Decimal
            Get
                Return QuantityDeliver
            End Get
            Set(ByVal value As Decimal)
                QuantityDeliver = value
            End Set
        End Property

        Protected ReadOnly Property HistoricalQuantityInvoiced() As Decimal
            Get
                Return GetProperty(_HistoricalQuantityInvoicedProperty)
            End Get
        End Property

#End Region

#Region "Business Methods"

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            If propertyName.Equals(_QuantityDeliverProperty.Name) Then
                UpdateQuantities()
            End If
        End Sub

        ''' <summary>
        ''' Only while the delivery is unprocessed: a line not linked to an order line, or any line
        ''' without sales order licensing, orders what it delivers.
        ''' </summary>
        Private Sub UpdateQuantities()

            If Parent IsNot Nothing AndAlso DirectCast(Me.Parent, ISalesTransactionLineList).RootParent.IsProcessed Then Return

            If SourceOrderLineId = 0 OrElse Not LicenseRights.ModuleRights.HasSalesOrders Then
                QuantityOrder = QuantityDeliver
            End If

        End Sub

        Protected Overridable Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
        End Sub

        Protected Overridable Sub OnAfterInsertUpdate(ByVal IsPosted As Boolean)
        End Sub

#End Region

#Region "Enable/Disable Property Functions"

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Invoice, credit, return, back order and allocated quantities belong to other documents.
            If propertyName.Equals(_QuantityInvoiceProperty.Name) OrElse _
                propertyName.Equals(_QuantityCreditProperty.Name) OrElse _
                propertyName.Equals(_QuantityReturnProperty.Name) OrElse _
                propertyName.Equals(_QuantityBackOrderProperty.Name) OrElse _
                propertyName.Equals(_QuantityAllocatedProperty.Name) Then
                Return False
            End If
            ' Once a line is linked to an order line, its account type and account are locked.
            If Not SourceOrderLineId = 0 AndAlso (propertyName.Equals(_AccountTypeProperty.Name) OrElse propertyName.Equals(_AccountProperty.Name)) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of SalesDeliveryLine)(AddressOf QuantityChanged, _QuantityDeliverProperty, -1)
            ValidationRules.AddRule(Of SalesDeliveryLine)(AddressOf CalculateTax, _QuantityDeliverProperty, 1)

            ValidationRules.AddRule(Of SalesDeliveryLine)(AddressOf QuantityOrderRequired, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of SalesDeliveryLine)(AddressOf ValidateQuantityDelivered, _QuantityDeliverProperty, 1)
            ValidationRules.AddRule(Of SalesDeliveryLine)(AddressOf ValidateQuantityOrdered, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of SalesDeliveryLine)(AddressOf ValidateQuantityDelivered, _QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of SalesDeliveryLine)(AddressOf ValidateQuantityDeliverBasedOnStops, _QuantityDeliverProperty, 3)

            ValidationRules.AddDependentProperty(_QuantityOrderProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_QuantityDeliverProperty.Name, "WarningTotal")
        End Sub

        Private Shared Function ValidateQuantityDeliverBasedOnStops(target As SalesDeliveryLine, e As RuleArgs) As Boolean

            If target.Parent Is Nothing OrElse DirectCast(target.Parent, ISalesTransactionLineList).RootParent.IsProcessed Then Return True

            If target.QuantityDeliver <> 0 AndAlso DirectCast(target.Parent, ISalesTransactionLineList).RootParent.DeliveryCustomerDetails.StopDeliveries Then
                e.Description = "Quantity deliver must be zero because stop deliveries is turned on."
                Return False
            End If

            Return True

        End Function

#End Region

#Region "Constructors"

        Protected Sub New()
        End Sub

#End Region

#Region "Factory Methods"

        Protected Overrides Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_QuantityDeliverProperty, Decimal.One)
            LoadProperty(_QuantityOrderProperty, Decimal.One)
            LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesDeliveryLine).Name, 0))
            MyBase.Child_Create()
        End Sub

        Protected Sub OnFetch(ByVal edr As Data.ExtendedSafeDataReader, ByVal AccountType As Enumerations.SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)

            With edr
                LoadProperty(_IdProperty, .GetInteger("SalesDeliveryLineId"))
                LoadProperty(_AccountTypeProperty, AccountType)
                Select Case AccountType
                    Case Enumerations.SalesLineType.GL, Enumerations.SalesLineType.DP
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    Case Enumerations.SalesLineType.IC, Enumerations.SalesLineType.IR
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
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
                        LoadProperty(_PricingMethodProperty, .GetEnum(Of Enumerations.PricingMethod)("PricingMethodId"))
                        LoadProperty(_BaseQuantityManufactureProperty, .GetDecimal("BaseQuantityManufacture"))
                    Case Enumerations.SalesLineType.SB
                        LoadProperty(_AccountProperty, .GetInteger("MeterBillingLineId"))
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
                LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrder"))
                LoadProperty(_QuantityAllocatedProperty, .GetDecimal("QuantityAllocated"))
                LoadProperty(_QuantityDeliverProperty, .GetDecimal("QuantityDeliver"))
                LoadProperty(_ChargeExclusiveProperty, .GetDecimal("ForeignCharge"))
                LoadProperty(_ChargeInclusiveProperty, .GetDecimal("ForeignChargeIncl"))
                LoadProperty(_UnitChargeExclusiveProperty, .GetDecimal("ForeignUnitCharge"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetDecimal("ForeignUnitChargeIncl"))
                LoadProperty(_DiscountPercentageProperty, Decimal.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_PriorityProperty, .GetBoolean("Priority"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))

                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityCreditedProperty, .GetDecimal("QuantityCredited"))
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered"))
                LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))
                LoadProperty(_QuantityPackedProperty, .GetDecimal("QuantityPacked"))
                LoadProperty(_QuantityPickingProperty, .GetDecimal("QuantityPicking"))

                ' The stored unit cost is per unit of measure; the line holds it per base unit.
                LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost").SafeDivide(.GetDecimal("UnitOfMeasureFactor")))
                ' The stored charge wins when unit charge times quantity no longer gives it.
                LoadProperty(_UnitChargeExclusiveProperty, If(Me.Quantity = 0 OrElse Decimal.Round(Me.UnitChargeExclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = Me.ChargeExclusive,
                                                      Me.UnitChargeExclusive, Me.ChargeExclusive.SafeDivide(Me.Quantity)))
                LoadProperty(_UnitChargeInclusiveProperty, If(Me.Quantity = 0 OrElse Decimal.Round(Me.UnitChargeInclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = Me.ChargeInclusive,
                                                      Me.UnitChargeInclusive, Me.ChargeInclusive.SafeDivide(Me.Quantity)))
            End With

            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesDeliveryLine).Name, Me.Id))

        End Sub

        Protected Sub OnInsertUpdate(ByVal parent As SalesDelivery, ByVal IsPosted As Boolean)
            ' A line with no account is not saved.
            If Account = 0 Then Return

            Using OCM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                OnBeforeInsertUpdate(IsPosted)

                Using co As SqlCommand = OCM.Connection.CreateCommand
                    co.CommandType = CommandType.StoredProcedure
                    co.CommandText = "[dr].[mergeSalesDeliveryLine]"
                    With co.Parameters
                        Dim lineId As SqlParameter = .AddWithValue("@SalesDeliveryLineId", Id)
                        lineId.Direction = ParameterDirection.InputOutput
                        .AddWithValue("@SalesDeliveryId", parent.Id)
                        Select Case AccountType
                            Case Enumerations.SalesLineType.GL, Enumerations.SalesLineType.DP
                                .AddWithValue("@AccountId", Account)
                            Case Enumerations.SalesLineType.IC
                                .AddWithValue("@ProductId", Account)
                                .AddWithValue("@AssemblyId", Assembly)
                                If Not IsPosted Then .AddWithValue("@BaseQuantityManufacture", BaseQuantityManufacture)
                            Case Enumerations.SalesLineType.JC
                                .AddWithValue("@JobId", Account)
                            Case Enumerations.SalesLineType.SV
                                .AddWithValue("@ServiceRequestId", Account)
                            Case Enumerations.SalesLineType.IR
                                .AddWithValue("@ProductId", Account)
                            Case Enumerations.SalesLineType.SP
                                .AddWithValue("@StructuredProductId", Account)
                                .AddWithValue("@ProductId", Account2)
                                .AddWithValue("@AssemblyId", Assembly)
                                If Not IsPosted Then .AddWithValue("@BaseQuantityManufacture", BaseQuantityManufacture)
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
                        ' Invoiced history and costs are only written when posting.
                        .AddWithValue("@QuantityInvoiced", If(IsPosted, HistoricalQuantityInvoiced, Decimal.Zero))
                        .AddWithValue("@DeliveredCost", If(IsPosted, BaseCost, Decimal.Zero))
                        .AddWithValue("@UnitCost", IIf(IsPosted OrElse If(TryCast(Me, ICSalesDeliveryLine)?.ProductDetails.AllowUnitCostEdit, False), BaseUnitCost * UnitOfMeasureFactor, DBNull.Value))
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
                        .AddWithValue("@ForeignDeliveredCost", If(IsPosted, Cost, Decimal.Zero))
                        .AddWithValue("@ForeignUnitCost", IIf(IsPosted, UnitCost, DBNull.Value))
                        .AddWithValue("@ForeignUnitCharge", UnitChargeExclusive)
                        .AddWithValue("@ForeignUnitChargeIncl", UnitChargeInclusive)
                        .AddWithValue("@ForeignCharge", ChargeExclusive)
                        .AddWithValue("@ForeignChargeIncl", ChargeInclusive)
                        .AddWithValue("@ForeignDiscount", Discount)
                        .AddWithValue("@ForeignTax", Tax)
                        .AddWithValue("@ForeignTotal", Total)
                        .AddWithValue("@Notes", Notes)
                        .AddWithValue("@Priority", Priority)

                        If Not SourcedFrom Is Nothing Then
                            .AddWithValue("@SourceFromLocationId", SourcedFrom.SourceFromLocation)
                            .AddWithValue("@SourceFromQuantity", SourcedFrom.SourceFromQuantity)
                            .AddWithValue("@SourceFromProductChoiceId", SourcedFrom.MethodChoice)
                        End If

                        co.ExecuteNonQuery()
                        If Me.IsNew Then
                            parent.Materials.UpdateLineId(Me.Id, Convert.ToInt32(lineId.Value))
                            LoadProperty(_IdProperty, Convert.ToInt32(lineId.Value))
                        End If
                    End With

                    If IsPosted Then
                        DataPortal.UpdateChild(ExtendedProperties, Me, IsPosted)
                    Else
                        FieldManager.UpdateChildren(Me, IsPosted)
                    End If
                End Using

                OnAfterInsertUpdate(IsPosted)

            End Using
        End Sub

        Protected Sub OnDeleteSelf(ByVal parent As SalesDelivery)
            Using OCM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using co As SqlCommand = OCM.Connection.CreateCommand
                    co.CommandType = CommandType.StoredProcedure
                    co.CommandText = "[dr].[deleteSalesDeliveryLine]"
                    co.Parameters.AddWithValue("@SalesDeliveryLineId", Id)
                    co.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()
            ' The clone orders and delivers what this line delivered; nothing else carries over.
            LoadProperty(_QuantityOrderProperty, QuantityDeliver)
            LoadProperty(_QuantityBackOrderProperty, 0D)
            LoadProperty(_QuantityInvoiceProperty, 0D)
            LoadProperty(_QuantityReturnProperty, 0D)
            LoadProperty(_QuantityCreditProperty, 0D)
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

#End Region

    End Class

End Namespace
