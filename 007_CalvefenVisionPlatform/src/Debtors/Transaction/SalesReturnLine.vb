' Defines an abstract CSLA child object for one line of a sales return, built on SalesLine. It
' maps the generic quantity onto the return quantity and the order quantity onto the back-order
' quantity. A change to the return quantity both recalculates the back-order (PropertyHasChanged,
' then UpdateQuantities) and re-runs validation rules that apply the same licensing and
' stop-orders limits. Lines are created by Child_Create, loaded from a reader row by OnFetch, and
' written or removed by OnInsertUpdate and OnDeleteSelf through stored procedures during the
' parent's save. Derived classes hook into the write through OnBeforeInsertUpdate and
' OnAfterInsertUpdate.
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient

Namespace Debtors.Transaction

    ''' <summary>
    ''' Concrete line kinds derive from this class. It fixes the type argument of SalesLine to
    ''' SalesReturnLine, so shared members and rules are typed to return lines.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class SalesReturnLine
        Inherits SalesLine(Of SalesReturnLine)

#Region " Properties "

        ''' <summary>
        ''' This value is only ever set with LoadProperty, so setting it neither marks the line
        ''' dirty nor runs rules. It reaches the database only when the return is posted, and is
        ''' sent as zero otherwise.
        ''' </summary>
        Protected Shared ReadOnly _HistoricalQuantityCreditedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SalesReturnLine), New PropertyInfo(Of Decimal)("HistoricalQuantityCredited"))

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Base-class charge and tax logic reads Quantity, so on a return line it works on the
        ''' returned quantity.
        ''' </summary>
        Public Overrides Property Quantity As Decimal
            Get
                Return QuantityReturn
            End Get
            Set(value As Decimal)
                QuantityReturn = value
            End Set
        End Property

        ''' <summary>
        ''' The quantity passed on towards sales orders is the back-order quantity.
        ''' </summary>
        Protected Overrides ReadOnly Property QuantityForOrder As Decimal
            Get
                Return QuantityBackOrder
            End Get
        End Property

        Protected Property HistoricalQuantityCredited As Decimal
            Get
                Return GetProperty(_HistoricalQuantityCreditedProperty)
            End Get
            Set(value As Decimal)
                LoadProperty(_HistoricalQuantityCreditedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The base handling runs first. Only a change to QuantityReturn re-derives the back-order.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            If propertyName.Equals(_QuantityReturnProperty.Name) Then
                UpdateQuantities(propertyName)
            End If
        End Sub

        ''' <summary>
        ''' Does nothing once the root document is processed. For a line tied to an order line
        ''' (SourceOrderLineId &gt; 0), the back-order mirrors the return, so returning 5 sets
        ''' back-order 5. The zeroing checks run after that copy, so they win. A linked line can be
        ''' zeroed only by the licence check, because the stop-orders branch needs SourceOrderLineId
        ''' &lt;= 0.
        ''' </summary>
        Private Function UpdateQuantities(propertyName As String) As Boolean
            If (Me.Parent IsNot Nothing) AndAlso Me.RootParent.IsProcessed Then Return True

            If (Me.Parent IsNot Nothing) AndAlso (Me.SourceOrderLineId > 0) Then
                QuantityBackOrder = QuantityReturn
            End If

            If Not LicenseRights.ModuleRights.HasSalesOrders Then
                QuantityBackOrder = 0
            ElseIf (Me.Parent IsNot Nothing) AndAlso (Me.SourceOrderLineId <= 0) AndAlso (Me.RootParent.OrderCustomerDetails.StopOrders) Then
                QuantityBackOrder = 0
            End If

        End Function

        ''' <summary>
        ''' Empty hook for derived classes. OnInsertUpdate calls it inside the connection scope,
        ''' before the merge command is built.
        ''' </summary>
        Protected Overridable Sub OnBeforeInsertUpdate(IsPosted As Boolean)

        End Sub

        ''' <summary>
        ''' Empty hook, called after the line and its children have been written, while the
        ''' connection scope is still open.
        ''' </summary>
        Protected Overridable Sub OnAfterInsertUpdate(IsPosted As Boolean)

        End Sub

        ''' <summary>
        ''' On a return line, the order, deliver, invoice and credit quantities can never be
        ''' written. Once the line has any nonzero SourceOrderLineId, negative ones included, its
        ''' account type and account are locked too. Anything else falls to the base rule.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_QuantityOrderProperty.Name) OrElse _
                propertyName.Equals(_QuantityDeliverProperty.Name) OrElse _
                 propertyName.Equals(_QuantityInvoiceProperty.Name) OrElse _
                  propertyName.Equals(_QuantityCreditProperty.Name) Then
                Return False
            End If

            If Me.SourceOrderLineId <> 0 Then
                If propertyName.Equals(_AccountTypeProperty.Name) OrElse _
                    propertyName.Equals(_AccountProperty.Name) Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The rule set is layered on the base rules, with CSLA priorities ordering them.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Priority -1 makes QuantityChanged run before the default-priority rules on the
            ' return quantity.
            ValidationRules.AddRule(Of SalesReturnLine)(AddressOf QuantityChanged, _QuantityReturnProperty, -1)

            ValidationRules.AddRule(Of SalesReturnLine)(AddressOf CalculateTax, _QuantityReturnProperty)
            ValidationRules.AddRule(Of SalesReturnLine)(AddressOf ValidateQuantityReturned, _QuantityReturnProperty)

            ValidationRules.AddRule(Of SalesReturnLine)(AddressOf ValidateQuantityBackOrdered, _QuantityBackOrderProperty)
            ' Priority 2 runs this check after the default-priority back-order rule.
            ValidationRules.AddRule(Of SalesReturnLine)(AddressOf ValidateQuantityBackOrderBasedOnLicensingAndStops, _QuantityBackOrderProperty, 2)

            ' Changing the return quantity re-checks the back-order rules and refreshes
            ' WarningTotal, because UpdateQuantities may have changed the back-order.
            ValidationRules.AddDependentProperty(_QuantityReturnProperty, _QuantityBackOrderProperty)
            ValidationRules.AddDependentProperty(_QuantityReturnProperty.Name, "WarningTotal")
        End Sub

        ''' <summary>
        ''' Applies the same conditions UpdateQuantities uses to force zero, and reports a broken
        ''' rule when a nonzero back-order breaks them. A processed document always passes.
        ''' </summary>
        Private Shared Function ValidateQuantityBackOrderBasedOnLicensingAndStops(ByVal target As SalesReturnLine, ByVal e As RuleArgs) As Boolean

            If (target.Parent IsNot Nothing) AndAlso (target.RootParent.IsProcessed) Then Return True

            With target
                ' #6857 - original fix
                If .QuantityBackOrder <> 0 AndAlso LicenseRights.ModuleRights.HasSalesOrders = False Then
                    e.Description = "Quantity back order must be zero as there is no licensing for sales orders."
                    Return False
                    ' #6857 - addition to fix
                ElseIf (.QuantityBackOrder <> 0) AndAlso (.Parent IsNot Nothing) AndAlso (.SourceOrderLineId <= 0) AndAlso (.RootParent.OrderCustomerDetails.StopOrders) Then
                    e.Description = "This is a new line and stop orders is turned on, so quantity back order must be zero."
                    Return False
                End If
            End With

            Return True
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so that instances come only from derived classes and the data-portal child
        ''' methods.
        ''' </summary>
        Protected Sub New()
            ' no direct creation of this object
        End Sub

        ''' <summary>
        ''' Uses LoadProperty so the defaults neither mark the line dirty nor fire rules. The id
        ''' comes from GetNextId and is temporary until OnInsertUpdate swaps in the database id.
        ''' Extended properties are loaded for id 0 because nothing is saved yet. The return
        ''' quantity defaults to 1.
        ''' </summary>
        Protected Overloads Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_QuantityReturnProperty, 1D)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesReturnLine).Name, 0))
            MyBase.Child_Create()
        End Sub


#End Region

#Region " Child fetch and save "

        ''' <summary>
        ''' Called on parent fetch to load all properties.
        ''' </summary>
        Protected Overloads Sub OnFetch(ByVal edr As ExtendedSafeDataReader, _
                                      ByVal AccountType As SalesLineType, _
                                      ByVal currencyDetails As CurrencyDetailInfo)

            ' The column that fills Account depends on the line type. SP lines carry two keys: the
            ' structured product in Account and the product in Account2. IC, IR and SP also load
            ' location, assembly, pricing method and unit of measure.
            With edr
                LoadProperty(_IdProperty, .GetInteger("SalesReturnLineId"))
                LoadProperty(_AccountTypeProperty, AccountType)
                Select Case AccountType
                    Case SalesLineType.GL
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    Case SalesLineType.IC, SalesLineType.IR
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
                        LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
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
                        LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
                        LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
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

                ' These two loads must come before the unit-charge re-derivation below, because
                ' Quantity reads QuantityReturn.
                LoadProperty(_QuantityReturnProperty, .GetDecimal("QuantityReturn"))
                LoadProperty(_QuantityBackOrderProperty, .GetDecimal("QuantityBackorder"))

                LoadProperty(_ChargeExclusiveProperty, .GetDecimal("ForeignCharge"))
                LoadProperty(_ChargeInclusiveProperty, .GetDecimal("ForeignChargeIncl"))
                LoadProperty(_UnitChargeExclusiveProperty, .GetDecimal("ForeignUnitCharge"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetDecimal("ForeignUnitChargeIncl"))
                ' The stored percentage is rounded to two places away from zero, so 12.345 becomes
                ' 12.35.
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


                ' Stored cost is per unit of measure and is divided by the factor to get the
                ' base-unit cost. A zero factor yields 0 through SafeDivide. For example, a cost
                ' of 24 with factor 12 gives 2. OnInsertUpdate multiplies it back by the factor.
                LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost").SafeDivide(.GetDecimal("UnitOfMeasureFactor"), 0D))

                ' The delivery date is not read from the row. It is set to the system date on
                ' every fetch.
                LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                ' Keeps the stored unit charge when the quantity is zero, or when unit times
                ' quantity, rounded to the currency's decimals, reproduces the stored charge.
                ' Otherwise it re-derives the unit charge as charge divided by quantity. For
                ' example, quantity 3, unit 3.33, charge 10.00 at 2 decimals gives 9.99, which
                ' does not match, so the unit becomes 3.3333.
                LoadProperty(_UnitChargeExclusiveProperty, If(Me.Quantity = 0, UnitChargeExclusive, If(Math.Round(UnitChargeExclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeExclusive, UnitChargeExclusive, ChargeExclusive.SafeDivide(Me.Quantity))))
                ' Applies the same reconciliation to the tax-inclusive unit charge and charge.
                LoadProperty(_UnitChargeInclusiveProperty, If(Me.Quantity = 0, UnitChargeInclusive, If(Math.Round(UnitChargeInclusive * Me.Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeInclusive, UnitChargeInclusive, ChargeInclusive.SafeDivide(Me.Quantity))))

                ' For assembly lines, the base manufacture quantity follows the base return
                ' quantity.
                If Me.Assembly <> 0 Then
                    LoadProperty(_BaseQuantityManufactureProperty, BaseQuantityReturn)
                End If

            End With

            ' Loaded after the id so that extended properties are keyed to the fetched line.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesReturnLine).Name, Me.Id))


        End Sub

        ''' <summary>
        ''' Called on parent save to do inserts / updates as required.
        ''' </summary>
        Protected Overloads Sub OnInsertUpdate(ByVal parent As SalesReturn, ByVal isPosted As Boolean)

            '  Insert / Update would occur from within the line list, between the appropriate logic
            '  for the QtyDelivered value...

            '  manufacturing also does not save through here...

            ' A line with no account is not saved
            If Me.Account = 0 Then
                ' A line with no account writes nothing: no hooks run and no children are saved.
                Return
            End If

            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                OnBeforeInsertUpdate(isPosted)

                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeSalesReturnLine]"

                    With cmd
                        ' For a new line the temporary id is sent in, and the procedure returns
                        ' the database id through this same parameter.
                        Dim idParameter As SqlParameter = .Parameters.AddWithValue("@SalesReturnLineId", Me.Id)
                        idParameter.Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@SalesReturnId", parent.Id)

                        ' Only the key parameters for the line's type are added. IR sends no
                        ' assembly, and GL, JC, SV and SB send neither assembly nor product.
                        Select Case Me.AccountType
                            Case SalesLineType.GL
                                .Parameters.AddWithValue("@AccountId", Me.Account)
                            Case SalesLineType.IC
                                .Parameters.AddWithValue("@ProductId", Me.Account)
                                .Parameters.AddWithValue("@AssemblyId", Me.Assembly)
                            Case SalesLineType.JC
                                .Parameters.AddWithValue("@JobId", Me.Account)
                            Case SalesLineType.SV
                                .Parameters.AddWithValue("@ServiceRequestId", Me.Account)
                            Case SalesLineType.SB
                                .Parameters.AddWithValue("@MeterBillingLineId", Me.Account)
                            Case SalesLineType.IR
                                .Parameters.AddWithValue("@ProductId", Me.Account)
                            Case SalesLineType.SP
                                .Parameters.AddWithValue("@StructuredProductId", Me.Account)
                                .Parameters.AddWithValue("@ProductId", Me.Account2)
                                .Parameters.AddWithValue("@AssemblyId", Me.Assembly)
                        End Select
                        .Parameters.AddWithValue("@SalesLineTypeId", Convert.ToInt32(Me.AccountType))
                        .Parameters.AddWithValue("@LineNo", Me.LineNo)

                        .Parameters.AddWithValue("@SourceDocumentId", Me.SourceDocumentId)
                        .Parameters.AddWithValue("@SourceDocumentType", Me.SourceDocumentType)
                        .Parameters.AddWithValue("@SourceDocumentNumber", Me.SourceDocumentNumber)
                        .Parameters.AddWithValue("@SourceLineId", Me.SourceLineId)
                        .Parameters.AddWithValue("@SourceOrderId", Me.SourceOrderId)
                        ' An unposted line with no order link sends NULL rather than 0.
                        .Parameters.AddWithValue("@SourceOrderLineId", IIf(isPosted Or Me.SourceOrderLineId <> 0, Me.SourceOrderLineId, DBNull.Value))

                        .Parameters.AddWithValue("@Description", Me.Description)
                        .Parameters.AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                        .Parameters.AddWithValue("@SalesRepresentativeId", Me.SalesRepresentative)
                        .Parameters.AddWithValue("@ProjectId", Me.Project)
                        .Parameters.AddWithValue("@LocationId", Me.Location)

                        .Parameters.AddWithValue("@PricingMethodId", Me.PricingMethod)
                        .Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                        .Parameters.AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)

                        .Parameters.AddWithValue("@QuantityReturn", Me.QuantityReturn)
                        .Parameters.AddWithValue("@QuantityBackorder", Me.QuantityBackOrder)
                        ' Credited quantity is sent only when posting.
                        .Parameters.AddWithValue("@QuantityCredited", If(isPosted, HistoricalQuantityCredited, 0D))

                        .Parameters.AddWithValue("@UnitCharge", Me.BaseUnitChargeExclusive)
                        .Parameters.AddWithValue("@UnitChargeIncl", Me.BaseUnitChargeInclusive)
                        ' Unit cost is sent only when posting or for an IC line whose product
                        ' allows unit-cost edits, and NULL otherwise. It is converted back to
                        ' per-unit-of-measure, the inverse of the division in OnFetch.
                        .Parameters.AddWithValue("@UnitCost", IIf(isPosted OrElse If(TryCast(Me, ICSalesReturnLine)?.ProductDetails.AllowUnitCostEdit, False), Me.BaseUnitCost * Me.UnitOfMeasureFactor, DBNull.Value))
                        .Parameters.AddWithValue("@Charge", Me.BaseChargeExclusive)
                        .Parameters.AddWithValue("@ChargeIncl", Me.BaseChargeInclusive)
                        .Parameters.AddWithValue("@DiscountPercentage", Me.DiscountPercentage)
                        .Parameters.AddWithValue("@Discount", Me.BaseDiscount)
                        .Parameters.AddWithValue("@TaxCodeId", Me.TaxCode)
                        .Parameters.AddWithValue("@Tax", Me.BaseTax)
                        .Parameters.AddWithValue("@Total", Me.BaseTotal)

                        ' Foreign unit cost is likewise sent only when posting.
                        .Parameters.AddWithValue("@ForeignUnitCost", IIf(isPosted, Me.UnitCost, DBNull.Value))
                        .Parameters.AddWithValue("@ForeignUnitCharge", Me.UnitChargeExclusive)
                        .Parameters.AddWithValue("@ForeignUnitChargeIncl", Me.UnitChargeInclusive)
                        .Parameters.AddWithValue("@ForeignCharge", Me.ChargeExclusive)
                        .Parameters.AddWithValue("@ForeignChargeIncl", Me.ChargeInclusive)
                        .Parameters.AddWithValue("@ForeignDiscount", Me.Discount)
                        .Parameters.AddWithValue("@ForeignTax", Me.Tax)
                        .Parameters.AddWithValue("@ForeignTotal", Me.Total)

                        .Parameters.AddWithValue("@Notes", Me.Notes)

                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        .ExecuteNonQuery()

                        ' The parent's materials are re-keyed while Me.Id still holds the
                        ' temporary id, so the material update must come before the id is
                        ' replaced.
                        If Me.IsNew Then
                            parent.Materials.UpdateLineId(Me.Id, Convert.ToInt32(idParameter.Value))
                            LoadProperty(Of Integer)(_IdProperty, Convert.ToInt32(idParameter.Value))
                        End If

                    End With

                    ' Children are saved after the line's id is final, so they see the database
                    ' id.
                    FieldManager.UpdateChildren(Me, isPosted)
                End Using

                OnAfterInsertUpdate(isPosted)
            End Using
        End Sub

        ''' <summary>
        ''' Called on parent save to delete self from the database.
        ''' </summary>
        Protected Sub OnDeleteSelf(ByVal parent As SalesReturn)
            ' The line is deleted by id alone. This runs even when Account is zero.
            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteSalesReturnLine]"

                    With cmd
                        .Parameters.AddWithValue("@SalesReturnLineId", Me.Id)

                        .ExecuteNonQuery()
                    End With
                End Using

            End Using
        End Sub


#End Region

        ''' <summary>
        ''' A clone starts with no order, back-order, deliver, invoice or credit quantities but
        ''' keeps its return quantity. Rules are then rechecked with the OnFetch state.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()

            LoadProperty(Of Decimal)(_QuantityOrderProperty, 0)
            LoadProperty(Of Decimal)(_QuantityBackOrderProperty, 0)
            LoadProperty(Of Decimal)(_QuantityDeliverProperty, 0)
            LoadProperty(Of Decimal)(_QuantityInvoiceProperty, 0)

            LoadProperty(Of Decimal)(_QuantityReturnProperty, QuantityReturn)

            LoadProperty(Of Decimal)(_QuantityCreditProperty, 0)

            CheckRules(ValidationRuleState.OnFetch)

        End Sub

    End Class

End Namespace
