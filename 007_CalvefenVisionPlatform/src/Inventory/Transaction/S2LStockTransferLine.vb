' Represents one line of a stock transfer that moves a product out of a service request (Source
' holds the service request id) into an inventory location (Destination). Cost comes from the
' product's unit cost at the destination. UpdateCost, PropertyHasChanged and the ChangeQuantity
' and ChangeCost rules keep it in step, and the rules act only while RuleState is NotSet and the
' parent transfer is unprocessed. DoProcess values the stock at the destination, and the posting
' members then build inventory, service and general ledger lines from Cost, DestinationStockValue
' and Charge. Persistence uses CSLA child data portal methods: fetch from a reader, then merge or
' delete through stored procedures.
Imports Csla, Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Inventory.Extensions
Imports Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Transaction

  ''' <summary>
  ''' Product Service to Location Stock Transfer Type ProductServiceLocation.ServiceToLocation
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()> _
  Public NotInheritable Class S2LStockTransferLine
    Inherits StockTransferLine
    Implements IServiceTransferLine

#Region " Properties "

    ''' <summary>
    ''' Cost per base unit at the destination. UpdateCost sets it from OriginalUnitCost, ChangeCost
    ''' and Child_Fetch set it from UnitCost, and ChangeQuantity multiplies it back into Cost when
    ''' the quantity changes. Shadows hides any base member with the same name.
    ''' </summary>
    Protected Shared Shadows ReadOnly _DestinationUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(S2LStockTransferLine), New PropertyInfo(Of Decimal)("DesintationUnitCost"))
    ''' <summary>
    ''' Destination Unit Cost
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DestinationUnitCost As Decimal
      Get
        Return GetProperty(_DestinationUnitCostProperty)
      End Get
    End Property

#End Region

#Region " Delegates "

    ''' <summary>
    ''' Get Location Details of the Transfer From Location
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property DestinationLocationDetails As LocationDetailInfo
      Get
        ' Resolved through the shared DetailInfoCache, keyed by the Destination location id.
        Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Destination)
      End Get
    End Property

    ''' <summary>
    ''' Get Details of the Service as a Serive Request
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SourceServiceRequestDetails As Platform.Service.ServiceRequestDetailInfo
      Get
        ' For this transfer type Source holds a service request id rather than a location id, so
        ' it is resolved as a ServiceRequestDetailInfo.
        Return DetailInfoCache.GetCache.GetObject(Of Platform.Service.ServiceRequestDetailInfo)(Source)
      End Get
    End Property

    ''' <summary>
    ''' No Source Location - Not Used in our Case
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property SourceLocationDetails As LocationDetailInfo
      Get
        ' There is no source location for this line type, so the lookup uses id 0 instead of
        ' Source, which holds a service request id here.
        Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(0)
      End Get
    End Property

    ''' <summary>
    ''' Maps the interface's service request to the Source service request, so code working through
    ''' IServiceTransferLine reaches the same details.
    ''' </summary>
    Public ReadOnly Property ServiceRequestDetails As Platform.Service.ServiceRequestDetailInfo Implements IServiceTransferLine.ServiceRequestDetails
      Get
        Return SourceServiceRequestDetails
      End Get
    End Property

    ''' <summary>
    ''' Maps the interface's location to the destination, because the destination is the only
    ''' location on this line.
    ''' </summary>
    Public Shadows ReadOnly Property LocationDetails As LocationDetailInfo Implements IServiceTransferLine.LocationDetails
      Get
        Return DestinationLocationDetails
      End Get
    End Property

    ''' <summary>
    ''' The work-in-progress accounts come from the service group of the request's service item.
    ''' AddGeneralLedgerPostings uses them to move Cost between the two WIP controls.
    ''' </summary>
    Public ReadOnly Property ClosingWorkInProgressControl As AccountDetailInfo
      Get
        Return ServiceRequestDetails.ServiceItem.ServiceGroup.ClosingWorkInProgressControl
      End Get
    End Property

    Public ReadOnly Property WorkInProgressControl As AccountDetailInfo
      Get
        Return ServiceRequestDetails.ServiceItem.ServiceGroup.WorkInProgressControl
      End Get
    End Property

    Public ReadOnly Property PurchasesControl As AccountDetailInfo
      Get
        Return ServiceRequestDetails.ServiceItem.ServiceGroup.PurchasesControl
      End Get
    End Property

#End Region

#Region " Posting Details "
    ''' <summary>
    ''' Builds a single inventory posting into Destination with Cost, DestinationStockValue and
    ''' BaseQuantity. The description falls back to "Inventory Transfer" when the transfer has none.
    ''' </summary>
    Public Overrides ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine)
      Get
        Dim Output As New List(Of IPostICTransactionLine)
        ' Requires Parent to implement IStockTransferLineList and its root parent to be a
        ' StockTransfer. Any other parent makes the cast throw InvalidCastException.
        Dim parentTransfer As StockTransfer = CType(CType(Parent, IStockTransferLineList).RootParent, StockTransfer)

        Output.Add(ICPosting.NewObject(Me.Product, Destination, Cost, 0, DestinationStockValue, 0, BaseQuantity, 0, _
                             If(String.IsNullOrEmpty(parentTransfer.Description), "Inventory Transfer", parentTransfer.Description),
                             parentTransfer.TransactionNumber, "", parentTransfer.TransactionDate, parentTransfer.TransactionType, _
                             Id, 0))
        Return Output
      End Get
    End Property

#End Region

#Region " Business Methods "

    ''' <summary>
    ''' Values the stock at the destination. The unit cost passed in is (Cost + LandedCost) /
    ''' BaseQuantity rounded to 4 places, and the result is rounded to the currency's decimals.
    ''' Example: Cost 100, LandedCost 5 and BaseQuantity 3 give 35.0000. A BaseQuantity of zero
    ''' raises DivideByZeroException.
    ''' </summary>
    Public Overrides Sub DoProcess()
      ' Get the valuation of the stock
      LoadProperty(_DestinationStockValueProperty, Decimal.Round(ProductDetails.GetStockCost(Destination, BaseQuantity, 0, Decimal.Round((Cost + LandedCost) / BaseQuantity, 4, MidpointRounding.AwayFromZero), TrackingCommon.GetSerialNumberIds(Me)), UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
    End Sub

#End Region

#Region " Validation "

    ''' <summary>
    ''' Runs inside DoInsertUpdate before the merge. A cost the user cannot edit is recomputed, so
    ''' standard-cost lines are saved at the current unit cost.
    ''' </summary>
    Protected Overrides Sub OnBeforeInsertUpdate(isPosted As Boolean)
      If Not CanWriteProperty(_costProperty.Name) Then UpdateCost()

      If isPosted = True Then
        ' On posting, the tracking child is marked dirty with property checks bypassed, so
        ' FieldManager.UpdateChildren later saves it even if it was unchanged.
        Using BypassPropertyChecks
          If Tracking IsNot Nothing Then
            Tracking.MarkAsDirty()
          End If
        End Using
      End If

      ' Delete the Old Tracking Objects
      DeleteOldTrackingDetails(Id)
    End Sub

#Region " Must Clone Properties "

    ''' <summary>
    ''' Exposes the protected CSLA MarkDirty to other code in the same assembly.
    ''' </summary>
    Friend Sub MarkDirty()
      MyBase.MarkDirty()
    End Sub

#End Region

    ''' <summary>
    ''' Posts the product cost against the service request in Source. Quantity and Charge are
    ''' negated, which records the product leaving the request, while Cost is passed as is.
    ''' </summary>
    Friend Overrides Sub AddServiceLedgerPostings(ByVal output As List(Of IPostSVTransactionLine))
      Dim parentTransfer As StockTransfer = CType(CType(Parent, IStockTransferLineList).RootParent, StockTransfer)
      output.Add(SVPosting.NewProductCost(Source, Product, Id, -Quantity, 0, Cost, -Charge, ProductDetails.Description, parentTransfer.TransactionNumber, "", parentTransfer.TransactionDate, TransactionType.StockTransfer, 0, 0, TransactionType.StockTransfer))
    End Sub

    ''' <summary>
    ''' The accounts come from the product group when the product posts by group, otherwise from the
    ''' destination location. Each pair of postings swaps the two amount arguments so it balances.
    ''' Example: DestinationStockValue 35 and Cost 34 put 69 on each side.
    ''' </summary>
    Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))
      Dim InventoryControl As Integer = 0
      Dim CostOfSales As Integer = 0
      If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
        CostOfSales = ProductDetails.Group.CostOfServiceControl.Id
        InventoryControl = ProductDetails.Group.InventoryControl.Id
      Else
        CostOfSales = DestinationLocationDetails.CostOfServiceControl.Id
        InventoryControl = DestinationLocationDetails.InventoryControl.Id
      End If

      AutoPostings.Add(GLPosting.NewObject(CostOfSales, 0, DestinationStockValue, _
                                           "AUTOPOSTING", CType(RootParent, StockTransfer).TransactionNumber, _
                                           "", RootParent.TransactionDate, TransactionType, 0))
      AutoPostings.Add(GLPosting.NewObject(InventoryControl, DestinationStockValue, 0, _
                                           "AUTOPOSTING", CType(RootParent, StockTransfer).TransactionNumber, _
                                           "", RootParent.TransactionDate, TransactionType, 0))
      AutoPostings.Add(GLPosting.NewObject(ClosingWorkInProgressControl.Id, Cost, 0, _
                                           "AUTOPOSTING", CType(RootParent, StockTransfer).TransactionNumber, _
                                           "", RootParent.TransactionDate, TransactionType, 0))
      AutoPostings.Add(GLPosting.NewObject(WorkInProgressControl.Id, 0, Cost, _
                                           "AUTOPOSTING", CType(RootParent, StockTransfer).TransactionNumber, _
                                           "", RootParent.TransactionDate, TransactionType, 0))
    End Sub

    ''' <summary>
    ''' OriginalUnitCost is the product's unit cost at the destination when that location is valid,
    ''' otherwise 0. In the condition, Or binds tighter than AndAlso, which binds tighter than
    ''' OrElse. The values are overwritten when a fetch or update flag is set and cost is not
    ''' writable, or when RuleState is NotSet. Example: BaseQuantity 3 at 1.2345 with 2 decimals
    ''' gives Cost 3.70.
    ''' </summary>
    Protected Overrides Sub UpdateCost(Optional ByVal propertyName As String = "")
      Dim DestinationDecimals As Integer = UserDefaultManager.GetManager.CM.Currency.Decimals

      LoadProperty(_originalUnitCostProperty, If(DestinationLocationDetails.IsValid, ProductDetails.GetUnitCost(Destination, 0, BaseQuantity, Nothing, TrackingCommon.GetSerialNumberIds(Me)), 0))
      ' Do not automatically update the values, If they have already been changed, 
      If ((RuleState And ValidationRuleState.OnFetch) = ValidationRuleState.OnFetch Or
        (RuleState And ValidationRuleState.OnUpdate) = ValidationRuleState.OnUpdate) AndAlso CanWriteProperty(_costProperty.Name) = False OrElse
        RuleState = ValidationRuleState.NotSet Then

        LoadProperty(_DestinationUnitCostProperty, OriginalUnitCost)
        LoadProperty(_costProperty, Decimal.Round(BaseQuantity * DestinationUnitCost, DestinationDecimals, MidpointRounding.AwayFromZero))
      End If
    End Sub

    ''' <summary>
    ''' The base handling runs first. Changing the destination, product or unit of measure changes
    ''' which unit cost applies, so cost is recalculated.
    ''' </summary>
    Protected Overrides Sub PropertyHasChanged(propertyName As String)
      MyBase.PropertyHasChanged(propertyName)

      If propertyName.Equals(_destinationProperty.Name) OrElse ' Location
         propertyName.Equals(_productProperty.Name) OrElse ' Product
         propertyName.Equals(_unitOfMeasureProperty.Name) Then ' Unit of Measure
        UpdateCost()
      End If
    End Sub

#End Region

#Region " Authorizations "

    ''' <summary>
    ''' Also decides, in UpdateCost, OnBeforeInsertUpdate and Child_Fetch, whether a stored cost is
    ''' kept or replaced by the computed one.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(_costProperty.Name) Then
        ' Only allow changes to Cost Property if the Product is Set and the Location is Specified and the Costing Method is not Standard
        Return Destination <> 0 AndAlso ProductDetails.IsValid AndAlso ProductDetails.CostingMethod <> InventoryCostingMethod.Standard
      ElseIf propertyName.Equals(_trackingProperty.Name) Then
        ' Tracking can be edited only on lines that are included in the transfer.
        Return IncludedInStockTransfer ' Can only set the Tracking on the row if it is marked as Included in Transfer
      ElseIf propertyName.Equals(_chargeProperty.Name) Then
        ' Charge stays editable whatever the base class allows.
        Return True
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

#End Region

#Region " Child Events "

    ''' <summary>
    ''' A change inside the tracking child is raised as a change of the tracking property. Through
    ''' the dependency on quantity, this makes the rules tied to tracking and quantity run again.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
      Call MyBase.OnChildChanged(e)

      If TryCast(e.ChildObject, TransactionLineTracking) IsNot Nothing Then
        PropertyHasChanged(_trackingProperty.Name)
      End If
    End Sub

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Rules registered with a higher priority number run after lower ones. ChangeQuantity,
    ''' ChangeCost and CalculateCharge therefore run after the priority-1 StopCostsValidated rule.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of S2LStockTransferLine)(AddressOf IsValidServiceRequest, _sourceProperty)
      ValidationRules.AddRule(Of S2LStockTransferLine)(AddressOf IsValidLocation, _destinationProperty)
      ValidationRules.AddRule(Of S2LStockTransferLine)(AddressOf StopCostsValidated, [_sourceProperty], 1)
      ValidationRules.AddRule(Of S2LStockTransferLine)(AddressOf ChangeQuantity, _quantityProperty, 2)

      ValidationRules.AddRule(Of S2LStockTransferLine)(AddressOf ChangeCost, [_costProperty], 2)
      ValidationRules.AddRule(Of S2LStockTransferLine)(AddressOf CalculateCharge, _costProperty, 2)
      ValidationRules.AddRule(Of S2LStockTransferLine)(AddressOf CalculateCharge, _quantityProperty, 2)
      ValidationRules.AddRule(Of S2LStockTransferLine)(AddressOf CalculateCharge, _unitOfMeasureProperty, 2)

      'Common Tracking Validation Rules
      ValidationRules.AddTrackingRules(Of S2LStockTransferLine)(_productProperty, _sourceProperty, _quantityProperty, _trackingProperty)

      'Used to Refresh the Product from a Source Location to the selected Destination Location
      ValidationRules.AddDependentProperty(_destinationProperty, _quantityProperty)
      ' VB names are case-insensitive, so _SourceProperty is the same field as _sourceProperty.
      ' Changing the destination re-runs both the source and quantity rules.
      ValidationRules.AddDependentProperty(_destinationProperty, _SourceProperty)

      ValidationRules.AddDependentProperty(_trackingProperty, _quantityProperty)
    End Sub

    ''' <summary>
    ''' Acts only in the NotSet rule state and only once the line has a root parent, because pricing
    ''' needs the transaction date and the defaults. The lookup uses the absolute quantity in base
    ''' units.
    ''' </summary>
    Protected Shared Shadows Function CalculateCharge(target As S2LStockTransferLine, e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.NotSet OrElse target.RootParent Is Nothing Then Return True

      If target.ProductDetails.IsValid Then
        With target.ProductDetails.GetSalesPrice(target.ServiceRequestDetails.ServiceItem, target.ServiceRequestDetails.Customer,
                                                 target.ServiceRequestDetails.Priority, target.RootParent.TransactionDate,
                                                  Math.Abs(target.Quantity) * target.UnitOfMeasureFactor, 0,
                                                 target.RootParent.Defaults.IC.SalesPricePrecision,
                                                 target.RootParent.Defaults.DR.AlwaysUseSpecialPrices, 1, 0)
          ' A zero price leaves the charge as it is. Otherwise the price is per base unit and is
          ' scaled up by the unit-of-measure factor.
          If .ExclusiveUnitPrice = 0 Then Return True
          target.Charge = .ExclusiveUnitPrice * target.UnitOfMeasureFactor
          ' Example: a unit price of 10, a factor of 12, a discount of 5% and Quantity 2 give 120,
          ' then 114, then a Charge of 228. A negative Quantity gives a negative charge.
          target.Charge -= target.Charge * (.DiscountPercentage / 100)
          target.Charge *= target.Quantity
        End With

      End If

      Return True
    End Function

    ''' <summary>
    ''' Lines on a processed transfer are accepted unchanged. LocationDetails is the destination.
    ''' The order of the checks matters: validity is tested before Active and the id are read.
    ''' </summary>
    Protected Shared Shadows Function IsValidLocation(target As S2LStockTransferLine, e As RuleArgs) As Boolean

      If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, IProcessable).IsProcessed Then Return True

      If Not target.LocationDetails.IsValid Then
        e.Description = "A valid Location must be selected"
        Return False
      End If

      If Not target.LocationDetails.Active Then
        e.Description = "Location must be active"
        Return False
      End If

      If target.LocationDetails.Id = ELSEWHERE_LOCATION Then
        e.Description = "Elsewhere is not valid for this transaction type"
        Return False
      End If

      ' The product must list this location with AllowJobs set. A location the product has no
      ' record for fails the same way as one that disallows jobs.
      If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id.Equals(target.LocationDetails.Id) AndAlso obj.AllowJobs = True) Then
        e.Description = "A valid location that allows service transactions from the product must be selected"
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Sums BaseQuantity over the sibling lines with the same product and Source, this line
    ''' included. Returns 0 when the parent is not a StockTransferLineList.
    ''' </summary>
    Private Function GetStockUsedForLocation(ProductId As Integer, LocationId As Integer) As Decimal
      If TypeOf (Parent) Is StockTransferLineList Then
        Return (From obj In DirectCast(Parent, StockTransferLineList)
               Where obj.Product = ProductId _
               AndAlso obj.Source = LocationId _
               Select obj.BaseQuantity).Sum()
      End If
      Return 0
    End Function

    ''' <summary>
    ''' Recomputes Cost from DestinationUnitCost and BaseQuantity. It is skipped during fetch and
    ''' update states, on processed transfers and while tracking is changing. Example: 2.5 × 6 gives
    ''' 15.00. LoadProperty sets Cost without raising another property change.
    ''' </summary>
    Private Shared Function ChangeQuantity(target As S2LStockTransferLine, e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.NotSet Then Return True

      If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, IProcessable).IsProcessed Then Return True

      If target.TrackingIsChanging Then Return True

      target.LoadProperty(_costProperty, Decimal.Round(target.DestinationUnitCost * target.BaseQuantity, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
      Return True
    End Function

    ''' <summary>
    ''' Keeps DestinationUnitCost equal to UnitCost after the cost is edited, so a later quantity
    ''' change scales from the edited unit cost, not the original one.
    ''' </summary>
    Private Shared Function ChangeCost(target As S2LStockTransferLine, e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.NotSet Then Return True

      If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, IProcessable).IsProcessed Then Return True

      target.LoadProperty(_DestinationUnitCostProperty, target.UnitCost)
      Return True
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Creates a new child through the CSLA data portal, which calls the parameterless
    ''' Child_Create.
    ''' </summary>
    Friend Shared Shadows Function NewObject() As S2LStockTransferLine
      Return DataPortal.CreateChild(Of S2LStockTransferLine)()
    End Function

    ''' <summary>
    ''' Fetches a child through the data portal, which calls Child_Fetch with the same reader row.
    ''' </summary>
    Friend Shared Shadows Function GetObject(edr As ExtendedSafeDataReader) As S2LStockTransferLine
      Return DataPortal.FetchChild(Of S2LStockTransferLine)(edr)
    End Function

    ''' <summary>
    ''' Creates a child from another transfer line; the data portal calls the Child_Create overload
    ''' that takes an IStockTransferLine.
    ''' </summary>
    Protected Friend Shared Shadows Function NewObject(source As IStockTransferLine) As S2LStockTransferLine
      Return DataPortal.CreateChild(Of S2LStockTransferLine)(source)
    End Function

#Region " DataPortal "

    ''' <summary>
    ''' A new line gets the next id, no destination and the ServiceToLocation type. Rules are then
    ''' checked in the OnFetch state, so the NotSet-only rules do not overwrite values.
    ''' </summary>
    Protected Overrides Sub Child_Create()
      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_DestinationProperty, 0)
      LoadProperty(_transferTypeProperty, TransferType.ServiceToLocation)

      CheckRules(ValidationRuleState.OnFetch)
    End Sub

    ''' <summary>
    ''' The type, Source and Destination are set before the base copy runs, so no location id from
    ''' the source line is carried over as a service request.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal source As IStockTransferLine)
      LoadProperty(_transferTypeProperty, TransferType.ServiceToLocation)
      LoadProperty(_SourceProperty, 0)
      LoadProperty(_destinationProperty, 0)

      MyBase.Child_Create(source)
    End Sub

    ''' <summary>
    ''' Maps the row onto the line, with the ServiceRequestId column going into Source.
    ''' DestinationUnitCost is set from UnitCost once the stored cost and quantity fields are
    ''' loaded. Rules run in the OnFetch state before cost is reconsidered.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        LoadProperty(_transferTypeProperty, TransferType.ServiceToLocation)
        LoadProperty(_IdProperty, .GetInteger("TransferLineId"))
        LoadProperty(_ProductProperty, .GetInteger("ProductId"))
        LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))

        LoadProperty(_SourceProperty, .GetInteger("ServiceRequestId"))
        LoadProperty(_destinationProperty, .GetInteger("ToLocation"))
        LoadProperty(_chargeProperty, .GetDecimal("Charge"))

        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
        LoadProperty(_costProperty, .GetDecimal("Cost"))
        LoadProperty(_DestinationUnitCostProperty, UnitCost)
        LoadProperty(_notesProperty, .GetString("Notes"))

        LoadProperty(_trackingProperty, TransactionLineTracking.GetObject(Me))
        CheckRules(ValidationRuleState.OnFetch)

        'Rule against the Destination Location if Not Valid then Validation Rule Cost = Original Unit Cost
        If Not CanWriteProperty(_costProperty.Name) Then UpdateCost()
      End With
    End Sub

    ''' <summary>
    ''' Deletes the stored line by its id through a stored procedure on the platform company
    ''' connection.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()
      Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[deleteTransferLine]"
          cmd.Parameters.AddWithValue("@TransferLineId", Id)

          ' Execute the Command
          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate, because the merge procedure handles both cases.
    ''' </summary>
    Private Overloads Sub Child_Insert(parent As StockTransfer, ByVal isPosted As Boolean)
      DoInsertUpdate(parent, isPosted)
    End Sub

    '''' Update Existing StockTransferLine in the Database
    Private Overloads Sub Child_Update(parent As StockTransfer, ByVal isPosted As Boolean)
      DoInsertUpdate(parent, isPosted)
    End Sub

    ''' <summary>
    ''' Order of steps: open the connection, prepare the line, merge, read back the id, update the
    ''' children with isPosted, then run OnAfterInsertUpdate.
    ''' </summary>
    Private Overloads Sub DoInsertUpdate(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
      Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        OnBeforeInsertUpdate(isPosted)

        Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[mergeTransferLine]"

          ' InputOutput lets the merge procedure return the id it stores. Id is reloaded from it
          ' before the children are updated.
          cmd.Parameters.AddWithValue("@TransferLineId", Id).Direction = ParameterDirection.InputOutput
          cmd.Parameters.AddWithValue("@TransferId", parent.Id)
          cmd.Parameters.AddWithValue("@TransferTypeId", TransferType)

          cmd.Parameters.AddWithValue("@ProductId", Product)
          cmd.Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
          cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
          cmd.Parameters.AddWithValue("@ServiceRequestId", Source)
          cmd.Parameters.AddWithValue("@ToLocation", Destination)
          cmd.Parameters.AddWithValue("@Charge", Charge)
          cmd.Parameters.AddWithValue("@Quantity", Quantity)
          cmd.Parameters.AddWithValue("@Cost", Cost)
          cmd.Parameters.AddWithValue("@LandedCost", LandedCost)
          cmd.Parameters.AddWithValue("@Notes", Notes)
          cmd.Parameters.AddWithValue("@LineNo", LineNo)
          cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

          ' Execute the Command
          cmd.ExecuteNonQuery()

          ' Update Values From the Result
          LoadProperty(_IdProperty, Convert.ToInt32(cmd.Parameters("@TransferLineId").Value))

          ' Update the Children
          FieldManager.UpdateChildren(Me, isPosted)
        End Using

        ' Runs after the children are saved, still inside the same connection scope.
        OnAfterInsertUpdate(isPosted)

      End Using
    End Sub


#End Region


#End Region

  End Class


End Namespace
