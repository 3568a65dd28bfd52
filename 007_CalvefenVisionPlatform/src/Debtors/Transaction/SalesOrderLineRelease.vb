' Models one sales order line offered for release to picking. It is filled read-only from a data
' reader row, and only the quantity to pick and the selected flag can be edited. Stock figures
' such as required, available and pickable quantity are worked out on each read from the loaded
' quantities, an assembly's manufacturable stock and a running picking total per product and
' location held by the parent SalesOrderLineReleaseList. Changing the quantity to pick pushes its
' effect into that shared total; for a deliverable assembly it instead regenerates the line's
' materials on the root release. Two validation rules keep the flag and the quantity consistent
' and reject invalid picks, and on save only selected lines write through a stored procedure.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Inventory

Namespace Debtors.Transaction
''' <summary>
''' The parent must be a SalesOrderLineReleaseList, because HeaderParent and RootParent cast Parent
''' to that type. The picking-total, variance and materials logic reach the list and its root
''' SalesOrderRelease through them.
''' </summary>
<Serializable()> _
  Public NotInheritable Class SalesOrderLineRelease
    Inherits CalvefenGeneralBusinessBase(Of SalesOrderLineRelease)
    Implements IMaterialsLine

#Region " Business Properties & Methods "

#Region " Properties "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Private _SalesOrderId As Integer
    Public ReadOnly Property SalesOrderId() As Integer
      Get
        Return _SalesOrderId
      End Get
    End Property

    Private _SalesOrderNumber As String
    Public ReadOnly Property SalesOrderNumber() As String
      Get
        Return _SalesOrderNumber
      End Get
    End Property

    Private _SalesOrderReference As String
    Public ReadOnly Property SalesOrderReference() As String
      Get
        Return _SalesOrderReference
      End Get
    End Property

    Private _TransactionDate As DateTime
    Public ReadOnly Property TransactionDate() As DateTime
      Get
        Return _TransactionDate
      End Get
    End Property

    Private _OrderCustomerId As Integer
    Public ReadOnly Property OrderCustomerId() As Integer
      Get
        Return _OrderCustomerId
      End Get
    End Property

    Private _OrderCustomerCode As String
    Public ReadOnly Property OrderCustomerCode() As String
      Get
        Return _OrderCustomerCode
      End Get
    End Property

    Private _OrderCustomerName As String
    Public ReadOnly Property OrderCustomerName() As String
      Get
        Return _OrderCustomerName
      End Get
    End Property

    Private _DeliveryCustomerId As Integer
    Public ReadOnly Property DeliveryCustomerId() As Integer
      Get
        Return _DeliveryCustomerId
      End Get
    End Property

    Private _DeliveryCustomerCode As String
    Public ReadOnly Property DeliveryCustomerCode() As String
      Get
        Return _DeliveryCustomerCode
      End Get
    End Property

    Private _DeliveryCustomerName As String
    Public ReadOnly Property DeliveryCustomerName() As String
      Get
        Return _DeliveryCustomerName
      End Get
    End Property

    Private _DeliveryCustomerGroupCode As String
    Public ReadOnly Property DeliveryCustomerGroupCode() As String
      Get
        Return _DeliveryCustomerGroupCode
      End Get
    End Property

    Private _DeliveryCustomerGroupDescription As String
    Public ReadOnly Property DeliveryCustomerGroupDescription() As String
      Get
        Return _DeliveryCustomerGroupDescription
      End Get
    End Property

    Private _DeliveryCustomerSortCodeCode As String
    Public ReadOnly Property DeliveryCustomerSortCodeCode() As String
      Get
        Return _DeliveryCustomerSortCodeCode
      End Get
    End Property

    Private _DeliveryCustomerSortCodeDescription As String
    Public ReadOnly Property DeliveryCustomerSortCodeDescription() As String
      Get
        Return _DeliveryCustomerSortCodeDescription
      End Get
    End Property

    Private _DeliveryCustomerStopDeliveries As Boolean
    Public ReadOnly Property DeliveryCustomerStopDeliveries() As Boolean
      Get
        Return _DeliveryCustomerStopDeliveries
      End Get
    End Property

    Private _InvoiceCustomerId As Integer
    Public ReadOnly Property InvoiceCustomerId() As Integer
      Get
        Return _InvoiceCustomerId
      End Get
    End Property

    Private _InvoiceCustomerCode As String
    Public ReadOnly Property InvoiceCustomerCode() As String
      Get
        Return _InvoiceCustomerCode
      End Get
    End Property

    Private _InvoiceCustomerName As String
    Public ReadOnly Property InvoiceCustomerName() As String
      Get
        Return _InvoiceCustomerName
      End Get
    End Property


    Private _DeliveryInstructions As String
    Public ReadOnly Property DeliveryInstructions() As String
      Get
        Return _DeliveryInstructions
      End Get
    End Property

    Private _DeliveryMethodCode As String
    Public ReadOnly Property DeliveryMethodCode() As String
      Get
        Return _DeliveryMethodCode
      End Get
    End Property

    Private _DeliveryMethodDescription As String
    Public ReadOnly Property DeliveryMethodDescription() As String
      Get
        Return _DeliveryMethodDescription
      End Get
    End Property

    ''' <summary>
    ''' Set in Child_Fetch to today's date plus the method's cut-off time of day. It stays Nothing
    ''' when the column is null.
    ''' </summary>
    Private _DeliveryMethodCutOffTime As DateTime?
    Public ReadOnly Property DeliveryMethodCutOffTime() As DateTime?
      Get
        Return _DeliveryMethodCutOffTime
      End Get
    End Property


    ''' <summary>
    ''' Returns Id unchanged. DoInsertUpdate passes it as the line key to the stored procedure.
    ''' </summary>
    Public ReadOnly Property SalesOrderLineId() As Integer
      Get
        Return Id
      End Get
    End Property

    Private _ProductId As Integer
    Public ReadOnly Property ProductId() As Integer
      Get
        Return _ProductId
      End Get
    End Property

    Private _AssemblyId As Integer?
    Public ReadOnly Property AssemblyId() As Integer?
      Get
        Return _AssemblyId
      End Get
    End Property

    Private _ProductCode As String
    Public ReadOnly Property ProductCode() As String
      Get
        Return _ProductCode
      End Get
    End Property

    Private _IsDiminishingStock As Boolean
    Public ReadOnly Property IsDiminishingStock() As Boolean
      Get
        Return _IsDiminishingStock
      End Get
    End Property

    Private _AllowNegativeStock As Boolean
    Public ReadOnly Property AllowNegativeStock() As Boolean
      Get
        Return _AllowNegativeStock
      End Get
    End Property

    Private _ProductDescription As String
    Public ReadOnly Property ProductDescription() As String
      Get
        Return _ProductDescription
      End Get
    End Property

    Private _ProductGroupCode As String
    Public ReadOnly Property ProductGroupCode() As String
      Get
        Return _ProductGroupCode
      End Get
    End Property

    Private _ProductGroupDescription As String
    Public ReadOnly Property ProductGroupDescription() As String
      Get
        Return _ProductGroupDescription
      End Get
    End Property

    Private _ProductSortCodeCode As String
    Public ReadOnly Property ProductSortCodeCode() As String
      Get
        Return _ProductSortCodeCode
      End Get
    End Property

    Private _ProductSortCodeDescription As String
    Public ReadOnly Property ProductSortCodeDescription() As String
      Get
        Return _ProductSortCodeDescription
      End Get
    End Property

    Private _IsDeliverableAssembly As Boolean
    Public ReadOnly Property IsDeliverableAssembly() As Boolean
      Get
        Return _IsDeliverableAssembly
      End Get
    End Property

    Private _UnitOfMeasureId As Integer
    Public ReadOnly Property UnitOfMeasureId() As Integer
      Get
        Return _UnitOfMeasureId
      End Get
    End Property

    Private _UnitOfMeasureCode As String
    Public ReadOnly Property UnitOfMeasureCode() As String
      Get
        Return _UnitOfMeasureCode
      End Get
    End Property

    Private _UnitOfMeasureDescription As String
    Public ReadOnly Property UnitOfMeasureDescription() As String
      Get
        Return _UnitOfMeasureDescription
      End Get
    End Property

    Private _LocationId As Integer
    Public ReadOnly Property LocationId() As Integer
      Get
        Return _LocationId
      End Get
    End Property

    Private _LocationCode As String
    Public ReadOnly Property LocationCode() As String
      Get
        Return _LocationCode
      End Get
    End Property

    Private _LocationDescription As String
    Public ReadOnly Property LocationDescription() As String
      Get
        Return _LocationDescription
      End Get
    End Property

    Private _ProductLocationBin As String
    Public ReadOnly Property ProductLocationBin() As String
      Get
        Return _ProductLocationBin
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String
      Get
        Return _Description
      End Get
    End Property

    Private _DeliveryDate As DateTime
    Public ReadOnly Property DeliveryDate() As DateTime
      Get
        Return _DeliveryDate
      End Get
    End Property

    Private _Priority As Boolean
    Public ReadOnly Property Priority() As Boolean
      Get
        Return _Priority
      End Get
    End Property

    Private _AnalysisCodeCode As String
    Public ReadOnly Property AnalysisCodeCode() As String
      Get
        Return _AnalysisCodeCode
      End Get
    End Property

    Private _AnalysisCodeDescription As String
    Public ReadOnly Property AnalysisCodeDescription() As String
      Get
        Return _AnalysisCodeDescription
      End Get
    End Property

    Private _SalesRepresentativeCode As String
    Public ReadOnly Property SalesRepresentativeCode() As String
      Get
        Return _SalesRepresentativeCode
      End Get
    End Property

    Private _SalesRepresentativeName As String
    Public ReadOnly Property SalesRepresentativeName() As String
      Get
        Return _SalesRepresentativeName
      End Get
    End Property


    Private _ProjectCode As String
    Public ReadOnly Property ProjectCode() As String
      Get
        Return _ProjectCode
      End Get
    End Property

    Private _ProjectDescription As String
    Public ReadOnly Property ProjectDescription() As String
      Get
        Return _ProjectDescription
      End Get
    End Property

    Private _Notes As String
    Public ReadOnly Property Notes() As String
      Get
        Return _Notes
      End Get
    End Property

    Private _QuantityOrdered As Decimal
    Public ReadOnly Property QuantityOrdered() As Decimal
      Get
        Return _QuantityOrdered
      End Get
    End Property

    ''' <summary>
    ''' Child_Fetch stores delivered minus returned here, and invoiced minus credited in
    ''' _QuantityNetInvoiced, so returns and credits reduce the net figures.
    ''' </summary>
    Private _QuantityNetDelivered As Decimal
    Public ReadOnly Property QuantityNetDelivered() As Decimal
      Get
        Return _QuantityNetDelivered
      End Get
    End Property

    Private _QuantityNetInvoiced As Decimal
    Public ReadOnly Property QuantityNetInvoiced() As Decimal
      Get
        Return _QuantityNetInvoiced
      End Get
    End Property


    ''' <summary>
    ''' Outstanding quantity not yet covered by a delivery, an active pick or, for a back-to-back
    ''' purchase order, a back order. Example: ordered 10, net delivered 3, on pick 3 and
    ''' back-to-back back order 2 gives 10 - 3 - 3 - 2 = 2. Without back-to-back, the back order is
    ''' ignored and the result is 4.
    ''' </summary>
    Public ReadOnly Property QuantityRequired() As Decimal
      Get
        Return Me.QuantityOrdered - Me.QuantityNetDelivered - Me.QuantityOnPick - If(Me.PurchaseOrderIsBackToBack, Me.QuantityBackOrdered, 0)
      End Get
    End Property

    ''' <summary>
    ''' The lesser of required and available. Required is returned outright when negative stock is
    ''' allowed or no availability is computed (stock that is not diminishing). Example: required 5,
    ''' available 3 gives 3; required 2, available 3 gives 2.
    ''' </summary>
    Public ReadOnly Property QuantityCanPick() As Decimal
      Get
        Return If(AllowNegativeStock OrElse Not QuantityAvailable.HasValue OrElse QuantityRequired < QuantityAvailable.Value, QuantityRequired, QuantityAvailable.Value)
      End Get
    End Property

    Private _QuantityAllocated As Decimal
    ''' <summary>
    ''' For a deliverable assembly, the on-pick quantity is added. QuantityAvailable then subtracts
    ''' picking, picked and packed again, so for an assembly only the stored allocation remains in
    ''' that sum.
    ''' </summary>
    Public ReadOnly Property QuantityAllocated() As Decimal
      Get
        Return If(IsDeliverableAssembly, _QuantityAllocated + QuantityOnPick, _QuantityAllocated)
      End Get
    End Property

    Private _QuantityBackOrdered As Decimal
    Public ReadOnly Property QuantityBackOrdered() As Decimal
      Get
        Return _QuantityBackOrdered
      End Get
    End Property

    Private _QuantityPicking As Decimal
    Public ReadOnly Property QuantityPicking() As Decimal
      Get
        Return _QuantityPicking
      End Get
    End Property

    Private _QuantityPicked As Decimal
    Public ReadOnly Property QuantityPicked() As Decimal
      Get
        Return _QuantityPicked
      End Get
    End Property

    Private _QuantityPacked As Decimal
    Public ReadOnly Property QuantityPacked() As Decimal
      Get
        Return _QuantityPacked
      End Get
    End Property

    ''' <summary>
    ''' Total already on an active pick at any stage, subtracted by QuantityRequired.
    ''' </summary>
    Public ReadOnly Property QuantityOnPick() As Decimal
      Get
        Return QuantityPicking + QuantityPicked + QuantityPacked
      End Get
    End Property

    ''' <summary>
    ''' Converts the base manufacturable quantity into this line's unit and rounds down to whole
    ''' units. Example: base 25 with factor 12 gives Floor(2.083) = 2. It is Nothing for lines that
    ''' are not deliverable assemblies.
    ''' </summary>
    Public ReadOnly Property QuantityManufacturable() As Decimal?
      Get
        Return If(Me.IsDeliverableAssembly, CType(Math.Floor(Me.BaseQuantityManufacturable.GetValueOrDefault() / Me.UnitOfMeasureFactor), Decimal?), Nothing)
      End Get
    End Property

    ''' <summary>
    ''' Not cached: each read calls ProductLocationDetailInfo with the assembly, the location and
    ''' the header's quantity variance for that location. This means the result follows changes in
    ''' the parent list.
    ''' </summary>
    Public ReadOnly Property BaseQuantityManufacturable() As Decimal?
      Get
        Return If(Me.IsDeliverableAssembly, CType(ProductLocationDetailInfo.GetStockManufacturableWithVariance(Me.AssemblyId.GetValueOrDefault(), Me.LocationId, Me.HeaderParent.GetProductQuantityVariance(Me.LocationId)), Decimal?), Nothing)
      End Get
    End Property

    Private _QuantityOnHand As Decimal?
    Public ReadOnly Property QuantityOnHand() As Decimal?
      Get
        Return _QuantityOnHand
      End Get
    End Property

    Private _BaseQuantityOnHand As Decimal?
    Public ReadOnly Property BaseQuantityOnHand() As Decimal?
      Get
        Return _BaseQuantityOnHand
      End Get
    End Property

    ''' <summary>
    ''' Only diminishing stock gets a value; otherwise Nothing. The sum is on hand (0 for an
    ''' assembly), plus allocation, minus this line's picking, picked and packed, plus
    ''' manufacturable, minus the header's picking total for the product and location divided by the
    ''' factor. It is rounded to 4 places. Example: on hand 20, allocated 4, packed 2, picking total
    ''' 24, factor 12 gives 20 + 4 - 2 - 2 = 20.
    ''' </summary>
    Public ReadOnly Property QuantityAvailable() As Decimal?
      Get
        Return If(Me.IsDiminishingStock, CType(Decimal.Round((If(Me.IsDeliverableAssembly, 0, Me.QuantityOnHand.Value) + Me.QuantityAllocated - Me.QuantityPicking - Me.QuantityPicked - Me.QuantityPacked + Me.QuantityManufacturable.GetValueOrDefault() - (Me.HeaderParent.GetPickingTotal(Me.ProductId, Me.LocationId) / Me.UnitOfMeasureFactor)), 4, MidpointRounding.AwayFromZero), Decimal?), Nothing)
      End Get
    End Property


    Private _ReserveDate As DateTime?
    Public ReadOnly Property ReserveDate() As DateTime?
      Get
        Return _ReserveDate
      End Get
    End Property


    Private _PurchaseOrderIsBackToBack As Boolean
    Public ReadOnly Property PurchaseOrderIsBackToBack() As Boolean
      Get
        Return _PurchaseOrderIsBackToBack
      End Get
    End Property

    Private _PurchaseOrderId As Integer
    Public ReadOnly Property PurchaseOrderId() As Integer
      Get
        Return _PurchaseOrderId
      End Get
    End Property

    Private _PurchaseOrderNumber As String
    Public ReadOnly Property PurchaseOrderNumber() As String
      Get
        Return _PurchaseOrderNumber
      End Get
    End Property

    Private _PurchaseDeliveryDate As DateTime?
    Public ReadOnly Property PurchaseDeliveryDate() As DateTime?
      Get
        Return _PurchaseDeliveryDate
      End Get
    End Property

    ''' <summary>
    ''' Divisor shared by QuantityManufacturable, QuantityAvailable, UpdatePickingTotals and
    ''' MaterialBaseQuantityManufacture to move between base quantities and this line's unit.
    ''' </summary>
    Private _UnitOfMeasureFactor As Decimal
    Public ReadOnly Property UnitOfMeasureFactor() As Decimal
      Get
        Return _UnitOfMeasureFactor
      End Get
    End Property

    ''' <summary>
    ''' Registered as a CSLA managed property so that SetProperty and LoadProperty, and the rules
    ''' added in AddBusinessRules, apply to it.
    ''' </summary>
    Private Shared ReadOnly _QuantityToPickProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityToPick)
    <Validation.PositiveRange()> _
    Public Property QuantityToPick() As Decimal
      Get
        Return GetProperty(_QuantityToPickProperty)
      End Get
      Set(ByVal value As Decimal)
        OnSetQuantityToPick(value)
      End Set
    End Property

    ''' <summary>
    ''' How much this line has already added to the header's picking total on the non-assembly path.
    ''' Each update adds only the change since the last one, so repeated edits do not pile up.
    ''' </summary>
    Private _quantityUpdatePickingTotal As New Decimal

    ''' <summary>
    ''' Totals are adjusted with the unrounded value before the property is stored. The stored value
    ''' is rounded to 4 places, midpoint away from zero, e.g. 1.23455 becomes 1.2346. SetProperty
    ''' marks the object dirty and runs the validation rules.
    ''' </summary>
    Private Sub OnSetQuantityToPick(ByVal value As Decimal)
      UpdatePickingTotals(value)
      SetProperty(_QuantityToPickProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
    End Sub

    ''' <summary>
    ''' Used from inside the rules. LoadProperty stores the value without running rules again, so
    ''' SelectedChanged can set a quantity without re-entering validation, while the picking totals
    ''' are still kept in step.
    ''' </summary>
    Private Sub OnLoadQuantityToPick(ByVal value As Decimal)
      UpdatePickingTotals(value)
      LoadProperty(_QuantityToPickProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
    End Sub

    ''' <summary>
    ''' Keeps the shared picking totals in step with a new quantity to pick, using one of two paths:
    ''' materials for a deliverable assembly, or the excess over free allocation for any other line.
    ''' </summary>
    Friend Sub UpdatePickingTotals(ByVal value As Decimal)
      If Me.IsDeliverableAssembly Then
        ' Materials of every line are first taken out of the totals. After this line's materials
        ' are cleared and regenerated for value divided by the factor, every material is added
        ' back. The net effect is that other lines' materials are unchanged and this line's old
        ' materials are replaced by its new ones.
        CType(Me.RootParent.Materials, ManufactureMaterialLineList).ToList().ForEach(Sub(obj)
                                                                                       Me.HeaderParent.UpdatePickingTotal(obj.Product, obj.Location, -obj.Quantity)
                                                                                     End Sub)
        Me.RootParent.Materials.ClearMaterials(Me.Id)
        Me.RootParent.Materials.GenerateMaterials(Me, -1, False, value / Me.UnitOfMeasureFactor)

        CType(Me.RootParent.Materials, ManufactureMaterialLineList).ToList().ForEach(Sub(obj)
                                                                                       Me.HeaderParent.UpdatePickingTotal(obj.Product, obj.Location, obj.Quantity)
                                                                                     End Sub)
      Else
        ' Only the part of the pick beyond free allocation (allocation minus picking, picked and
        ' packed) counts against the total. Example: allocated 5, packed 1 gives free 4. A value
        ' of 7 gives 3; if 1 was added before, the difference is 2 and the total rises by 2. A
        ' value of 3 gives 0 and removes that 3 again.
        Dim quantityAlreadyAllocated = If(value < Me.QuantityAllocated - Me.QuantityPicking - Me.QuantityPicked - Me.QuantityPacked, 0, value - (Me.QuantityAllocated - Me.QuantityPicking - Me.QuantityPicked - Me.QuantityPacked))
        Dim pickingDifference As Decimal = quantityAlreadyAllocated - Me._quantityUpdatePickingTotal
        Me._quantityUpdatePickingTotal += pickingDifference
        If pickingDifference <> 0 Then Me.HeaderParent.UpdatePickingTotal(Me.ProductId, Me.LocationId, pickingDifference)
      End If
    End Sub


    ''' <summary>
    ''' Editable flag that marks the line for release. ValidateQuantityToPick and SelectedChanged
    ''' keep it in line with QuantityToPick.
    ''' </summary>
    Private Shared ReadOnly _SelectedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Selected)
    Public Property Selected() As Boolean
      Get
        Return GetProperty(_SelectedProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_SelectedProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' True if the line is already selected, its stock is not diminishing, or negative stock is
    ''' allowed. Otherwise there must be nothing picking or picked, and QuantityCanPick must be
    ''' above 0, or must cover all of QuantityRequired when the root requires lines to be picked in
    ''' full. Example: can pick 3 of 5 passes normally but fails in full-pick mode.
    ''' </summary>
    Public Function CanSelect() As Boolean
      Return If(Me.Selected OrElse Not Me.IsDiminishingStock OrElse Me.AllowNegativeStock, True, If(Me.QuantityPicking = 0 AndAlso Me.QuantityPicked = 0 AndAlso Not Me.RootParent?.FullyPickLinesOnly AndAlso Me.QuantityCanPick > 0, True, If(Me.QuantityPicking = 0 AndAlso Me.QuantityPicked = 0 AndAlso Me.RootParent?.FullyPickLinesOnly AndAlso Me.QuantityCanPick >= Me.QuantityRequired, True, False)))
    End Function

    Private _Index As Integer
    Public ReadOnly Property Index() As Integer
      Get
        Return _Index
      End Get
    End Property

    ''' <summary>
    ''' The root release that owns the list. It is Nothing while the line has no parent.
    ''' </summary>
    Private ReadOnly Property RootParent() As SalesOrderRelease
      Get
        Return If(Me.Parent Is Nothing, Nothing, CType(Parent, SalesOrderLineReleaseList).RootParent)
      End Get
    End Property

    ''' <summary>
    ''' Parent list that holds the shared picking totals and quantity variances. It is Nothing while
    ''' the line has no parent.
    ''' </summary>
    Private ReadOnly Property HeaderParent() As SalesOrderLineReleaseList
      Get
        Return If(Me.Parent Is Nothing, Nothing, CType(Parent, SalesOrderLineReleaseList))
      End Get
    End Property

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' QuantityToPick's rule keeps Selected in step and applies the pick checks. Selected's rule
      ' fills in or clears the quantity.
      ValidationRules.AddRule(Of SalesOrderLineRelease)(AddressOf ValidateQuantityToPick, _QuantityToPickProperty)
      ValidationRules.AddRule(Of SalesOrderLineRelease)(AddressOf SelectedChanged, _SelectedProperty)
      ' A change to Selected also reruns the rules for QuantityToPick, so the pick checks follow a
      ' toggle of the flag.
      ValidationRules.AddDependentProperty(_SelectedProperty, _QuantityToPickProperty)
    End Sub

    ''' <summary>
    ''' Fills in a quantity when a line is selected with none, and zeroes it when a line with a
    ''' quantity is deselected. Both use OnLoadQuantityToPick, so the picking totals move without
    ''' running the rules again.
    ''' </summary>
    Private Shared Function SelectedChanged(ByVal target As SalesOrderLineRelease, _
                                           ByVal e As RuleArgs) As Boolean
      ' Does nothing unless the target's RuleState is None.
      If target.RuleState <> Validation.ValidationRuleState.None Then Return True

      If target.QuantityToPick = 0 AndAlso target.Selected Then
        ' In full-pick mode the default is the whole required quantity if it can all be picked, or
        ' else 0. Otherwise it is whatever can be picked. Example: required 5, can pick 3 gives 0
        ' in full-pick mode and 3 otherwise.
        target.OnLoadQuantityToPick(If(target.RootParent?.FullyPickLinesOnly, If(target.QuantityCanPick >= target.QuantityRequired, target.QuantityRequired, 0), target.QuantityCanPick))
      ElseIf target.QuantityToPick > 0 And Not target.Selected Then
        target.OnLoadQuantityToPick(0)
      End If


      Return True
    End Function

    ''' <summary>
    ''' Checks the quantity to pick, returning False with a description at the first check that
    ''' fails. The checks run in order: stop deliveries, active pick, over required, full-pick
    ''' mismatch, stock.
    ''' </summary>
    Private Shared Function ValidateQuantityToPick(ByVal target As SalesOrderLineRelease, _
                                                   ByVal e As RuleArgs) As Boolean
      ' Keeps the flag in step with the quantity: 0 deselects and a positive quantity selects.
      ' LoadProperty is used so this does not set off SelectedChanged.
      If target.QuantityToPick = 0 AndAlso target.Selected Then
        target.LoadProperty(_SelectedProperty, False)
      ElseIf target.QuantityToPick > 0 And Not target.Selected Then
        target.LoadProperty(_SelectedProperty, True)
      End If

      ' An unselected line always passes.
      If target.Selected Then
        If target.RootParent?.EnforceStopDelivery AndAlso target.DeliveryCustomerStopDeliveries Then
          e.Description = "Cannot pick this line as the delivery customer is on stop deliveries."
          Return False
        End If

        ' A line with quantity still picking or picked cannot take a new pick. Packed quantity
        ' does not block it.
        If target.QuantityPicking <> 0 OrElse target.QuantityPicked <> 0 Then
          e.Description = "Cannot pick this line as there is an active sales pick line that has not been packed."
          Return False
        End If

        If target.QuantityToPick > target.QuantityRequired Then
          e.Description = "Quantity to pick cannot be greater than the quantity required."
          Return False
        End If

        ' In full-pick mode a partial pick is rejected even when it is below required. Example:
        ' required 5, to pick 3 fails here.
        If target.RootParent?.FullyPickLinesOnly AndAlso target.QuantityToPick <> target.QuantityRequired Then
          e.Description = "If selected to pick, quantity to pick must be equal to quantity required."
          Return False
        End If

        ' Stock limits apply only to diminishing stock without negative stock allowed. A Nothing
        ' BaseQuantityOnHand makes the sum Nothing, and the If below does not treat that as true.
        If target.IsDiminishingStock AndAlso Not target.AllowNegativeStock Then
          Dim newBaseQuantityOnHand = target.BaseQuantityOnHand + target.QuantityManufacturable.GetValueOrDefault()
          ' The header total already includes this line's contribution, added by
          ' UpdatePickingTotals when the quantity was set, so the quantity to pick is not
          ' subtracted again here.
          Dim pickingTotal = target.HeaderParent.GetPickingTotal(target.ProductId, target.LocationId)
          Dim newBaseQuantityAvailable = newBaseQuantityOnHand - pickingTotal

          If newBaseQuantityAvailable < 0 Then
            If target.IsDeliverableAssembly Then
              ' For an assembly, a shortfall is reported only through this line's first material
              ' line that has broken rules. If no such line exists, the check falls through to the
              ' final Return True.
              Dim materialLine = target.RootParent.Materials.FirstOrDefault(Function(obj) obj.TransactionLineId = target.Id AndAlso obj.BrokenRulesCollection.Any())
              If materialLine IsNot Nothing Then
                Dim ruls = materialLine.GetAllBrokenRules().ToList()
                ' Rules are ordered by Severity and the first is taken. Its severity is copied
                ' onto this rule's result.
                Dim brokenRule = ruls.OrderBy(Function(rul) rul.Severity).FirstOrDefault()

                If brokenRule IsNot Nothing Then
                  e.Severity = brokenRule.Severity
                  e.Description = "Assembly materials require your attention"
                  Return False
                End If
                Return True
              End If
            Else
              e.Description = "Not enough stock available to pick."
              Return False
            End If
          End If
        End If
      End If

      Return True
    End Function

#End Region

#Region " IMaterialsLine Interface Implementation "

    ''' <summary>
    ''' These private members present the line to the materials list through IMaterialsLine.
    ''' UpdatePickingTotals passes Me to GenerateMaterials, which can read them.
    ''' </summary>
    Private ReadOnly Property TransactionLineId() As Integer Implements IMaterialsLine.Id
      Get
        Return Me.Id
      End Get
    End Property

    ''' <summary>
    ''' The row position given at fetch serves as the material line number.
    ''' </summary>
    Private ReadOnly Property MaterialLineNo() As Integer Implements IMaterialsLine.LineNo
      Get
        Return Me.Index
      End Get
    End Property

    Private ReadOnly Property MaterialAssembly() As Integer Implements IMaterialsLine.Assembly
      Get
        ' A line without an assembly reports 0.
        Return Me.AssemblyId.GetValueOrDefault()
      End Get
    End Property

    Private ReadOnly Property MaterialLocation() As Integer Implements IMaterialsLine.Location
      Get
        Return Me.LocationId
      End Get
    End Property

    Private ReadOnly Property MaterialAccount() As Integer Implements IMaterialsLine.Account
      Get
        Return Me.ProductId
      End Get
    End Property

    Private ReadOnly Property MaterialQuantity() As Decimal Implements IMaterialsLine.Quantity
      Get
        Return Me.QuantityToPick
      End Get
    End Property
    Private ReadOnly Property TransactionDescription() As String Implements IMaterialsLine.Description
      Get
        Return Me.ProductDescription
      End Get
    End Property

    Private ReadOnly Property UomFactor() As Decimal Implements IMaterialsLine.UnitOfMeasureFactor
      Get
        Return Me.UnitOfMeasureFactor
      End Get
    End Property

    ''' <summary>
    ''' The quantity to pick in base terms, rounded down. Example: to pick 30 with factor 12 gives
    ''' Floor(2.5) = 2.
    ''' </summary>
    Private ReadOnly Property MaterialBaseQuantityManufacture() As Decimal Implements IMaterialsLine.BaseQuantityManufacture
      Get
        Return Math.Floor(Me.QuantityToPick / Me.UnitOfMeasureFactor)
      End Get
    End Property

    Private ReadOnly Property ParentTransactionType() As TransactionType Implements IMaterialsLine.ParentTransactionType
      Get
        Return TransactionType.SalesOrder
      End Get
    End Property

#End Region

#Region " Authorisation Rules "

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      ' Particular authorisation roles could be set here

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Contructors"

    ''' <summary>
    ''' Private, so instances come from GetObject through the data portal.
    ''' </summary>
    Private Sub New()
      '
      ' Require use of factory methods
      '
      Me.DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access & Factory Methods "

    ''' <summary>
    ''' FetchChild passes the reader and index on to Child_Fetch. The reader must already be on the
    ''' row for this line.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, byVal index As Integer) As SalesOrderLineRelease
      Return DataPortal.FetchChild(Of SalesOrderLineRelease)(dr, index)
    End Function

    ''' <summary>
    ''' Copies one row into the fields. Index is the row's position supplied by the caller.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, byVal index As Integer)
      With edr
        _SalesOrderId = .GetInteger("SalesOrderId")
        _SalesOrderNumber = .GetString("SalesOrderNumber")
        _SalesOrderReference = .GetString("Reference")
        _TransactionDate = .GetDateTime("TransactionDate")
        _OrderCustomerId = .GetInteger("OrderCustomerId")
        _OrderCustomerCode = .GetString("OrderCustomerCode")
        _OrderCustomerName = .GetString("OrderCustomerName")
        _DeliveryCustomerId = .GetInteger("DeliveryCustomerId")
        _DeliveryCustomerCode = .GetString("DeliveryCustomerCode")
        _DeliveryCustomerName = .GetString("DeliveryCustomerName")
        _DeliveryCustomerGroupCode = .GetString("DeliveryCustomerGroupCode")
        _DeliveryCustomerGroupDescription = .GetString("DeliveryCustomerGroupDescription")
        _DeliveryCustomerSortCodeCode = .GetString("DeliveryCustomerSortCodeCode")
        _DeliveryCustomerSortCodeDescription = .GetString("DeliveryCustomerSortCodeDescription")
        _DeliveryCustomerStopDeliveries = .GetBoolean("DeliveryCustomerStopDeliveries")
        _InvoiceCustomerId = .GetInteger("InvoiceCustomerId")
        _InvoiceCustomerCode = .GetString("InvoiceCustomerCode")
        _InvoiceCustomerName = .GetString("InvoiceCustomerName")

        _DeliveryInstructions = .GetString("DeliveryInstructions")
        _DeliveryMethodCode = .GetString("DeliveryMethodCode")
        _DeliveryMethodDescription = .GetString("DeliveryMethodDescription")
        ' The cut-off is only a time of day in the row. It is anchored to the current date, and
        ' left Nothing when the column is null.
        If edr.GetNullableTimeSpan("DeliveryMethodCutOffTime").HasValue Then _DeliveryMethodCutOffTime = Date.Today.Add(edr.GetNullableTimeSpan("DeliveryMethodCutOffTime").GetValueOrDefault())

        _Id = .GetInteger("SalesOrderLineId")
        _ProductId = .GetInteger("ProductId")
        _AssemblyId = .GetNullableInteger("AssemblyId")
        _ProductCode = .GetString("ProductCode")
        _ProductDescription = .GetString("ProductDescription")
        _IsDiminishingStock = .GetBoolean("IsDiminishingStock")
        _AllowNegativeStock = .GetBoolean("AllowNegativeStock")
        _ProductGroupCode = .GetString("ProductGroupCode")
        _ProductGroupDescription = .GetString("ProductGroupDescription")
        _ProductSortCodeCode = .GetString("ProductSortCodeCode")
        _ProductSortCodeDescription = .GetString("ProductSortCodeDescription")
        _IsDeliverableAssembly = .GetBoolean("IsDeliverableAssembly")
        _LocationId = .GetInteger("LocationId")
        _LocationCode = .GetString("LocationCode")
        _LocationDescription = .GetString("LocationDescription")
        _ProductLocationBin = .GetString("BinNo")
        _UnitOfMeasureId = .GetInteger("UnitOfMeasureId")
        _UnitOfMeasureCode = .GetString("UnitOfMeasureCode")
        _UnitOfMeasureDescription = .GetString("UnitOfMeasureDescription")
        _Description = .GetString("Description")
        _DeliveryDate = .GetDateTime("DeliveryDate")
        _Priority = .GetBoolean("Priority")
        _AnalysisCodeCode = .GetString("AnalysisCodeCode")
        _AnalysisCodeDescription = .GetString("AnalysisCodeDescription")
        _SalesRepresentativeCode = .GetString("SalesRepresentativeCode")
        _SalesRepresentativeName = .GetString("SalesRepresentativeName")
        _ProjectCode = .GetString("ProjectCode")
        _ProjectDescription = .GetString("ProjectDescription")
        _Notes = .GetString("Notes")

        _Index = index

        _QuantityOrdered = .GetDecimal("QuantityOrdered")
        _QuantityNetDelivered = .GetDecimal("QuantityDelivered") - .GetDecimal("QuantityReturned")
        _QuantityNetInvoiced = .GetDecimal("QuantityInvoiced") - .GetDecimal("QuantityCredited")
        _QuantityAllocated = .GetDecimal("QuantityAllocated")
        _QuantityBackOrdered = .GetDecimal("QuantityBackOrdered")
        _QuantityPicking = .GetDecimal("QuantityPicking")
        _QuantityPicked = .GetDecimal("QuantityPicked")
        _QuantityPacked = .GetDecimal("QuantityPacked")
        _QuantityOnHand = .GetNullableDecimal("QuantityOnHand")
        _BaseQuantityOnHand = .GetNullableDecimal("BaseQuantityOnHand")
        _UnitOfMeasureFactor = .GetDecimal("UnitOfMeasureFactor")
        _ReserveDate = .GetNullableDateTime("ReserveDate")

        _PurchaseOrderIsBackToBack = .GetBoolean("PurchaseOrderIsBackToBack")
        _PurchaseOrderId = .GetInteger("PurchaseOrderId")
        _PurchaseOrderNumber = .GetString("PurchaseOrderNumber")
        _PurchaseDeliveryDate = .GetNullableDateTime("PurchaseDeliveryDate")

        ' Loaded directly rather than through OnLoadQuantityToPick, so fetching does not change
        ' the header's picking totals.
        Me.LoadProperty(_QuantityToPickProperty, .GetDecimal("QuantityToPick"))
        Me.LoadProperty(_SelectedProperty, .GetBoolean("Selected"))

        ' A row that arrives already selected is marked dirty, so a save of the parent list
        ' reaches Child_Update and DoInsertUpdate for it.
        If Me.Selected Then Me.MarkDirty()

      End With
    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate, so new and existing lines are written the same way.
    ''' </summary>
    Private Shadows Sub Child_Insert()
      DoInsertUpdate()
    End Sub

    Private Shadows Sub Child_Update()
      DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Writes the release of this line through the stored procedure, using the current user and the
    ''' quantity to pick.
    ''' </summary>
    Private Sub DoInsertUpdate()
      ' Unselected lines write nothing, so the @Selected value passed below is True whenever the
      ' command runs.
      If Not Me.Selected Then Exit Sub

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[addSalesOrderLineBatchRelease]"

          With cmd
            .Parameters.AddWithValue("@SalesOrderLineId", Me.SalesOrderLineId)
            .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal().UserId)
            .Parameters.AddWithValue("@Selected", Me.Selected)
            .Parameters.AddWithValue("@QuantityToPick", Me.QuantityToPick)
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub

#End Region

#End Region

  End Class
End Namespace
