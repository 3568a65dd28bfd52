' Represents one supplier's header in a purchase order suggestion, optionally split per location,
' and owns the list of suggested order lines that all of its totals and flags are computed from.
' It is loaded as a CSLA child, either from a data reader row or from cached supplier and location
' details, and its line list always starts empty. Bulk line changes switch off list change events
' and then raise a single property change, which re-runs the supplier and minimum order rules.
' Those rules, together with security and line selection, decide whether
' GenerateOrderReadyToProcess may build a PurchaseOrder from the selected lines. On save, children
' are written only when all or some lines are selected.
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction
  <Serializable()> _
  Public NotInheritable Class PurchaseOrderHeaderSuggest
    Inherits CalvefenGeneralBusinessBase(Of PurchaseOrderHeaderSuggest)


#Region " Business Properties & Methods "

    ''' <summary>
    ''' Set from the reader's "Id" column, or from GetNextId when the header is built from a
    ''' supplier and location.
    ''' </summary>
    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

#Region " Supplier Properties "

    Private _SupplierId As Integer
    Private _SupplierCode As String
    Private _SupplierName As String

    ''' <summary>
    ''' Returns the Base Currency Details Object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo
      Get
        ' Read from the current user default manager on every call rather than stored on the
        ' object.
        Return UserDefaultManager.GetManager().CM.Currency
      End Get
    End Property

    ''' <summary>
    ''' Returns the Id of the Supplier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SupplierId() As Integer
      Get
        Return _SupplierId
      End Get
    End Property

    ''' <summary>
    ''' Returns the Supplier Code (currently stored as a string)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SupplierCode() As String
      Get
        Return _SupplierCode
      End Get
    End Property

    ''' <summary>
    ''' Returns the Supplier name (currently stored as a string)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SupplierName() As String
      Get
        Return _SupplierName
      End Get
    End Property

    ''' <summary>
    ''' Returns the Supplier Details Object for the selected Supplier Code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SupplierDetails() As SupplierDetailInfo
      Get
        ' Looked up in DetailInfoCache by SupplierId on every call, so the rules and base totals
        ' see the cached supplier, not the minimum values copied in at fetch.
        Return DetailInfoCache.GetCache().GetObject(Of SupplierDetailInfo)(SupplierId)
      End Get
    End Property

#End Region

#Region " Supplier Group "

    Private _SupplierGroupCode As String
    Private _SupplierGroupDescription As String

    Public ReadOnly Property SupplierGroupCode() As String
      Get
        Return _SupplierGroupCode
      End Get
    End Property


    Public ReadOnly Property SupplierGroupDescription() As String
      Get
        Return _SupplierGroupDescription
      End Get
    End Property


#End Region

#Region " Supplier Sort Code "

    Private _SupplierSortCodeCode As String
    Private _SupplierSortCodeDescription As String

    Public ReadOnly Property SupplierSortCodeCode() As String
      Get
        Return _SupplierSortCodeCode
      End Get
    End Property


    Public ReadOnly Property SupplierSortCodeDescription() As String
      Get
        Return _SupplierSortCodeDescription
      End Get
    End Property


#End Region

#Region " Location Code/Description "

    Private _LocationId As Integer
    Private _LocationCode As String
    Private _LocationDescription As String

    ''' <summary>
    ''' Friend, and 0 when the header covers all locations.
    ''' </summary>
    Friend ReadOnly Property LocationId() As Integer
      Get
        Return _LocationId
      End Get
    End Property

    Public ReadOnly Property LocationCode() As String
      Get
        Return _LocationCode
      End Get
    End Property

    Public ReadOnly Property LocationDescription() As String
      Get
        Return _LocationDescription
      End Get
    End Property

#End Region

#Region " Minimum Order Values "

    Private _MinimumOrderValue As Decimal
    Private _MinimumFreeFreightOrderValue As Decimal

    Public ReadOnly Property MinimumOrderValue() As Decimal
      Get
        Return _MinimumOrderValue
      End Get
    End Property

    Public ReadOnly Property MinimumFreeFreightOrderValue() As Decimal
      Get
        Return _MinimumFreeFreightOrderValue
      End Get
    End Property

#End Region

#Region " Total Order Amount "

    Public ReadOnly Property BaseTotalOrderValue() As Decimal
      Get
        ' Each line's CostExclusive is divided by the supplier group currency SellRate and rounded
        ' to the base currency decimals, midpoint away from zero, before summing. Because each
        ' line is rounded on its own, two lines of 10 at a rate of 3 with 2 decimals give 3.33 +
        ' 3.33 = 6.66, not 6.67.
        Return Aggregate obj As PurchaseOrderLineSuggest In SuggestedOrderLines
               Into Sum(Decimal.Round(obj.CostExclusive / SupplierDetails.Group.Currency.SellRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      End Get
    End Property

    Public ReadOnly Property TotalOrderValue() As Decimal
      Get
        ' Unrounded total in the supplier's currency. Both shortfall properties are measured
        ' against this value.
        Return (From obj As PurchaseOrderLineSuggest In SuggestedOrderLines
                Select obj.CostExclusive).Sum
      End Get
    End Property

#End Region

#Region " Total Weight & Volume "

    ''' <summary>
    ''' The weight of every suggested line, in the default mass unit.
    ''' </summary>
    Public ReadOnly Property TotalWeight() As UnitManagement.Mass
      Get
        ' RootParent must not be Nothing, so the header needs a parent list before this is read.
        ' Each line's weight is converted from its own measure into the default mass unit before
        ' summing.
        Dim unit = RootParent.Defaults.IC.MassUnit
        Return New UnitManagement.Mass() With {.Value = SuggestedOrderLines.Sum(Function(obj) UnitManagement.Units.Mass.Convert(obj.TotalWeight.Value, obj.TotalWeight.Measure, unit)), .Measure = unit}
      End Get
    End Property

    ''' <summary>
    ''' The volume of every suggested line, in the default volume unit.
    ''' </summary>
    Public ReadOnly Property TotalVolume() As UnitManagement.Volume
      Get
        ' Same as TotalWeight, using the default volume unit.
        Dim unit = RootParent.Defaults.IC.VolumeUnit
        Return New UnitManagement.Volume() With {.Value = SuggestedOrderLines.Sum(Function(obj) UnitManagement.Units.Volume.Convert(obj.TotalVolume.Value, obj.TotalVolume.Measure, unit)), .Measure = unit}
      End Get
    End Property

#End Region

#Region " Total Suggested "

    Public ReadOnly Property BaseTotalSuggestedValue() As Decimal
      Get
        ' Same per-line conversion and rounding as BaseTotalOrderValue, applied to SuggestedCost
        ' instead of CostExclusive.
        Return Aggregate obj As PurchaseOrderLineSuggest In SuggestedOrderLines
               Into Sum(Decimal.Round(obj.SuggestedCost / SupplierDetails.Group.Currency.SellRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      End Get
    End Property

    Public ReadOnly Property TotalSuggestedValue() As Decimal
      Get
        Return (From obj As PurchaseOrderLineSuggest In SuggestedOrderLines
                Select obj.SuggestedCost).Sum()
      End Get
    End Property

#End Region

#Region " Order Shortfall "

    Public ReadOnly Property MinimumOrderValueShortfall() As Decimal
      Get
        ' Clamped at zero. For example, a minimum of 500 with a total of 320 gives 180, while a
        ' total of 600 gives 0.
        If TotalOrderValue >= MinimumOrderValue Then
          Return 0
        Else
          Return MinimumOrderValue - TotalOrderValue
        End If
      End Get
    End Property

    Public ReadOnly Property MinimumFreeFreightOrderValueShortfall() As Decimal
      Get
        ' Same clamping, measured against the free-freight threshold.
        If TotalOrderValue >= MinimumFreeFreightOrderValue Then
          Return 0
        Else
          Return MinimumFreeFreightOrderValue - TotalOrderValue
        End If
      End Get
    End Property

#End Region

#Region " Selected and Priority Marker Properties "

    Public ReadOnly Property Selected() As Boolean?
      Get
        ' Three states: True when every line is selected, False when none is, and Nothing when the
        ' lines are mixed. An empty list gives True, because All over no items is true.
        If (Aggregate obj As PurchaseOrderLineSuggest In SuggestedOrderLines Into All(obj.Selected = True)) Then
          Return True
        ElseIf (Aggregate obj As PurchaseOrderLineSuggest In SuggestedOrderLines Into All(obj.Selected = False)) Then
          Return False
        Else
          Return Nothing
        End If
      End Get
    End Property

    Public ReadOnly Property Priority() As Boolean?
      Get
        ' Same three-state logic as Selected, applied to each line's Priority flag.
        If (Aggregate obj As PurchaseOrderLineSuggest In SuggestedOrderLines Into All(obj.Priority = True)) Then
          Return True
        ElseIf (Aggregate obj As PurchaseOrderLineSuggest In SuggestedOrderLines Into All(obj.Priority = False)) Then
          Return False
        Else
          Return Nothing
        End If
      End Get
    End Property

#End Region

#Region " Child Object Lists "

    ''' <summary>
    ''' Registered as a CSLA managed property so FieldManager tracks and saves the child list. Its
    ''' Name is the key used for PropertyHasChanged and for the dependent rules.
    ''' </summary>
    Private Shared ReadOnly _SuggestedOrderLinesProperty As PropertyInfo(Of PurchaseOrderLineSuggestList) = RegisterProperty(Of PurchaseOrderLineSuggestList)(Function(c) c.SuggestedOrderLines)

    Public ReadOnly Property SuggestedOrderLines() As PurchaseOrderLineSuggestList
      Get
        Return GetProperty(_SuggestedOrderLinesProperty)
      End Get
    End Property

#End Region

#End Region


#Region " Parent Accessing Methods "

#Region " Root Parent "

    ''' <summary>
    ''' Returns a Reference to the underlying Root Parent Object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RootParent() As PurchaseOrderSuggest
      Get
        ' Assumes the parent is a PurchaseOrderHeaderSuggestList. A detached header returns
        ' Nothing, and TotalWeight and TotalVolume need a non-Nothing value here.
        If Parent Is Nothing Then
          Return Nothing
        Else
          Return CType(Parent, PurchaseOrderHeaderSuggestList).RootParent
        End If
      End Get
    End Property


#End Region

#End Region

#Region " Child Object Processing "

    Public Function LinesHaveSearchText(ByVal searchText As String) As Boolean
      ' Delegates the search to the line list.
      Return SuggestedOrderLines.HasSearchText(searchText)
    End Function

    Public Function SearchTextRecord(ByVal searchText As String) As PurchaseOrderLineSuggest

      Return SuggestedOrderLines.SearchTextRecord(searchText)

    End Function

#End Region

#Region " Generate Order "

    Public Function CanGenerateOrder() As Boolean
      ' Checked in order: add and access rights, then any broken rule of Error severity, then at
      ' least one selected line. Warning-severity rules, such as a permitted below-minimum order,
      ' do not block.
      If Not PurchaseOrder.CanAdd() OrElse Not PurchaseOrder.CanAccess Then
        Return False
      ElseIf (From obj In GetAllBrokenRules() Where obj.Severity = Csla.Validation.RuleSeverity.Error).Any() Then
        Return False
      Else
        Return HasSelectedLines()
      End If
    End Function

    Public Function GenerateOrderReadyToProcess() As PurchaseOrder
      If Not CanGenerateOrder() Then
        ' The public entry point; it refuses to build an order unless CanGenerateOrder passes.
        Throw New InvalidOperationException("Unable to generate orders due to security access, broken rules or no lines selected")
      Else
        Return OnGenerateOrderReadyToProcess()
      End If
    End Function

    ''' <summary>
    ''' Performs none of the CanGenerateOrder checks, so Friend callers must make those checks
    ''' first.
    ''' </summary>
    Friend Function OnGenerateOrderReadyToProcess() As PurchaseOrder
      Dim newOrder As PurchaseOrder

      newOrder = PurchaseOrder.NewObject(Nothing, False, False)
      ' The new order is filled from this header through AddSuggestOrderDocument.
      newOrder.AddSuggestOrderDocument(Me)

      Return newOrder
    End Function

#End Region

#Region " Quantity Selection Methods "

    Public Function HasSelectedLines() As Boolean
      Return (From obj As PurchaseOrderLineSuggest In SuggestedOrderLines Where obj.Selected = True).Any()
    End Function

    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)

      ' When a bulk method has switched list events off, individual line changes do not trigger a
      ' property change. The bulk method raises one change itself when it finishes.
      If SuggestedOrderLines.RaiseListChangedEvents Then
        If TypeOf e.ChildObject Is PurchaseOrderLineSuggestList OrElse _
           TypeOf e.ChildObject Is PurchaseOrderLineSuggest Then
          ' Marks the lines property changed, which re-runs the minimum order rule and, through
          ' the dependent properties, the supplier rules.
          PropertyHasChanged(_SuggestedOrderLinesProperty.Name)
        End If
      End If
    End Sub

    Public Sub UnSelectAllLines()
      ' Events are suppressed so that changing many lines does not re-run validation once per
      ' line.
      SuggestedOrderLines.RaiseListChangedEvents = False

      Try
        ' ToList iterates over a snapshot of the lines.
        Call (From obj In SuggestedOrderLines).ToList.ForEach(Sub(obj)
                                                           If obj.Selected Then
                                                             obj.Selected = False
                                                           End If
                                                         End Sub)

      Finally
        ' Done in Finally so events come back on and rules re-run even if setting a line fails
        ' part way.
        SuggestedOrderLines.RaiseListChangedEvents = True
        PropertyHasChanged(_SuggestedOrderLinesProperty.Name)
      End Try
    End Sub

    Public Sub SelectAllLines()

      SuggestedOrderLines.RaiseListChangedEvents = False
      Try
        ' Only lines that are currently unselected are changed.
        Call (From obj In SuggestedOrderLines).ToList.ForEach(Sub(obj)
                                                           If obj.Selected = False Then
                                                             obj.Selected = True
                                                           End If
                                                         End Sub)
      Finally
        SuggestedOrderLines.RaiseListChangedEvents = True
        PropertyHasChanged(_SuggestedOrderLinesProperty.Name)
      End Try
    End Sub

    Public Sub SetQuantityPercentageOfSuggested(ByVal ProgressPercentage As Decimal)

      SuggestedOrderLines.RaiseListChangedEvents = False
      Try
        ' The percentage is passed unchanged to every line. How it maps to a quantity is decided
        ' by the line.
        Call (From obj In SuggestedOrderLines).ToList.ForEach(Sub(obj) obj.SetQuantityPercentageOfSuggested(ProgressPercentage))
      Finally
        SuggestedOrderLines.RaiseListChangedEvents = True
        PropertyHasChanged(_SuggestedOrderLinesProperty.Name)
      End Try

    End Sub

    Public Sub SetQuantityPercentageOfMaximum(ByVal ProgressPercentage As Decimal)

      SuggestedOrderLines.RaiseListChangedEvents = False
      Try
        ' Same pattern as SetQuantityPercentageOfSuggested, using each line's maximum instead.
        Call (From obj In SuggestedOrderLines).ToList.ForEach(Sub(obj) obj.SetQuantityPercentageOfMaximum(ProgressPercentage))
      Finally
        SuggestedOrderLines.RaiseListChangedEvents = True
        PropertyHasChanged(_SuggestedOrderLinesProperty.Name)
      End Try

    End Sub

#End Region

#Region " Top Up Calculations "

#Region " Quantity Changes "

    Public Sub AddTopUpRecords(ByVal topUp As PurchaseOrderHeaderTopUp)
      If topUp.HasTopUp Then
        ' Only top-up lines marked Selected are pasted. Nothing happens when HasTopUp is False.
        SuggestedOrderLines.PasteItems((From obj In topUp.TopUpLines Where obj.Selected = True).ToList)
      End If
    End Sub

#End Region

#Region " Minimum Order Values "

    Public Sub GenerateMinimumOrderValue()
      Dim lines As List(Of PurchaseOrderLineSuggest)

      ' Candidates are unselected lines with StockFactor below 12, lowest StockFactor first. The
      ' loop stops at the first line for which the helper returns True.
      lines = (From obj In SuggestedOrderLines Where obj.Selected = False AndAlso obj.StockFactor < 12 Order By obj.StockFactor).ToList
      If lines.Count > 0 Then
        For Each line In lines
          If GenerateMinimumOrderValue(line) Then
            Exit Sub
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Returns False only when a line's full multiplied monthly quantity fits within the shortfall,
    ''' letting the caller move to the next line. Every other path returns True and ends the loop.
    ''' Since candidates are sorted ascending, the first line with StockFactor above 3 ends the
    ''' loop, because every later line also exceeds 3.
    ''' </summary>
    Private Function GenerateMinimumOrderValue(ByVal line As PurchaseOrderLineSuggest) As Boolean
      Dim shortfallValue As Decimal

      ' Re-read on each call from the current line totals rather than carried over from the
      ' previous line.
      shortfallValue = MinimumOrderValueShortfall
      If shortfallValue > 0 AndAlso Not line.Selected Then

        'Don't suggest orders for more than 2 1/2 times what's already in stock
        If line.StockFactor <= 3 Then
          Dim maxMultiplier As Integer

          'Select the maximum number of times to order more stock
          maxMultiplier = If(line.StockFactor = 0, 3, If(line.StockFactor <= 1, 2, 1))

          ' UnitOfMeasureFactor must be nonzero, or Decimal division throws. For example,
          ' StockPerMonth 40, UnitCostExclusive 5, factor 1 and multiplier 2 give floor(200) × 2 =
          ' 400. A shortfall of 500 takes this branch and sets the quantity to ceiling(40) × 2 =
          ' 80.
          If Math.Floor(((line.StockPerMonth * line.UnitCostExclusive) / line.UnitOfMeasureFactor)) * maxMultiplier <= shortfallValue Then
            line.QuantityToOrder = Math.Ceiling((line.StockPerMonth / line.UnitOfMeasureFactor)) * maxMultiplier
            Return False
          Else
            If Math.Floor(((line.StockPerMonth * line.UnitCostExclusive) / line.UnitOfMeasureFactor)) * maxMultiplier > shortfallValue Then
              ' With the same line and a shortfall of 100, the quantity becomes ceiling(100 / 5) =
              ' 20. UnitCostExclusive must be nonzero here.
              line.QuantityToOrder = Math.Ceiling(((shortfallValue / (line.UnitCostExclusive / line.UnitOfMeasureFactor))))
            End If
            ' A line left at zero quantity that still has a nonzero suggested quantity is marked
            ' Selected.
            If line.QuantityToOrder = 0 AndAlso line.QuantitySuggestOrder <> 0 Then
              line.Selected = True
            End If
          End If
        End If
      End If

      Return True
    End Function

    Public Sub GenerateFreeFreightValue()
      Dim lines As List(Of PurchaseOrderLineSuggest)

      ' Same candidate selection and early exit as GenerateMinimumOrderValue, but driven by the
      ' free-freight shortfall.
      lines = (From obj In SuggestedOrderLines Where obj.Selected = False AndAlso obj.StockFactor < 12 Order By obj.StockFactor).ToList
      If lines.Count > 0 Then
        For Each line In lines
          If GenerateFreeFreightValue(line) Then Exit Sub
        Next
      End If
    End Sub

    ''' <summary>
    ''' Mirrors the minimum order helper step for step, reading
    ''' MinimumFreeFreightOrderValueShortfall instead.
    ''' </summary>
    Private Function GenerateFreeFreightValue(ByVal line As PurchaseOrderLineSuggest) As Boolean
      Dim shortfallValue As Decimal

      shortfallValue = MinimumFreeFreightOrderValueShortfall
      If shortfallValue > 0 AndAlso Not line.Selected Then

        'Don't suggest orders for more than 2 1/2 times what's already in stock
        If line.StockFactor <= 3 Then
          Dim maxMultiplier As Integer

          'Select the maximum number of times to order more stock
          maxMultiplier = If(line.StockFactor = 0, 3, If(line.StockFactor <= 1, 2, 1))

          If Math.Floor(((line.StockPerMonth * line.UnitCostExclusive) / line.UnitOfMeasureFactor)) * maxMultiplier <= shortfallValue Then
            line.QuantityToOrder = Math.Ceiling((line.StockPerMonth / line.UnitOfMeasureFactor)) * maxMultiplier
            Return False
          Else
            If Math.Floor(((line.StockPerMonth * line.UnitCostExclusive) / line.UnitOfMeasureFactor)) * maxMultiplier > shortfallValue Then
              line.QuantityToOrder = Math.Ceiling(((shortfallValue / (line.UnitCostExclusive / line.UnitOfMeasureFactor))))
            End If
            If line.QuantityToOrder = 0 AndAlso line.QuantitySuggestOrder <> 0 Then
              line.Selected = True
            End If
          End If
        End If
      End If

      Return True
    End Function


#End Region

#End Region

#Region " Authorisation Rules "

    ''' <summary>
    ''' Defers entirely to the base class.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function


#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' The supplier rule is attached to both SupplierCode and SupplierName, so either property
      ' reports the error.
      ValidationRules.AddRule(Of PurchaseOrderHeaderSuggest)(AddressOf ValidateSupplier, "SupplierCode")
      ValidationRules.AddRule(Of PurchaseOrderHeaderSuggest)(AddressOf ValidateSupplier, "SupplierName")
      ' Makes a change to the lines property re-run the supplier rules. Selecting a line can
      ' therefore raise the no-supplier error.
      ValidationRules.AddDependentProperty(_SuggestedOrderLinesProperty.Name, "SupplierCode")
      ValidationRules.AddDependentProperty(_SuggestedOrderLinesProperty.Name, "SupplierName")
      ' The minimum order rule is keyed to the lines property and re-runs after every bulk change
      ' or child change.
      ValidationRules.AddRule(Of PurchaseOrderHeaderSuggest)(AddressOf MinimumOrderAndFreeFreightValidate, _SuggestedOrderLinesProperty)

    End Sub

    Private Shared Function ValidateSupplier(ByVal target As PurchaseOrderHeaderSuggest, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' SupplierId of 0 or less marks the "(NO SUPPLIER)" header built at fetch. It is an error
      ' only while any of its lines is selected.
      If target.SupplierId <= 0 AndAlso (From obj As PurchaseOrderLineSuggest In target.SuggestedOrderLines Where obj.Selected = True).Any() Then
        e.Description = "A valid supplier is required if any lines are selected. Move records to another supplier."
        Return False
      Else
        Return True
      End If
    End Function

    Private Shared Function MinimumOrderAndFreeFreightValidate(ByVal target As PurchaseOrderHeaderSuggest, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' In any RuleState other than PropertyHasChanged or OnFetch, the rule passes without
      ' checking.
      If target.RuleState <> ValidationRuleState.PropertyHasChanged AndAlso target.RuleState <> ValidationRuleState.OnFetch Then
        Return True
      Else
        'Don't check rules for when no minimum order is present.
        If target.SupplierDetails.MinimumOrder = 0 AndAlso target.SupplierDetails.MinimumFreeFreightOrder = 0 Then
          Return True
        Else
          Dim totalOrder, shortFallMinimumOrder, shortFallMinimumFreeFreightOrder As Decimal

          ' Decimal.Round with no mode rounds to even at the midpoint. For example, 480.005 at 2
          ' decimals gives 480.00, so a minimum of 500 leaves a shortfall of 20.00.
          totalOrder = Decimal.Round((From obj As PurchaseOrderLineSuggest In target.SuggestedOrderLines Select obj.CostExclusive).Sum, target.SupplierDetails.Group.Currency.Decimals)
          shortFallMinimumFreeFreightOrder = target.SupplierDetails.MinimumFreeFreightOrder - totalOrder
          shortFallMinimumOrder = target.SupplierDetails.MinimumOrder - totalOrder

          'Minimum order has not been reached
          If shortFallMinimumOrder > 0 Then
            e.Description = String.Format("The order requires another {0} to meet the expected amount of {1}.", shortFallMinimumOrder, target.SupplierDetails.MinimumOrder)
            ' Without this permission the rule is an Error, which makes CanGenerateOrder return
            ' False.
            If PurchaseTransactionExtendedSecurity.CanProcessBelowMinimumOrder() Then
              e.Severity = Csla.Validation.RuleSeverity.Warning
            Else
              e.Severity = Csla.Validation.RuleSeverity.Error
            End If
            Return False

            'Free delivery minimum order has not been reached
          ElseIf shortFallMinimumFreeFreightOrder > 0 Then
            e.Description = String.Format("Free delivery is available if additional {0} is added to the total transaction.", shortFallMinimumFreeFreightOrder)
            ' A free-freight shortfall is always a Warning and never blocks generation.
            e.Severity = Csla.Validation.RuleSeverity.Warning
            Return False

          Else
            Return True
          End If


        End If
      End If
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only from the GetObject factories below.
    ''' </summary>
    Private Sub New()
      ' require use of factory methods
      MyBase.DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' FetchChild picks the Child_Fetch overload whose parameters match these arguments.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Data.ExtendedSafeDataReader, ByVal oneOrderPerLocation As Boolean) As PurchaseOrderHeaderSuggest
      Return DataPortal.FetchChild(Of PurchaseOrderHeaderSuggest)(dr, oneOrderPerLocation)
    End Function

    ''' <summary>
    ''' Routes to the Child_Fetch overload that builds the header from cached supplier and location
    ''' details.
    ''' </summary>
    Friend Shared Function GetObject(ByVal supplierId As Integer, ByVal oneOrderPerLocation As Boolean, ByVal locationId As Integer) As PurchaseOrderHeaderSuggest
      Return DataPortal.FetchChild(Of PurchaseOrderHeaderSuggest)(supplierId, oneOrderPerLocation, locationId)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Maps one reader row. When oneOrderPerLocation is False, the location fields become 0, "ALL"
    ''' and "All Locations". The line list is loaded empty and is filled by other code.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader, ByVal oneOrderPerLocation As Boolean)
      With edr
        _Id = .GetInteger("Id")
        _SupplierId = .GetInteger("SupplierId")
        ' SupplierId reads _SupplierId, so this line must come after _SupplierId is assigned.
        _SupplierCode = If(SupplierId <= 0, "(NO SUPPLIER)", .GetString("SupplierCode"))
        _SupplierName = If(SupplierId <= 0, "(NO SUPPLIER)", .GetString("SupplierName"))
        _SupplierGroupCode = .GetString("SupplierGroupCode")
        _SupplierGroupDescription = .GetString("SupplierGroupDescription")
        _SupplierSortCodeCode = .GetString("SupplierSortCodeCode")
        _SupplierSortCodeDescription = .GetString("SupplierSortCodeDescription")
        _LocationId = If(oneOrderPerLocation, .GetInteger("LocationId"), 0)
        _LocationCode = If(oneOrderPerLocation, .GetString("LocationCode"), "ALL")
        _LocationDescription = If(oneOrderPerLocation, .GetString("LocationDescription"), "All Locations")

        _MinimumOrderValue = .GetDecimal("MinimumOrder")
        _MinimumFreeFreightOrderValue = .GetDecimal("MinimumFreeFreightOrder")

        LoadProperty(_SuggestedOrderLinesProperty, PurchaseOrderLineSuggestList.GetNewList)
      End With
    End Sub

    Private Overloads Sub Child_Fetch(ByVal supplierId As Integer, ByVal oneOrderPerLocation As Boolean, ByVal locationId As Integer)
      Dim supplier As SupplierDetailInfo
      Dim location As Inventory.LocationDetailInfo

      ' No reader row exists on this path, so the id comes from GetNextId.
      _Id = GetNextId()

      supplier = DetailInfoCache.GetCache().GetObject(Of SupplierDetailInfo)(supplierId)
      ' The location is looked up even when oneOrderPerLocation is False and its values are then
      ' unused.
      location = DetailInfoCache.GetCache().GetObject(Of Inventory.LocationDetailInfo)(locationId)

      ' The id is taken from the cached supplier, while the placeholder checks below test the
      ' supplierId parameter.
      _SupplierId = supplier.Id
      _SupplierCode = If(supplierId <= 0, "(NO SUPPLIER)", supplier.Code)
      _SupplierName = If(supplierId <= 0, "(NO SUPPLIER)", supplier.Name)
      ' The group and sort code fields are blank for the no-supplier case instead of being read
      ' from the cached supplier.
      _SupplierGroupCode = If(supplierId <= 0, "", supplier.Group.Code)
      _SupplierGroupDescription = If(supplierId <= 0, "", supplier.Group.Description)
      _SupplierSortCodeCode = If(supplierId <= 0, "", supplier.SortCode.Code)
      _SupplierSortCodeDescription = If(supplierId <= 0, "", supplier.SortCode.Description)

      _LocationId = If(oneOrderPerLocation, location.Id, 0)
      _LocationCode = If(oneOrderPerLocation, location.Code, "ALL")
      _LocationDescription = If(oneOrderPerLocation, location.Description, "All Locations")

      _MinimumOrderValue = supplier.MinimumOrder
      _MinimumFreeFreightOrderValue = supplier.MinimumFreeFreightOrder

      LoadProperty(_SuggestedOrderLinesProperty, PurchaseOrderLineSuggestList.GetNewList)

    End Sub

    Private Shadows Sub Child_Insert()

      ' Insert and update share one routine.
      DoInsertUpdate()

    End Sub

    Private Shadows Sub Child_Update()

      DoInsertUpdate()

    End Sub

    Private Sub DoInsertUpdate()
      ' Children are saved when all lines or some lines are selected (Nothing or True). When no
      ' line is selected, nothing is written. An empty list counts as True and still calls
      ' UpdateChildren.
      If Selected Is Nothing OrElse Selected = True Then
        FieldManager.UpdateChildren()
      End If
    End Sub

    Protected Overrides Sub Child_DeleteSelf()
      ' We need to have a DeleteSelf method as is being executed from child after the count 
      ' check has been performed in the base class (for deleted). So continuation of the parent
      ' deletion means that we delete all grandchildren here manually in the DeleteSelf method.
    End Sub


#End Region


  End Class
End Namespace
