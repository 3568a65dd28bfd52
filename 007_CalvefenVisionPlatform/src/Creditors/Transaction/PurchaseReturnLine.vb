Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' A returned line on a purchase return. The back order follows the return on lines linked
    ''' to an order, and the line saves through stored procedures.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class PurchaseReturnLine
        Inherits PurchaseLine(Of PurchaseReturnLine)

        ''' <summary>
        ''' Credited quantity worked out when the line is posted (for diminishing stock); it is
        ''' saved as QuantityCredited.
        ''' </summary>
        Protected Shared ReadOnly _HistoricalQuantityCreditedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(PurchaseReturnLine), New PropertyInfo(Of Decimal)("HistoricalQuantityCredited"))

#Region " Quantity "

        ''' <summary>
        ''' Base cost and tax logic that reads Quantity works on the returned quantity.
        ''' </summary>
        Protected Overrides Property Quantity As Decimal
            Get
                Return QuantityReturn
            End Get
            Set(value As Decimal)
                QuantityReturn = value
            End Set
        End Property

        ''' <summary>
        ''' On a return, the order-side quantity is the back order.
        ''' </summary>
        Protected Overrides ReadOnly Property QuantityForOrder As Decimal
            Get
                Return QuantityBackOrder
            End Get
        End Property

        Friend ReadOnly Property HistoricalQuantityCredited As Decimal
            Get
                Return GetProperty(_HistoricalQuantityCreditedProperty)
            End Get
        End Property

        Protected Overrides Sub OnPropertyChanged(propertyName As String)
            MyBase.OnPropertyChanged(propertyName)
            If propertyName.Equals(_QuantityReturnProperty.Name) Then UpdateQuantities()
        End Sub

        ''' <summary>
        ''' On an unprocessed return, a line linked to an order back-orders what it returns;
        ''' without purchase order licensing nothing is back-ordered.
        ''' </summary>
        Private Sub UpdateQuantities()
            If Parent IsNot Nothing AndAlso DirectCast(Parent, IPurchaseTransactionLineList).RootParent.IsProcessed Then Return
            If SourceOrderLineId > 0 Then QuantityBackOrder = QuantityReturn
            If Not LicenseRights.ModuleRights.HasPurchaseOrders Then QuantityBackOrder = 0D
        End Sub

        ''' <summary>
        ''' Subclass hook, called before the merge with the posting flag.
        ''' </summary>
        Protected Overridable Sub OnBeforeInsertUpdate(IsPosted As Boolean)
        End Sub

        ''' <summary>
        ''' Subclass hook, called after the line and its children are saved.
        ''' </summary>
        Protected Overridable Sub OnAfterInsertUpdate(IsPosted As Boolean)
        End Sub

        ''' <summary>
        ''' Order, deliver, invoice and credit quantities never apply to a return line; a line
        ''' linked to an order keeps its account type and account.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_QuantityOrderProperty.Name) OrElse propertyName.Equals(_QuantityDeliverProperty.Name) _
                OrElse propertyName.Equals(_QuantityInvoiceProperty.Name) OrElse propertyName.Equals(_QuantityCreditProperty.Name) Then
                Return False
            End If
            If SourceOrderLineId <> 0 AndAlso (propertyName.Equals(_AccountTypeProperty.Name) OrElse propertyName.Equals(_AccountProperty.Name)) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of PurchaseReturnLine)(AddressOf QuantityChanged, _QuantityReturnProperty, -1)
            ValidationRules.AddRule(Of PurchaseReturnLine)(AddressOf CalculateTax, _QuantityReturnProperty)
            ValidationRules.AddRule(Of PurchaseReturnLine)(AddressOf ValidateQuantityReturned, _QuantityReturnProperty)
            ValidationRules.AddRule(Of PurchaseReturnLine)(AddressOf ValidateQuantityBackOrdered, _QuantityBackOrderProperty)
            ValidationRules.AddRule(Of PurchaseReturnLine)(AddressOf ValidateQuantityBackOrderBasedOnLicensing, _QuantityBackOrderProperty, 2)
            ValidationRules.AddDependentProperty(_QuantityReturnProperty, _QuantityBackOrderProperty)
            ValidationRules.AddDependentProperty(_QuantityReturnProperty.Name, "WarningTotal")
        End Sub

        Private Shared Function ValidateQuantityBackOrderBasedOnLicensing(target As PurchaseReturnLine, e As Csla.Validation.RuleArgs) As Boolean
            If target.Parent IsNot Nothing AndAlso DirectCast(target.Parent, IPurchaseTransactionLineList).RootParent.IsProcessed Then Return True
            If target.QuantityBackOrder <> 0 AndAlso Not LicenseRights.ModuleRights.HasPurchaseOrders Then
                e.Description = "Quantity back order must be zero as there is no licensing for purchase orders."
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Constructors "

        Protected Sub New()
        End Sub

#End Region

#Region " Data Access "

        Protected Overloads Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_QuantityReturnProperty, 1D)
            LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseReturnLine).Name, 0))
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Loads the columns shared by every line type; each subclass loads its account columns.
        ''' </summary>
        Protected Overloads Sub OnFetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PurchaseReturnLineId"))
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
                LoadProperty(_QuantityReturnProperty, .GetDecimal("QuantityReturn"))
                LoadProperty(_QuantityBackOrderProperty, .GetDecimal("QuantityBackOrder"))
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
                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered"))
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced"))
                LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))
                LoadProperty(_QuantityCreditedProperty, .GetDecimal("QuantityCredited"))
                LoadProperty(_UnitCostExclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitCostExclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostExclusive, UnitCostExclusive, CostExclusive.SafeDivide(Quantity)))
                LoadProperty(_UnitCostInclusiveProperty, If(Quantity = 0 OrElse Decimal.Round(UnitCostInclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostInclusive, UnitCostInclusive, CostInclusive.SafeDivide(Quantity)))
            End With
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseReturnLine).Name, Id))
        End Sub

        Protected Overloads Sub OnInsertUpdate(parent As PurchaseReturn, IsPosted As Boolean)
            ' Lines with no account are not saved, and the hooks are not called.
            If Account = 0 Then Exit Sub

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                OnBeforeInsertUpdate(IsPosted)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergePurchaseReturnLine]"
                    With cmd.Parameters
                        Dim idParameter As SqlClient.SqlParameter = .AddWithValue("@PurchaseReturnLineId", Id)
                        idParameter.Direction = ParameterDirection.InputOutput
                        .AddWithValue("@PurchaseReturnId", parent.Id)
                        Select Case AccountType
                            Case PurchaseLineType.GL : .AddWithValue("@AccountId", Account)
                            Case PurchaseLineType.IC : .AddWithValue("@ProductId", Account)
                            Case PurchaseLineType.JC
                                .AddWithValue("@JobId", Account)
                                .AddWithValue("@Charge", Charge)
                            Case PurchaseLineType.JS
                                .AddWithValue("@JobId", Account)
                                .AddWithValue("@ProductId", Account2)
                                .AddWithValue("@Charge", Charge)
                            Case PurchaseLineType.FA : .AddWithValue("@FixedAssetId", Account)
                            Case PurchaseLineType.SV
                                .AddWithValue("@ServiceRequestId", Account)
                                .AddWithValue("@ProductId", Account2)
                                .AddWithValue("@Charge", Charge)
                            Case PurchaseLineType.SP
                                .AddWithValue("@StructuredProductId", Account)
                                .AddWithValue("@ProductId", Account2)
                        End Select
                        .AddWithValue("@PurchaseLineTypeId", Convert.ToInt32(AccountType))
                        .AddWithValue("@LineNo", LineNo)
                        .AddWithValue("@SourceDocumentId", SourceDocumentId)
                        .AddWithValue("@SourceDocumentType", SourceDocumentType)
                        .AddWithValue("@SourceDocumentNumber", SourceDocumentNumber)
                        .AddWithValue("@SourceLineId", SourceLineId)
                        .AddWithValue("@SourceOrderId", SourceOrderId)
                        ' A draft line with no order line sends NULL instead of 0.
                        .AddWithValue("@SourceOrderLineId", If(IsPosted OrElse SourceOrderLineId <> 0, CObj(SourceOrderLineId), DBNull.Value))
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .AddWithValue("@ProjectId", Project)
                        .AddWithValue("@LocationId", Location)
                        .AddWithValue("@PricingMethodId", PricingMethod)
                        .AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        .AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                        .AddWithValue("@QuantityReturn", QuantityReturn)
                        .AddWithValue("@QuantityBackorder", QuantityBackOrder)
                        ' Credited quantity and stock values are known only once posted.
                        .AddWithValue("@QuantityCredited", If(IsPosted, HistoricalQuantityCredited, 0D))
                        .AddWithValue("@StockValue", If(IsPosted, CObj(BaseStockValue), DBNull.Value))
                        .AddWithValue("@UnitCost", BaseUnitCostExclusive)
                        .AddWithValue("@UnitCostIncl", BaseUnitCostInclusive)
                        .AddWithValue("@Cost", BaseCostExclusive)
                        .AddWithValue("@CostIncl", BaseCostInclusive)
                        .AddWithValue("@DiscountPercentage", DiscountPercentage)
                        .AddWithValue("@Discount", BaseDiscount)
                        .AddWithValue("@TaxCodeId", TaxCode)
                        .AddWithValue("@Tax", BaseTax)
                        .AddWithValue("@Total", BaseTotal)
                        .AddWithValue("@Notes", Notes)
                        .AddWithValue("@ForeignUnitCost", UnitCostExclusive)
                        .AddWithValue("@ForeignUnitCostIncl", UnitCostInclusive)
                        .AddWithValue("@ForeignCost", CostExclusive)
                        .AddWithValue("@ForeignCostIncl", CostInclusive)
                        .AddWithValue("@ForeignStockValue", If(IsPosted, CObj(StockValue), DBNull.Value))
                        .AddWithValue("@ForeignDiscount", Discount)
                        .AddWithValue("@ForeignTax", Tax)
                        .AddWithValue("@ForeignTotal", Total)
                        .AddWithValue("@CostCentreId", CostCentre)
                        .AddWithValue("@StageId", Stage)
                        .AddWithValue("@CostCategoryId", CostCategory)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        cmd.ExecuteNonQuery()
                        If IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))
                    End With
                    FieldManager.UpdateChildren(Me, IsPosted)
                End Using
                OnAfterInsertUpdate(IsPosted)
            End Using
        End Sub

        Protected Overloads Sub OnDeleteSelf(parent As PurchaseReturn)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deletePurchaseReturnLine]"
                    cmd.Parameters.AddWithValue("@PurchaseReturnLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

        ''' <summary>
        ''' A clone keeps only the returned quantity; every other quantity is reset.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()
            LoadProperty(_QuantityOrderProperty, 0D)
            LoadProperty(_QuantityBackOrderProperty, 0D)
            LoadProperty(_QuantityDeliverProperty, 0D)
            LoadProperty(_QuantityInvoiceProperty, 0D)
            LoadProperty(_QuantityCreditProperty, 0D)
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

    End Class

End Namespace
