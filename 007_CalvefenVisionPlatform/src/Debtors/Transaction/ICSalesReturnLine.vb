' A sales return line for inventory products, named here an IC line. It reads product, location,
' unit-of-measure and assembly details from a shared cache, keyed by the line's own field values.
' Business rules registered in AddBusinessRules run by priority when the account, location,
' quantity, unit of measure, assembly or tax code change. Dependent-property links make the
' quantity rules re-run whenever account, location, unit of measure or tracking change. A tracking
' child is loaded at fetch and pointed back to this line on each change, and a save deletes the
' line's old tracking details. As a tracking line it always moves stock in and reports absolute
' base quantities.
Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory.Transaction

Namespace Debtors.Transaction

#Region " ICSalesReturnLine "

  <Serializable()>
  Public NotInheritable Class ICSalesReturnLine
    Inherits SalesReturnLine
    Implements ITrackingTransactionLine, IMFTransactionLine

        ''' <summary>
        ''' Passes the base class's material inventory lines to IMFTransactionLine; because it is
        ''' private, callers reach it only through that interface.
        ''' </summary>
        Private ReadOnly Property InventoryLines As IEnumerable(Of IICTransactionLine) Implements IMFTransactionLine.InventoryLines
            Get
                Return MaterialInventoryLines
            End Get
        End Property

#Region " Business Properties and Methods "

#Region " Detail Members "

    Public ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo Implements IProductDetail.ProductDetails
      Get
        ' Looked up in the cache on every read, keyed by the current Account, so it follows
        ' account changes without being stored; the location, unit-of-measure and assembly details
        ' use the same pattern.
        Return DetailInfoCache.GetCache().GetObject(Of Inventory.ProductDetailInfo)(Me.Account)
      End Get
    End Property

    Public ReadOnly Property LocationDetails() As Inventory.LocationDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails() As Inventory.UnitOfMeasureDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of Inventory.UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
      End Get
    End Property

#End Region

#Region " Business Properties and Methods "

    <ComponentModel.DataObjectField(False, True)>
    Public Shadows Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
      Get
        ' Shadows hides the inherited Tracking member, so code holding a base-class reference
        ' still reaches the inherited one rather than this registered child property.
        Return GetProperty(_TrackingProperty)
      End Get
      Set(value As TransactionLineTracking)
        SetProperty(_TrackingProperty, value)
      End Set
    End Property

    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
      Get
        ' Converts one unit of the line's unit of measure into product base units; with a factor
        ' of 12, returning 2 units stands for 24 base units.
        Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
      End Get
    End Property

    ' BaseQuantity difference from Cost between Sales Return Line and its Source
    Public ReadOnly Property BaseCostDifference() As Decimal
      Get
        ' Zero until CalculateHistoricalCostDifference loads a value; callers cannot set it,
        ' because the backing field is private to this class.
        Return GetProperty(_BaseCostDifferenceProperty)
      End Get
    End Property
    Private Shared ReadOnly _BaseCostDifferenceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICSalesReturnLine), New PropertyInfo(Of Decimal)("BaseCostDifference"))


    Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(ICSalesReturnLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))

    Private ReadOnly Property TransactionType1() As TransactionType Implements ITrackingTransactionLine.TransactionType
      Get
        ' Fixed at SalesReturn, so tracking code treats every line of this class as a sales
        ' return.
        Return TransactionType.SalesReturn
      End Get
    End Property

    Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
      Get
        ' Negative lines are allowed only for plain products; any one of the assembly,
        ' serial-tracked, lot-tracked or gift-card flags turns them off.
        Return Not Me.ProductDetails.IsAssembly AndAlso
               Not Me.ProductDetails.IsSerialTracked AndAlso
               Not Me.ProductDetails.IsLotTracked AndAlso
               Not Me.ProductDetails.IsGiftCard
      End Get
    End Property

    ''' <summary>
    ''' Override the TotalVolume for Qty not BaseQty
    ''' </summary>
    Public Overrides ReadOnly Property TotalVolume() As UnitManagement.Volume
      Get
        ' With no volume defined on the product, the inherited calculation is used instead.
        If Me.ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume

        ' Base quantity times per-unit volume, keeping the product's measure; a base quantity of
        ' 36 at 0.5 per unit gives 18.
        Return New UnitManagement.Volume() With {
          .Value = BaseQuantity * ProductDetails.Volume.Value,
          .Measure = ProductDetails.Volume.Measure}
      End Get
    End Property

    ''' <summary>
    ''' Override the TotalWeight for Qty not BaseQty
    ''' </summary>
    Public Overrides ReadOnly Property TotalWeight() As UnitManagement.Mass
      Get
        ' With no mass defined on the product, the inherited calculation is used; otherwise base
        ' quantity times unit mass, with the product's measure.
        If Me.ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight

        Return New UnitManagement.Mass() With {
                    .Value = BaseQuantity * ProductDetails.Mass.Value,
                    .Measure = ProductDetails.Mass.Measure}
      End Get
    End Property

    ''' <summary>
    ''' Get the long product description defined on the product details.
    ''' </summary>
    Public Overrides ReadOnly Property ExtendedDescription() As String
      Get
        ' Read from the cached product details, so it is not stored on the line and changes with
        ' the account.
        Return Me.ProductDetails.ExtendedDescription
      End Get
    End Property

#Region " Assembly Details "

    Public ReadOnly Property AssemblyDetails() As Inventory.AssemblyDetailInfo
      Get
        ' Keyed by the Assembly field; CanWriteProperty uses it to decide whether Materials may be
        ' edited.
        Return DetailInfoCache.GetCache().GetObject(Of Inventory.AssemblyDetailInfo)(Me.Assembly)
      End Get
    End Property

#End Region

#End Region

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The base work runs first. Only posted saves force tracking dirty, so it is written even when
    ''' unchanged. The old tracking details are then deleted on every save, posted or not.
    ''' </summary>
    Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
      MyBase.OnBeforeInsertUpdate(IsPosted)
      If IsPosted Then
        ' Bypassing property checks lets MarkAsDirty run without the usual authorization and rule
        ' checks.
        Using BypassPropertyChecks()
          If Me.Tracking IsNot Nothing Then Me.Tracking.MarkAsDirty()
        End Using
      End If
      ' TransactionType and TransactionLineId are implemented privately, so the cast to the
      ' interface is needed to reach them.
      DeleteOldTrackingDetails(CType(Me, ITrackingTransactionLine).TransactionType, CType(Me, ITrackingTransactionLine).TransactionLineId)
    End Sub

#End Region

#Region " Tracking Child Methods "


    ''' <summary>
    ''' Runs only for lines from a source order line whose product is diminishing stock. The source
    ''' cost and the quantity already credited come back by reference. Cost per base unit is rounded
    ''' to 4 places and compared with BaseUnitCost; any gap is spread over the credited base
    ''' quantity. For example, source cost 120, credited 10, factor 1 gives 12.0000; a BaseUnitCost
    ''' of 11.5 gives 0.5 × 10 = 5.00.
    ''' </summary>
    Private Sub CalculateHistoricalCostDifference()

      If Me.SourceOrderLineId <> 0 AndAlso Me.ProductDetails.IsDiminishingStock Then
        Dim SourceCost As Decimal = 0
        Dim SourcePreviousCredit As Decimal = 0
        Me.ProductDetails.GetOrderTransactionCost(
                              TransactionType.SalesReturn,
                              Me.SourceOrderLineId,
                              Me.QuantityReturn,
                              SourceCost,
                              SourcePreviousCredit, TransactionType.SalesCredit)

        ' Loaded even when zero, so HistoricalQuantityCredited always shows the latest lookup.
        Me.LoadProperty(_HistoricalQuantityCreditedProperty, SourcePreviousCredit)

        ' Guards the division; with nothing credited, BaseCostDifference keeps whatever value it
        ' already held.
        If SourcePreviousCredit <> 0 Then
          Dim Cost As Decimal = Decimal.Round((SourceCost / (SourcePreviousCredit * Me.UnitOfMeasureFactor)), 4, MidpointRounding.AwayFromZero)
          If Cost <> Me.BaseUnitCost Then
            ' Rounded to the base currency's decimal places, away from zero on midpoints.
            Dim BaseCostDifference As Decimal = Decimal.Round((Cost - Me.BaseUnitCost) * (SourcePreviousCredit * Me.UnitOfMeasureFactor), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            LoadProperty(_BaseCostDifferenceProperty, BaseCostDifference)
          End If
        End If
      End If

    End Sub

#End Region

#Region " Business Rules "

    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)
      ' Edits inside the tracking object are raised as a change of Tracking itself, so its rules
      ' re-run and the back-reference is set again.
      If TypeOf e.ChildObject Is TransactionLineTracking Then PropertyHasChanged(_TrackingProperty.Name)
    End Sub

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If propertyName.Equals(_TrackingProperty.Name) Then
        ' Tracking can be edited only when the product needs tracking for incoming stock and the
        ' location is valid. Materials can be edited only when the assembly can be manufactured on
        ' delivery.
        Return Me.ProductDetails.IsTrackingRequired(CType(Me, ITrackingTransactionLine).StockIn) AndAlso Me.LocationIsValid
      ElseIf propertyName.Equals("Materials") Then
        Return Me.LocationIsValid AndAlso Me.AssemblyDetails.CanManufacture AndAlso Me.AssemblyDetails.CanManufactureOnDelivery
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
      ' Points a newly assigned tracking object back to this line before the base raises the
      ' change, so rules run on the linked object.
      If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then Tracking.TrackingTransactionLine = Me
      MyBase.PropertyHasChanged(propertyName)
    End Sub

    ''' <summary>
    ''' Lower priority numbers run first within a property. On QuantityReturn, price and unit cost
    ''' update at 1, stock on hand is checked at 2, materials are generated at 5 and validated at
    ''' 10. Rules given no number use the default priority.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf UpdateProductRelatedProperties,
                                                  _AccountProperty, 1)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf CheckGiftCard,
                                                   _AccountProperty)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf Validation.CommonRules.ValidSaleProduct,
                                                   _AccountProperty)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf CheckStopSalesOrder,
                                                     _QuantityBackOrderProperty, 5)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf ValidateLocation,
                                              _LocationProperty)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf ValidateUOM,
                                                     _UnitOfMeasureProperty)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf UpdateProductPrice,
                                                     _AccountProperty, 2)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf UpdateProductPrice,
                                                     _QuantityReturnProperty, 1)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf UpdateProductPrice,
                                                     _UnitOfMeasureProperty, 1)

      ' A change of account also re-checks location and unit of measure, because both depend on
      ' the product.
      ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
      ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf ValidateStockOnHand,
                                                    _QuantityReturnProperty, 2)

      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf UpdateUnitCost,
                                                _QuantityReturnProperty, 1)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf UpdateUnitCost,
                                                    _LocationProperty, 1)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf UpdateUnitCost,
                                                     _AssemblyProperty, 3)

      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf GenerateMaterials,
        _QuantityReturnProperty, 5)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf GenerateMaterials,
        _AssemblyProperty, 5)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf GenerateMaterials,
        _LocationProperty, 5)

      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf ValidateMaterials,
                                                    _QuantityReturnProperty, 10)

      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf ResetQuantityManufacture,
                                          _LocationProperty, 3)
      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf ResetQuantityManufacture,
                                          _AssemblyProperty, 3)

      ValidationRules.AddRule(Of ICSalesReturnLine)(AddressOf ValidDepositTaxCode,
                                                    _TaxCodeProperty, 1)


      ' A change to Materials re-runs the QuantityReturn rules, which include ValidateMaterials.
      ValidationRules.AddDependentProperty("Materials", "QuantityReturn")

      'add the tracking rules to this class - accounting for the fact that all the properties do 
      'not exist in this class ( even though the rules rely on them)
      Me.ValidationRules.AddTrackingRules(Of ICSalesReturnLine)(_AccountProperty, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)

      'add additional dependant properties for this line - rules get checked every time the 
      'dependant property changes, not vice versa 
      '(this is why we cant just add the rule to the base class)
      ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)
      ' Changes to account, location or unit of measure re-validate quantity, so the stock-on-hand
      ' and tracking rules see the new context.
      ValidationRules.AddDependentProperty(_AccountProperty, _QuantityReturnProperty)
      ValidationRules.AddDependentProperty(_LocationProperty, _QuantityReturnProperty)
      ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityReturnProperty)

    End Sub

    ''' <summary>
    ''' Returning False with a description breaks the rule on Account, so a gift-card product cannot
    ''' be saved on this line type.
    ''' </summary>
    Private Shared Function CheckGiftCard(target As ICSalesReturnLine, e As RuleArgs) As Boolean
      If target.ProductDetails.IsGiftCard Then
        e.Description = "Products that are gift cards can not be credited using IC lines"
        Return False
      End If
      Return True
    End Function

#End Region

#Region " Factory Methods & Constructor "

    ''' <summary>
    ''' Protected so instances come only from the factory methods through the DataPortal.
    ''' </summary>
    Protected Sub New()
      ' must have parameterless ctor
    End Sub

    Protected Friend Overloads Shared Function GetObject(
                        ByVal edr As ExtendedSafeDataReader,
                        ByVal currencyDetails As CurrencyDetailInfo) As ICSalesReturnLine
      ' FetchChild routes to the Child_Fetch overload, passing the IC line type and the currency
      ' details.
      Return DataPortal.FetchChild(Of ICSalesReturnLine)(edr, Enumerations.SalesLineType.IC, currencyDetails)
    End Function

    Protected Friend Overloads Shared Function NewObject() As ICSalesReturnLine
      ' Routes to the parameterless Child_Create.
      Return DataPortal.CreateChild(Of ICSalesReturnLine)()
    End Function

    Protected Friend Overloads Shared Function NewObject(source As ISalesTransactionLine) As ICSalesReturnLine
      ' Routes to the Child_Create overload that copies from a source line.
      Return DataPortal.CreateChild(Of ICSalesReturnLine)(source)
    End Function

    Private Overloads Sub Child_Create()
      ' The line type is set before the base create runs, so base defaults already see an IC line.
      Me.LoadProperty(_AccountTypeProperty, Enumerations.SalesLineType.IC)
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Create(source As ISalesTransactionLine)
      Me.LoadProperty(_AccountTypeProperty, Enumerations.SalesLineType.IC)
      ' LoadProperty copies values without firing rules; validation happens later, once every
      ' field is in place.
      Me.LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
      Me.LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)

      ' Product fields are copied only from sources that implement IProductDetail; other sources
      ' leave them to the base create.
      If TypeOf (source) Is Inventory.Transaction.IProductDetail Then
        Me.LoadProperty(_AccountProperty, source.Account)
        Me.LoadProperty(_DescriptionProperty, source.Description)
        Me.LoadProperty(_LocationProperty, source.Location)
        Me.LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
        Me.LoadProperty(_TaxCodeProperty, source.TaxCode)
      End If
      MyBase.Child_Create(source)
    End Sub

    Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader,
                                      AccountType As Enumerations.SalesLineType,
                                      currencyDetails As CurrencyDetailInfo)
      OnFetch(edr, AccountType, currencyDetails)
      ' Loaded after OnFetch, because GetObject(Me) needs the fetched line values.
      Me.LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
    End Sub

    Private Overloads Sub Child_Insert(parent As SalesReturn, IsPosted As Boolean)
      ' Insert and update share one path; IsPosted is passed through unchanged.
      OnInsertUpdate(parent, IsPosted)
    End Sub

    Private Overloads Sub Child_Update(parent As SalesReturn, IsPosted As Boolean)
      OnInsertUpdate(parent, IsPosted)
    End Sub

    Private Overloads Sub Child_DeleteSelf(parent As SalesReturn, IsPosted As Boolean)
      ' Only the parent is passed for deletion.
      OnDeleteSelf(parent)
    End Sub

    ''' <summary>
    ''' Writes the credited quantity and costs through a stored procedure on the company platform
    ''' connection. Costs are sent per line unit, not per base unit; BaseUnitCost 2.5 with factor 12
    ''' sends 30.
    ''' </summary>
    Private Sub UpdateDatabaseAfterProcess()
      Using connectionManager = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = connectionManager.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[dr].[updateSalesReturnLine]"
          With cmd.Parameters
            .AddWithValue("@SalesReturnLineId", Me.Id)
            .AddWithValue("@QuantityCredited", Me.HistoricalQuantityCredited)
            .AddWithValue("@UnitCost", Me.BaseUnitCost * Me.UnitOfMeasureFactor)
            .AddWithValue("@ForeignUnitCost", Me.UnitCost * Me.UnitOfMeasureFactor)
            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
          End With

          cmd.ExecuteNonQuery()

        End Using

      End Using
    End Sub

#End Region

#Region " ITracking Transaction Line "

    ''' <summary>
    ''' Auto-implemented and False by default; only the interface can set it.
    ''' </summary>
    <DefaultValue(False)>
    Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

    Private ReadOnly Property IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
      Get
        ' Sales return lines are never reported as part of a stocktake.
        Return False
      End Get
    End Property

    Private ReadOnly Property IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
      Get
        ' Sales return lines are never reported as part of a stock transfer.
        Return False
      End Get
    End Property

    Private Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
      ' Tracking is rebuilt only while rules are in the fetch or default state, and the assignment
      ' skips the usual property checks.
      If Me.RuleState = Validation.ValidationRuleState.OnFetch OrElse Me.RuleState = Validation.ValidationRuleState.Default Then
        Using Me.BypassPropertyChecks
          Me.Tracking = TransactionLineTracking.GetObject(target)
        End Using
      End If
    End Sub

    Private ReadOnly Property Quantity() As Decimal Implements ITrackingTransactionLine.Quantity
      Get
        ' Absolute base quantity rounded to 4 places; QuantityReturn -2 with factor 12 gives 24.
        Return Math.Abs(Decimal.Round(Me.QuantityReturn * Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
      End Get
    End Property

    Private ReadOnly Property LocationDetails1() As Inventory.LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
      Get
        Return Me.LocationDetails
      End Get
    End Property

    Private ReadOnly Property DestinationLocationDetails() As Inventory.LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
      Get
        ' A return has a single location, so no destination is reported.
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property TransactionParent() As ITransaction Implements ITrackingTransactionLine.TransactionParent
      Get
        ' The root transaction, not the immediate line list.
        Return RootParent
      End Get
    End Property

    Private ReadOnly Property StockIn1() As Boolean Implements ITrackingTransactionLine.StockIn
      Get
        ' Always True; CanWriteProperty passes this into IsTrackingRequired.
        Return True
      End Get
    End Property

    Private ReadOnly Property SourceDocumentLineId1() As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
      Get
        ' Maps the base class's SourceLineId onto the interface member.
        Return SourceLineId
      End Get
    End Property

    Private ReadOnly Property SourceDocumentType1() As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
      Get
        ' An empty source type falls back to Journal. Otherwise the stored text goes through
        ' ToFieldName and is parsed as a TransactionType, and a name with no match makes
        ' Enum.Parse throw.
        Return If(String.IsNullOrEmpty(SourceDocumentType), TransactionType.Journal, CType([Enum].Parse(GetType(TransactionType), SourceDocumentType.ToFieldName), TransactionType))
      End Get
    End Property

    Private ReadOnly Property RuleState1() As Validation.ValidationRuleState _
                   Implements ITrackingTransactionLine.RuleState
      Get
        ' Exposes the base RuleState through the interface, as UpdateTrackingDetails reads it.
        Return MyBase.RuleState
      End Get
    End Property

#Region "Unused Line Interface Requirements"

    Private ReadOnly Property CustomerId() As Integer Implements ITrackingTransactionLine.CustomerId
      Get
        ' Zero when no customer is attached.
        Return If(CustomerDetails Is Nothing, 0, Me.CustomerDetails.Id)
      End Get
    End Property

    ''' <summary>
    ''' Supplier, job, service item and service request report zero for this line.
    ''' </summary>
    Private ReadOnly Property SupplierId() As Integer Implements ITrackingTransactionLine.SupplierId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property JobId() As Integer Implements ITrackingTransactionLine.JobId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ServiceItemId() As Integer _
        Implements ITrackingTransactionLine.ServiceItemId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ServiceRequestId() As Integer _
        Implements ITrackingTransactionLine.ServiceRequestId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property TransactionDate1() As Date _
       Implements ITrackingTransactionLine.TransactionDate
      Get
        ' Exposes TransactionDate through the interface.
        Return Me.TransactionDate
      End Get
    End Property

    Private ReadOnly Property TrackedUnitCost() As Decimal _
         Implements ITrackingTransactionLine.TrackedUnitCost
      Get
        ' Cost per base unit in base currency; the database write multiplies this by the
        ' unit-of-measure factor.
        Return BaseUnitCost
      End Get
    End Property

    Private ReadOnly Property TransactionLineId() As Integer _
        Implements ITrackingTransactionLine.TransactionLineId
      Get
        ' The same Id keys the deletion of old tracking details in OnBeforeInsertUpdate.
        Return Me.Id
      End Get
    End Property

    Private ReadOnly Property WriteTrackingOnProcess1 As Boolean _
                        Implements ITrackingTransactionLine.WriteTrackingOnProcess
      Get
        ' Always True for this line type.
        Return True
      End Get
    End Property

    Private ReadOnly Property TransactionNumber() As String _
        Implements ITrackingTransactionLine.TransactionNumber
      Get
        ' Empty until the line is in a list; then read from the root transaction through the
        ' parent list.
        Return If(Parent Is Nothing, String.Empty, DirectCast(Parent, ISalesTransactionLineList).RootParent.TransactionNumber)
      End Get
    End Property

    Private ReadOnly Property UpdateTracking() As Boolean Implements ITrackingTransactionLine.UpdateTracking
      Get
        ' Taken from the cached product details.
        Return Me.ProductDetails.DoesTrackingNeedUpdating
      End Get
    End Property

    Private ReadOnly Property ChildLineId() As Integer _
                  Implements ITrackingTransactionLine.ChildLineId
      Get
        ' This line has no child lines to report.
        Return 0
      End Get
    End Property

#End Region

#End Region

  End Class

#End Region 'END OF CLASS

End Namespace
