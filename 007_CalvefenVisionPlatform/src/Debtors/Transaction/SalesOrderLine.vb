' A sales order line business object: it holds one line of a sales order, loads it from a data
' reader, saves or deletes it through stored procedures, and limits which fields may be edited.
' New lines get defaults in Child_Create, and saved lines are read in OnFetch. The owning
' SalesOrder passes itself to OnInsertUpdate and OnDeleteSelf. Quantity is mapped onto the ordered
' quantity, so the shared sales line logic and this class's rules both act on that value. Copy and
' CloneAsNew clear the line's usage so that the copy behaves as a fresh, unsaved order line.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.BusinessRules
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Debtors.Validation
Imports Calvefen.Vision.Platform.Documents
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation

Namespace Debtors.Transaction

  <Serializable()> _
  Public MustInherit Class SalesOrderLine
    Inherits SalesLine(Of SalesOrderLine)

#Region " Properties and Methods "

#Region " Properties "

    ''' <summary>
    ''' Backing field for LineUsed. It has no setter: it is only loaded from the LineUsed column in
    ''' OnFetch and reset to False in Copy and CloneAsNew.
    ''' </summary>
    Private Shared ReadOnly _LineUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LineUsed)

    ''' <summary>
    ''' The generic quantity reads and writes QuantityOrder, so any base class code that works with
    ''' Quantity sees the ordered quantity.
    ''' </summary>
    Public Overrides Property Quantity As Decimal
      Get
        Return QuantityOrder
      End Get
      Set(value As Decimal)
        QuantityOrder = value
      End Set
    End Property

    Public Overrides ReadOnly Property LineUsed As Boolean
      Get
        Return GetProperty(_LineUsedProperty)
      End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' The deliver, invoice, credit, return and back-order quantities can never be written on an
    ''' order line. Account and account type become locked once the line has been used or has any
    ''' posted downstream quantity. Priority is always writable. Every other property falls through
    ''' to the base rule. For example, with QuantityDelivered = 2, a request to write Account
    ''' returns False.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      If propertyName.Equals(_QuantityDeliverProperty.Name) _
      OrElse propertyName.Equals(_QuantityInvoiceProperty.Name) _
      OrElse propertyName.Equals(_QuantityCreditProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_QuantityReturnProperty.Name) _
      OrElse propertyName.Equals(_QuantityBackOrderProperty.Name) Then
        Return False
      End If

      If propertyName.Equals(_AccountProperty.Name) _
      OrElse propertyName.Equals(_AccountTypeProperty.Name) Then

        ' These checks use the posted "-ed" quantities loaded in OnFetch, not the editable
        ' quantities that were rejected above.
        If LineUsed _
        OrElse QuantityInvoiced > 0 _
        OrElse QuantityDelivered > 0 _
        OrElse QuantityCredited > 0 _
        OrElse QuantityReturned > 0 Then
          Return False
        End If

      End If

      ' Returning True here skips the base class check for Priority, so Priority stays editable
      ' even when the base class would refuse.
      If propertyName.Equals(_PriorityProperty.Name) Then
        Return True
      End If

      Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ' QuantityChanged is registered with priority -1, so it runs before CalculateTax and
      ' ValidateQuantityOrdered, which use the default priority, whenever QuantityOrder changes.
      ValidationRules.AddRule(Of SalesOrderLine)(AddressOf QuantityChanged, _QuantityOrderProperty, -1)
      ValidationRules.AddRule(Of SalesOrderLine)(AddressOf CalculateTax, _QuantityOrderProperty)
      ValidationRules.AddRule(Of SalesOrderLine)(AddressOf ValidateQuantityOrdered, _QuantityOrderProperty)

      ' Changing QuantityOrder also rechecks the rules of WarningTotal.
      ValidationRules.AddDependentProperty(_QuantityOrderProperty.Name, "WarningTotal")
    End Sub

#End Region

    ''' <summary>
    ''' The constructor is protected, so instances come only from derived classes or the data
    ''' portal.
    ''' </summary>
    Protected Sub New()
      ' prevent direct creation
    End Sub

    ''' <summary>
    ''' Load the default child object properties
    ''' </summary>
    Protected Overloads Sub Child_Create()

      ' The Id comes from GetNextId before the line is saved, and OnInsertUpdate replaces it with
      ' the database id on the first insert.
      LoadProperty(_IdProperty, GetNextId())

      ' A new line starts with an ordered quantity of 1 and, below, a delivery date of today's
      ' system date.
      LoadProperty(_QuantityOrderProperty, 1)

      LoadProperty(_DeliveryDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)

      ' Id 0 is used because the line has no saved id yet, and the base Child_Create runs only
      ' after these defaults are in place.
      LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesOrderLine).Name, 0))

      MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Load the sales line from the passed data reader
    ''' </summary>
    Protected Overloads Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, _
                                    ByVal currencyDetails As CurrencyDetailInfo)

      ' The meaning of Account depends on AccountType, so the column it is read from is chosen per
      ' line type. A type not listed in the Select leaves Account and the product fields at their
      ' defaults.
      With edr

        LoadProperty(_IdProperty, .GetInteger("SalesOrderLineId"))

        LoadProperty(_AccountTypeProperty, AccountType)
        Select Case AccountType
          Case SalesLineType.GL
            LoadProperty(_AccountProperty, .GetInteger("AccountId"))
          ' Inventory types IC and IR also read location, assembly and pricing method.
          ' OnInsertUpdate sends AssemblyId only for IC.
          Case SalesLineType.IC, SalesLineType.IR
            LoadProperty(_AccountProperty, .GetInteger("ProductId"))
            LoadProperty(_LocationProperty, .GetInteger("LocationId"))
            LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
            LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
          Case SalesLineType.JC
            LoadProperty(_AccountProperty, .GetInteger("JobId"))
          Case SalesLineType.SV
            LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
          ' For SP lines, Account holds the structured product and Account2 holds the underlying
          ' product.
          Case SalesLineType.SP
            LoadProperty(_AccountProperty, .GetInteger("StructuredProductId"))
            LoadProperty(_Account2Property, .GetInteger("ProductId"))
            LoadProperty(_LocationProperty, .GetInteger("LocationId"))
            LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
            LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
          Case SalesLineType.SB
            LoadProperty(_AccountProperty, .GetInteger("MeterBillingLineId"))
          Case SalesLineType.DP
            LoadProperty(_AccountProperty, .GetInteger("AccountId"))
        End Select

        LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
        LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
        LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
        LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
        LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
        LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
        ' QuantityOrder is the current editable order quantity, while QuantityOrdered holds the
        ' posted quantity from PostedQuantityOrdered.
        LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrdered"))
        LoadProperty(_QuantityOrderedProperty, .GetDecimal("PostedQuantityOrdered"))
        LoadProperty(_QuantityPackedProperty, .GetDecimal("QuantityPacked"))
        LoadProperty(_QuantityPickingProperty, .GetDecimal("QuantityPicking"))
        LoadProperty(_QuantityDeliveredProperty, .GetDecimal("QuantityDelivered"))
        LoadProperty(_QuantityInvoicedProperty, .GetDecimal("QuantityInvoiced"))
        LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))
        LoadProperty(_QuantityCreditedProperty, .GetDecimal("QuantityCredited"))
        LoadProperty(_QuantityAllocateProperty, .GetDecimal("QuantityAllocated"))
        LoadProperty(_QuantityAllocatedProperty, .GetDecimal("QuantityAllocate"))
        LoadProperty(_ReserveDateProperty, .GetNullableDateTime("ReserveDate"))
        ' The charge and unit charge properties hold foreign-currency amounts, while BaseTax below
        ' is read from the base Tax column.
        LoadProperty(_ChargeExclusiveProperty, .GetDecimal("ForeignCharge"))
        LoadProperty(_ChargeInclusiveProperty, .GetDecimal("ForeignChargeIncl"))
        LoadProperty(_UnitChargeExclusiveProperty, .GetDecimal("ForeignUnitCharge"))
        LoadProperty(_UnitChargeInclusiveProperty, .GetDecimal("ForeignUnitChargeIncl"))
        ' The discount is rounded to 2 places away from zero, so a stored 12.345 loads as 12.35.
        LoadProperty(_DiscountPercentageProperty, Decimal.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
        LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
        LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
        LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))
        LoadProperty(_NotesProperty, .GetString("Notes"))
        LoadProperty(_PriorityProperty, .GetBoolean("Priority"))
        LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
        ' The stored unit cost is per unit of measure. Dividing it by the factor gives a cost per
        ' base unit, and OnInsertUpdate multiplies by the factor again when saving. For example, a
        ' UnitCost of 120 with a factor of 12 loads as 10.
        LoadProperty(_BaseUnitCostProperty, .GetDecimal("UnitCost").SafeDivide(.GetDecimal("UnitOfMeasureFactor")))
        LoadProperty(_LineUsedProperty, .GetBoolean("LineUsed"))

        ' The stored unit charge is kept when the quantity is 0 or when unit × quantity, rounded
        ' to the currency's decimals, reproduces the stored charge. Otherwise it is re-derived as
        ' charge ÷ quantity. For example, 3.33 × 3 = 9.99, which differs from a charge of 10.00,
        ' so the unit charge becomes 10.00 / 3. This must run after the quantity and charges above
        ' are loaded.
        LoadProperty(_UnitChargeExclusiveProperty, If(Quantity = 0 OrElse _
                                                      Decimal.Round(UnitChargeExclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeExclusive, _
                                                      UnitChargeExclusive, _
                                                      ChargeExclusive.SafeDivide(Quantity)))

        ' The same reconciliation is applied to the tax-inclusive unit charge and charge.
        LoadProperty(_UnitChargeInclusiveProperty, If(Quantity = 0 OrElse _
                                                      Decimal.Round(UnitChargeInclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeInclusive, _
                                                      UnitChargeInclusive, _
                                                      ChargeInclusive.SafeDivide(Quantity)))

        LoadProperty(_PurchaseOrderIdProperty, .GetInteger("PurchaseOrderId"))
        LoadProperty(_PurchaseOrderNumberProperty, .GetString("PurchaseOrderNumber"))

      End With


      ' Extended properties are loaded last because they are keyed by the Id read above.
      LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesOrderLine).Name, Me.Id))

    End Sub

    ''' <summary>
    ''' Insert/update the line
    ''' </summary>
    Protected Overloads Sub OnInsertUpdate(ByVal parent As SalesOrder)

      ' A line with no account is skipped entirely: nothing is written, no id is assigned and its
      ' children are not updated.
      If Account = 0 Then ' Do not save all lines 
        Exit Sub
      End If

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command = mgr.Connection.CreateCommand

          command.CommandType = CommandType.StoredProcedure
          command.CommandText = "[dr].[mergeSalesOrderLine]"
          With command.Parameters

            ' The id parameter is InputOutput so that the merge procedure can return the id it
            ' assigns when inserting, which is read back after execution.
            Dim prmLineId = .AddWithValue("@SalesOrderLineId", Id)
            prmLineId.Direction = ParameterDirection.InputOutput
            .AddWithValue("@SalesOrderId", parent.Id)
            ' As in OnFetch, Account is sent under the parameter name for its line type. A type
            ' not listed sends no account parameter.
            Select Case AccountType

              Case SalesLineType.GL
                .AddWithValue("@AccountId", Account)
              Case SalesLineType.IC
                .AddWithValue("@ProductId", Account)
                .AddWithValue("@AssemblyId", Assembly)
              Case SalesLineType.JC
                .AddWithValue("@JobId", Account)
              Case SalesLineType.SV
                .AddWithValue("@ServiceRequestId", Account)
              Case SalesLineType.SP
                .AddWithValue("@StructuredProductId", Account)
                .AddWithValue("@ProductId", Account2)
                .AddWithValue("@AssemblyId", Assembly)
              Case SalesLineType.IR
                .AddWithValue("@ProductId", Account)
              Case SalesLineType.SB
                .AddWithValue("@MeterBillingLineId", Account)
              Case SalesLineType.DP
                .AddWithValue("@AccountId", Account)

            End Select
            ' The line type is sent as the enum's integer value.
            .AddWithValue("@SalesLineTypeId", Convert.ToInt32(AccountType))
            .AddWithValue("@LineNo", LineNo)
            .AddWithValue("@SourceDocumentId", SourceDocumentId)
            .AddWithValue("@SourceDocumentType", SourceDocumentType)
            .AddWithValue("@SourceDocumentNumber", SourceDocumentNumber)
            .AddWithValue("@SourceLineId", SourceLineId)
            .AddWithValue("@Description", Description)
            .AddWithValue("@AnalysisCodeId", AnalysisCode)
            .AddWithValue("@SalesRepresentativeId", SalesRepresentative)
            .AddWithValue("@ProjectId", Project)
            .AddWithValue("@LocationId", Location)
            .AddWithValue("@PricingMethodId", PricingMethod)
            .AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
            .AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
            .AddWithValue("@QuantityOrder", QuantityOrder)
            ' Base-currency amounts go to the unprefixed parameters, and the unconverted amounts
            ' go to the Foreign parameters further down, matching the columns OnFetch reads back.
            .AddWithValue("@UnitCharge", BaseUnitChargeExclusive)
            .AddWithValue("@UnitChargeIncl", BaseUnitChargeInclusive)
            ' The unit cost is sent only when the line implements IProductDetail and its product
            ' allows unit cost edits. If TryCast yields Nothing, the null-conditional result is
            ' Nothing and the If treats it as False. The cost is multiplied by the factor to undo
            ' the division done in OnFetch.
            If TryCast(Me, IProductDetail)?.ProductDetails.AllowUnitCostEdit Then
              .AddWithValue("@UnitCost", BaseUnitCost * UnitOfMeasureFactor)
            End If
            .AddWithValue("@Charge", BaseChargeExclusive)
            .AddWithValue("@ChargeIncl", BaseChargeInclusive)
            .AddWithValue("@DiscountPercentage", DiscountPercentage)
            .AddWithValue("@Discount", BaseDiscount)
            .AddWithValue("@TaxCodeId", TaxCode)
            .AddWithValue("@Tax", BaseTax)
            .AddWithValue("@DeliveryDate", DeliveryDate)
            .AddWithValue("@Total", BaseTotal)
            .AddWithValue("@QuantityAllocated", QuantityAllocate)
            .AddWithValue("@ReserveDate", ReserveDate)
            .AddWithValue("@ForeignUnitCharge", UnitChargeExclusive)
            .AddWithValue("@ForeignUnitChargeIncl", UnitChargeInclusive)
            .AddWithValue("@ForeignCharge", ChargeExclusive)
            .AddWithValue("@ForeignChargeIncl", ChargeInclusive)
            .AddWithValue("@ForeignDiscount", Discount)
            .AddWithValue("@ForeignTax", Tax)
            .AddWithValue("@ForeignTotal", Total)
            .AddWithValue("@Notes", Notes)
            .AddWithValue("@Priority", Priority)
            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
            command.ExecuteNonQuery()

            ' Only a new line takes the returned id. An existing line keeps the Id it already had.
            If IsNew Then
              LoadProperty(_IdProperty, Convert.ToInt32(prmLineId.Value))
            End If

          End With

          ' Update child propeties
          FieldManager.UpdateChildren(Me)

        End Using

      End Using

    End Sub

    ''' <summary>
    ''' Delete the line
    ''' </summary>
    Protected Sub OnDeleteSelf(ByVal parent As SalesOrder)

      ' The line is deleted by its Id alone.
      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command = mgr.Connection.CreateCommand

          command.CommandType = CommandType.StoredProcedure
          command.CommandText = "[dr].[deleteSalesOrderLine]"
          With command.Parameters

            .AddWithValue("@SalesOrderLineId", Id)
            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
            command.ExecuteNonQuery()

          End With

        End Using
      End Using

    End Sub

    ''' <summary>
    ''' The copy is marked new so that saving it inserts a separate line, and its usage flag is
    ''' cleared so that its Account and AccountType can be edited.
    ''' </summary>
    Public Overrides Function Copy() As ITransactionLine

      Dim newLine = DirectCast(MyBase.Copy(), SalesOrderLine)
      newLine.LoadProperty(_LineUsedProperty, False)
      newLine.MarkNew()
      Return newLine

    End Function

    ''' <summary>
    ''' After the base clone, the usage flag and every downstream quantity are reset to zero, while
    ''' the ordered quantity is kept. The rules are then checked again with the OnFetch state so
    ''' that validation reflects the reset values.
    ''' </summary>
    Protected Overrides Sub CloneAsNew()

      MyBase.CloneAsNew()

      LoadProperty(_LineUsedProperty, False)
      LoadProperty(_QuantityBackOrderProperty, 0D)
      LoadProperty(_QuantityDeliverProperty, 0D)
      LoadProperty(_QuantityInvoiceProperty, 0D)
      LoadProperty(_QuantityReturnProperty, 0D)
      LoadProperty(_QuantityCreditProperty, 0D)
      LoadProperty(_QuantityPickingProperty, 0D)
      LoadProperty(_QuantityPackedProperty, 0D)

      CheckRules(ValidationRuleState.OnFetch)

    End Sub

  End Class

End Namespace
