' Represents one line of a purchase requisition, built on the shared purchase-line base, where the
' ordered quantity is the line's working quantity and the fulfilment quantities are read-only.
' Project and analysis-code rules become errors rather than warnings when the creditors defaults
' auto-create orders from requisitions. OnFetch fills a line from a data reader and maps the
' account column by line type. It then reconciles unit costs with the stored totals.
' OnInsertUpdate writes the line through a merge procedure and reads back the generated id,
' OnDeleteSelf removes it by id, and CloneAsNew clears fulfilment quantities on a copy.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

  <Serializable()> _
  Public MustInherit Class PurchaseRequisitionLine
    Inherits PurchaseLine(Of PurchaseRequisitionLine)

    ''' <summary>
    ''' Reads the creditors setting from the default manager on every call. When requisitions
    ''' auto-create orders, the rules below report Error, which in CSLA makes the line invalid;
    ''' otherwise they report only a Warning.
    ''' </summary>
    Protected ReadOnly Property AutoCreateOrderSeverity() As Csla.Validation.RuleSeverity
      Get
        If Common.DefaultManager.GetManager().CR.AutoCreateOrderFromRequisition Then
          Return Csla.Validation.RuleSeverity.Error
        Else
          Return Csla.Validation.RuleSeverity.Warning
        End If
      End Get
    End Property

    ''' <summary>
    ''' Maps the base class's Quantity onto QuantityOrder, so any inherited calculation that uses
    ''' Quantity works on the ordered amount, and setting Quantity writes QuantityOrder.
    ''' </summary>
    Protected Overrides Property Quantity As Decimal
      Get
        Return QuantityOrder
      End Get
      Set(value As Decimal)
        QuantityOrder = value
      End Set
    End Property

    ''' <summary>
    ''' Requisition lines report that negative lines are not permitted.
    ''' </summary>
    Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

      ' The delivered, invoiced, credited, returned and back-order quantities are never writable
      ' through this class, whatever the line's state.
      If propertyName.Equals(_QuantityDeliverProperty.Name) _
          OrElse propertyName.Equals(_QuantityInvoiceProperty.Name) _
          OrElse propertyName.Equals(_QuantityCreditProperty.Name) _
          OrElse propertyName.Equals(_QuantityReturnProperty.Name) _
          OrElse propertyName.Equals(_QuantityBackOrderProperty.Name) Then
        Return False
      End If

      ' Account and account type lock once the line is marked used or any fulfilment quantity is
      ' positive; for example, QuantityDelivered = 2 makes Account read-only even though nothing
      ' was invoiced.
      If propertyName.Equals(_AccountProperty.Name) OrElse propertyName.Equals(_AccountTypeProperty.Name) Then
        If LineUsed OrElse QuantityInvoiced > 0 OrElse QuantityDelivered > 0 _
           OrElse QuantityCredited > 0 OrElse QuantityReturned > 0 Then
          Return False
        End If
      End If


      ' All other properties, and the account properties on an untouched line, fall through to the
      ' base class's rules.
      Return MyBase.CanWriteProperty(propertyName)

    End Function

#Region " Business Rules "

    ''' <summary>
    ''' The base rules are registered first, then the requisition-specific ones.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' In CSLA lower priority runs first, so QuantityChanged at -1 runs before CalculateTax at 1
      ' when QuantityOrder changes.
      ValidationRules.AddRule(AddressOf QuantityChanged, _QuantityOrderProperty, -1)
      ValidationRules.AddRule(AddressOf CalculateTax, _QuantityOrderProperty, 1)
      ' Any change to QuantityOrder also re-runs the rules attached to "WarningTotal".
      ValidationRules.AddDependentProperty(_QuantityOrderProperty.Name, "WarningTotal")
      ValidationRules.AddRule(AddressOf ProjectRequired, _ProjectProperty)
      ValidationRules.AddRule(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
    End Sub

    ''' <summary>
    ''' Passes outright for a detached line, or for a processed requisition when orders are not
    ''' auto-created. Otherwise it enforces a by-line forced project and then defers to
    ''' CommonRules.ValidProject.
    ''' </summary>
    Private Shared Function ProjectRequired(ByVal target As PurchaseRequisitionLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso target.RootParent.IsProcessed AndAlso Not target.RootParent.Defaults.CR.AutoCreateOrderFromRequisition Then
        Return True
      ElseIf target.Parent IsNot Nothing Then

        ' JC lines are exempt. Example: ForceProject on, level ByLine, a GL line with Project 0
        ' fails with "A valid project should be selected", as an Error if orders are auto-created
        ' and a Warning if not.
        If target.RootParent.Defaults.CR.ForceProject _
        AndAlso target.RootParent.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByLine _
        AndAlso Not target.AccountType = PurchaseLineType.JC _
        AndAlso target.Project = 0 Then
          e.Description = "A valid project should be selected"
          e.Severity = target.AutoCreateOrderSeverity
          Return False
        End If
        Return CommonRules.ValidProject(target, e)
      End If
      Return True
    End Function

    ''' <summary>
    ''' Mirrors ProjectRequired for analysis codes. It uses ForceAnalysisCode and AnalysisCodeLevel,
    ''' then falls back to CommonRules.ValidSupplierAnalysisCode.
    ''' </summary>
    Private Shared Function AnalysisCodeRequired(ByVal target As PurchaseRequisitionLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso target.RootParent.IsProcessed AndAlso Not target.RootParent.Defaults.CR.AutoCreateOrderFromRequisition Then
        Return True
      ElseIf target.Parent IsNot Nothing Then

        If target.RootParent.Defaults.CR.ForceAnalysisCode _
        AndAlso target.RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine _
        AndAlso Not target.AccountType = PurchaseLineType.JC _
        AndAlso target.AnalysisCode = 0 Then
          e.Description = "A valid analysis code should be selected"
          e.Severity = target.AutoCreateOrderSeverity
          Return False
        End If
        Return CommonRules.ValidSupplierAnalysisCode(target, e)
      End If
      Return True
    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Protected, so instances come only from concrete subclasses.
    ''' </summary>
    Protected Sub New()
    End Sub
#End Region

#Region " Methods "

#Region " Child Create "

    ''' <summary>
    ''' A new line gets the next id, quantity 1, delivery date set to now, and the extended-property
    ''' list for id 0. The base create runs after these defaults are loaded.
    ''' </summary>
    Protected Overloads Sub Child_Create()
      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_QuantityOrderProperty, 1)
      LoadProperty(_DeliveryDateProperty, Now)
      LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseRequisitionLine).Name, 0))
      MyBase.Child_Create()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The caller supplies AccountType, and it decides which column fills Account. JS, SV and SP
    ''' lines also carry a product in Account2, while JC, JS and SV lines carry a Charge.
    ''' </summary>
    Protected Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As PurchaseLineType, ByVal currencyDetails As Common.CurrencyDetailInfo)
      With edr
        LoadProperty(_IdProperty, .GetInteger("PurchaseRequisitionLineId"))
        LoadProperty(_AccountTypeProperty, AccountType)
        Select Case AccountType
          Case PurchaseLineType.GL
            LoadProperty(_AccountProperty, .GetInteger("AccountId"))
          Case PurchaseLineType.IC
            LoadProperty(_AccountProperty, .GetInteger("ProductId"))
            LoadProperty(_LocationProperty, .GetInteger("LocationId"))
            LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
          Case PurchaseLineType.JC
            LoadProperty(_AccountProperty, .GetInteger("JobId"))
            LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
          Case PurchaseLineType.JS
            LoadProperty(_AccountProperty, .GetInteger("JobId"))
            LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
            LoadProperty(_Account2Property, .GetInteger("ProductId"))
            LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
          Case PurchaseLineType.FA
            LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
          Case PurchaseLineType.SV
            LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
            LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
            LoadProperty(_Account2Property, .GetInteger("ProductId"))
            LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
          Case PurchaseLineType.SP
            LoadProperty(_Account2Property, edr.GetInteger("ProductId"))
            LoadProperty(_AccountProperty, edr.GetInteger("StructuredProductId"))
            LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
            LoadProperty(_PricingMethodProperty, edr.GetEnum(Of PricingMethod)("PricingMethodId"))
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
        End Select

        LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
        LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
        LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
        LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
        LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
        ' The reader's foreign-currency columns fill the cost and tax properties, and only BaseTax
        ' comes from the local "Tax" column.
        LoadProperty(_QuantityOrderProperty, .GetDecimal("Quantity"))
        LoadProperty(_CostExclusiveProperty, .GetDecimal("ForeignCost"))
        LoadProperty(_CostInclusiveProperty, .GetDecimal("ForeignCostIncl"))
        LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
        LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))
        ' The discount percentage is stored to two places, rounding halves away from zero, so
        ' 12.345 becomes 12.35.
        LoadProperty(_DiscountPercentageProperty, System.Math.Round(.GetDecimal("DiscountPercentage"), 2, MidpointRounding.AwayFromZero))
        LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
        LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
        LoadProperty(_BaseTaxProperty, .GetDecimal("Tax"))
        LoadProperty(_NotesProperty, .GetString("Notes"))
        LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
        LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
        LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
        LoadProperty(_StageProperty, .GetInteger("StageId"))

        ' Runs after quantity and costs are loaded, because it reads them. The stored unit cost is
        ' kept when quantity is 0 or when unit times quantity, rounded to the currency's decimals,
        ' equals the line cost. Otherwise the unit cost is derived from cost divided by quantity.
        ' Example: quantity 3, cost 10.00, unit 3.33 with 2 decimals gives 9.99, not 10.00, so the
        ' unit becomes 10/3.
        LoadProperty(_UnitCostExclusiveProperty, If(Quantity = 0 OrElse System.Math.Round(UnitCostExclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostExclusive, UnitCostExclusive, CostExclusive.SafeDivide(Quantity)))
        LoadProperty(_UnitCostInclusiveProperty, If(Quantity = 0 OrElse System.Math.Round(UnitCostInclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostInclusive, UnitCostInclusive, CostInclusive.SafeDivide(Quantity)))
      End With

      ' Extended properties load last, keyed by the Id read above.
      LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseRequisitionLine).Name, Id))
    End Sub

    ''' <summary>
    ''' A line with Account 0 is skipped entirely, so it is neither written nor are its children
    ''' updated.
    ''' </summary>
    Protected Sub OnInsertUpdate(ByVal parent As PurchaseRequisition)
      If Account <> 0 Then
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
          Using cm = ctx.Connection.CreateCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "[cr].[mergePurchaseRequisitionLine]"
            With cm
              ' The id is sent both ways so the procedure can return the generated key for a new
              ' line.
              With .Parameters.AddWithValue("@PurchaseRequisitionLineId", Id)
                .Direction = ParameterDirection.InputOutput
              End With
              .Parameters.AddWithValue("@PurchaseRequisitionId", parent.Id)
              ' Each line type sends its account under its own parameter, mirroring the columns
              ' OnFetch reads. JS and SV also send Charge and the product.
              Select Case AccountType
                Case PurchaseLineType.GL
                  .Parameters.AddWithValue("@AccountId", Account)
                Case PurchaseLineType.IC
                  .Parameters.AddWithValue("@ProductId", Account)
                Case PurchaseLineType.JC
                  .Parameters.AddWithValue("@JobId", Account)
                  .Parameters.AddWithValue("@Charge", Charge)
                Case PurchaseLineType.JS
                  .Parameters.AddWithValue("@JobId", Account)
                  .Parameters.AddWithValue("@ProductId", Account2)
                  .Parameters.AddWithValue("@Charge", Charge)
                Case PurchaseLineType.FA
                  .Parameters.AddWithValue("@FixedAssetId", Account)
                Case PurchaseLineType.SV
                  .Parameters.AddWithValue("@ServiceRequestId", Account)
                  .Parameters.AddWithValue("@ProductId", Account2)
                  .Parameters.AddWithValue("@Charge", Charge)
                Case PurchaseLineType.SP
                  .Parameters.AddWithValue("@StructuredProductId", Account)
                  .Parameters.AddWithValue("@ProductId", Account2)
              End Select
              ' The line type is stored as its integer value.
              .Parameters.AddWithValue("@PurchaseLineTypeId", CInt(AccountType))
              .Parameters.AddWithValue("@LineNo", LineNo)
              .Parameters.AddWithValue("@SourceDocumentId", SourceDocumentId)
              .Parameters.AddWithValue("@SourceDocumentType", SourceDocumentType)
              .Parameters.AddWithValue("@SourceDocumentNumber", SourceDocumentNumber)
              .Parameters.AddWithValue("@SourceLineId", SourceLineId)
              .Parameters.AddWithValue("@Description", Description)
              .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
              .Parameters.AddWithValue("@ProjectId", Project)
              .Parameters.AddWithValue("@LocationId", Location)
              .Parameters.AddWithValue("@PricingMethodId", PricingMethod)
              .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
              .Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
              .Parameters.AddWithValue("@Quantity", Quantity)
              ' Unprefixed amounts are the base-currency values, and the Foreign parameters below
              ' carry the document-currency values that OnFetch reads back.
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
              .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
              .ExecuteNonQuery()

              ' Only a new line takes the returned id; an existing line keeps its own.
              If IsNew Then
                LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@PurchaseRequisitionLineId").Value))
              End If

            End With

            ' Children are saved after the line itself, once its id is final, and while the
            ' connection context is still open.
            FieldManager.UpdateChildren(Me)
          End Using
        End Using
      End If
    End Sub

    ''' <summary>
    ''' Deletes by the line's Id alone; the parent argument is not used.
    ''' </summary>
    Protected Sub OnDeleteSelf(ByVal parent As PurchaseRequisition)
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ctx.Connection.CreateCommand
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[cr].[deletePurchaseRequisitionLine]"
          With cm
            .Parameters.AddWithValue("@PurchaseRequisitionLineId", Id)
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub

#End Region

    ''' <summary>
    ''' After the base clone, all five fulfilment quantities are zeroed so the copy starts
    ''' unfulfilled. The rules are then re-checked in the OnFetch state against the reset values.
    ''' </summary>
    Protected Overrides Sub CloneAsNew()
      MyBase.CloneAsNew()
      LoadProperty(_QuantityBackOrderProperty, 0D)
      LoadProperty(_QuantityDeliverProperty, 0D)
      LoadProperty(_QuantityInvoiceProperty, 0D)
      LoadProperty(_QuantityReturnProperty, 0D)
      LoadProperty(_QuantityCreditProperty, 0D)
      CheckRules(ValidationRuleState.OnFetch)
    End Sub

#End Region

  End Class

End Namespace
