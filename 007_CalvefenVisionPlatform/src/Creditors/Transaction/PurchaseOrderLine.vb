Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' An ordered line on a purchase order. It carries the quantities delivered, invoiced,
    ''' returned and credited against it so far, and saves through stored procedures.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class PurchaseOrderLine
        Inherits PurchaseLine(Of PurchaseOrderLine)

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Base-class quantity calculations work on the ordered quantity.
        ''' </summary>
        Protected Overrides Property Quantity As Decimal
            Get
                Return QuantityOrder
            End Get
            Set(ByVal value As Decimal)
                QuantityOrder = value
            End Set
        End Property

        ''' <summary>
        ''' Delivery, invoice, credit, return and back-order quantities are never editable on an
        ''' order line; the account and its type lock once anything was transacted against it.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_QuantityDeliverProperty.Name) OrElse propertyName.Equals(_QuantityInvoiceProperty.Name) _
                OrElse propertyName.Equals(_QuantityCreditProperty.Name) OrElse propertyName.Equals(_QuantityReturnProperty.Name) _
                OrElse propertyName.Equals(_QuantityBackOrderProperty.Name) Then
                Return False
            End If
            If propertyName.Equals(_AccountProperty.Name) OrElse propertyName.Equals(_AccountTypeProperty.Name) Then
                If QuantityInvoiced <> 0 OrElse QuantityDelivered <> 0 OrElse QuantityCredited <> 0 OrElse QuantityReturned <> 0 Then Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' QuantityChanged (-1) runs before the tax calculation (1) so tax uses the new quantity.
            ValidationRules.AddRule(AddressOf QuantityChanged, _QuantityOrderProperty, -1)
            ValidationRules.AddRule(AddressOf CalculateTax, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(AddressOf QuantityOrderRequired, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(AddressOf ValidateQuantityOrdered, _QuantityOrderProperty, 1)
            ValidationRules.AddDependentProperty(_QuantityOrderProperty.Name, "WarningTotal")
        End Sub

#End Region

#Region " Constructors "

        Protected Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' New lines order 1 for delivery on the system date. Extended properties are keyed on id 0
        ''' until the line is saved.
        ''' </summary>
        Protected Overloads Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_QuantityOrderProperty, 1)
            LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseOrderLine).Name, 0))
            MyBase.Child_Create()
        End Sub

        Protected Overloads Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PurchaseOrderLineId"))
                LoadProperty(_AccountTypeProperty, accountType)
                ' The account column read depends on the line type.
                Select Case accountType
                    Case PurchaseLineType.GL
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    Case PurchaseLineType.IC
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                    Case PurchaseLineType.JC
                        LoadProperty(_AccountProperty, .GetInteger("JobId"))
                        LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                    Case PurchaseLineType.JS
                        LoadProperty(_AccountProperty, .GetInteger("JobId"))
                        LoadProperty(_Account2Property, .GetInteger("ProductId"))
                        LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                    Case PurchaseLineType.FA
                        LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
                    Case PurchaseLineType.SV
                        LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                        LoadProperty(_Account2Property, .GetInteger("ProductId"))
                        LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                    Case PurchaseLineType.SP
                        LoadProperty(_AccountProperty, .GetInteger("StructuredProductId"))
                        LoadProperty(_Account2Property, .GetInteger("ProductId"))
                End Select
                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_SourceSalesOrderLineIdProperty, .GetInteger("SourceSalesOrderLineId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrder"))
                LoadProperty(_CostExclusiveProperty, .GetDecimal("ForeignCost"))
                LoadProperty(_CostInclusiveProperty, .GetDecimal("ForeignCostIncl"))
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
                LoadProperty(_DiscountPercentageProperty, Decimal.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered"))
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced"))
                LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))
                LoadProperty(_QuantityCreditedProperty, .GetDecimal("QuantityCredited"))
                ' Keep the stored unit cost when it rounds back to the stored cost, otherwise
                ' derive it from the cost (see PurchaseDeliveryLine.OnFetch).
                LoadProperty(_UnitCostExclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitCostExclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostExclusive, UnitCostExclusive, CostExclusive.SafeDivide(Quantity)))
                LoadProperty(_UnitCostInclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitCostInclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostInclusive, UnitCostInclusive, CostInclusive.SafeDivide(Quantity)))
            End With
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseOrderLine).Name, Id))
        End Sub

        Protected Overloads Sub OnInsertUpdate(ByVal parent As PurchaseOrder)
            ' A line without an account is never written.
            If Account = 0 Then Exit Sub

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergePurchaseOrderLine]"
                    With cmd
                        Dim idParameter As SqlClient.SqlParameter = .Parameters.AddWithValue("@PurchaseOrderLineId", Id)
                        idParameter.Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@PurchaseOrderId", parent.Id)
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
                        .Parameters.AddWithValue("@SourceSalesOrderLineId", SourceSalesOrderLineId)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .Parameters.AddWithValue("@ProjectId", Project)
                        .Parameters.AddWithValue("@LocationId", Location)
                        .Parameters.AddWithValue("@PricingMethodId", PricingMethod)
                        .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        .Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@QuantityOrder", QuantityOrder)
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
                        .Parameters.AddWithValue("@Notes", Notes)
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
                        .Parameters.AddWithValue("@ApplicationKey", "<application-key>")
                        .ExecuteNonQuery()
                        If IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))
                    End With
                    ' Children are saved after the merge, so a new line's id is already loaded.
                    FieldManager.UpdateChildren(Me)
                End Using
            End Using
        End Sub

        Protected Overloads Sub OnDeleteSelf(ByVal parent As PurchaseOrder)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deletePurchaseOrderLine]"
                    cmd.Parameters.AddWithValue("@PurchaseOrderLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

        ''' <summary>
        ''' A clone keeps only what is ordered; everything transacted against the line is cleared.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()
            LoadProperty(_QuantityBackOrderProperty, 0D)
            LoadProperty(_QuantityDeliverProperty, 0D)
            LoadProperty(_QuantityInvoiceProperty, 0D)
            LoadProperty(_QuantityReturnProperty, 0D)
            LoadProperty(_QuantityCreditProperty, 0D)
            LoadProperty(_QuantityDeliveredProperty, 0D)
            LoadProperty(_QuantityInvoicedProperty, 0D)
            LoadProperty(_QuantityReturnedProperty, 0D)
            LoadProperty(_QuantityCreditedProperty, 0D)
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

    End Class

End Namespace
