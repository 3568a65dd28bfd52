' Models one location-to-location line of a stock transfer as a CSLA child business object. It
' prices the quantity moved, validates the locations and the stock on hand, and turns the line
' into inventory and general ledger postings. Whenever source, destination, product, unit of
' measure or quantity change, cost flows from the source location's unit cost into
' OriginalUnitCost, DestinationUnitCost and Cost, and validation rules keep those three in step.
' DoProcess sets the destination stock value, which InventoryPosting and AddGeneralLedgerPostings
' both read. Either end may be ELSEWHERE_LOCATION, and then that side's postings and its location
' parameter are skipped.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Authorisation
Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Services
Imports Calvefen.Vision.Platform.Services.Definitions
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Data.GenericDataAccess

Namespace Inventory.Transaction

    <Serializable()>
    Public NotInheritable Class L2LStockTransferLine
        Inherits StockTransferLine

#Region "Business Methods"

        ''' <summary>
        ''' Unit cost applied at the destination. It has no setter and is filled by LoadProperty in
        ''' UpdateCost, ChangeCost and Child_Fetch, so ChangeQuantity can rebuild Cost from it.
        ''' </summary>
        Protected Shared ReadOnly _DestinationUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(L2LStockTransferLine), New PropertyInfo(Of Decimal)("DesintationUnitCost"))

        ''' <summary>
        ''' Source location details come from the shared detail cache, keyed by the Source id, so
        ''' repeated reads do not reload them.
        ''' </summary>
        Public Overrides ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Source)
            End Get
        End Property

        Public Overrides ReadOnly Property DestinationLocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Destination)
            End Get
        End Property

        ''' <summary>
        ''' Builds up to two inventory postings, one per real end of the transfer. The source
        ''' posting puts OriginalCost and BaseQuantity in the slots that the destination posting
        ''' leaves zero, and the destination posting uses Cost, DestinationStockValue and
        ''' BaseQuantity in the mirrored slots.
        ''' </summary>
        Public Overrides ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine)
            Get
                Dim results = New List(Of IPostICTransactionLine)

                ' Assumes the line sits in an IStockTransferLineList whose root is a
                ' StockTransfer. The DirectCast throws for any other parent.
                Dim Transfer = DirectCast(DirectCast(Parent, IStockTransferLineList).RootParent, StockTransfer)

                If (Not Me.Source = ELSEWHERE_LOCATION) Then
                    ' A blank transfer description falls back to "Inventory Transfer" so every
                    ' posting carries some text.
                    results.Add(ICPosting.NewObject(Me.Product,
                                                    Me.Source,
                                                    0,
                                                    OriginalCost,
                                                    0,
                                                    OriginalCost,
                                                    0,
                                                    BaseQuantity,
                                                    If(String.IsNullOrEmpty(Transfer.Description),
                                                       "Inventory Transfer",
                                                       Transfer.Description),
                                                    Transfer.TransactionNumber,
                                                    "",
                                                    Transfer.TransactionDate,
                                                    Transfer.TransactionType,
                                                    Id,
                                                    0))
                End If

                If (Not Me.Destination = ELSEWHERE_LOCATION) Then
                    results.Add(ICPosting.NewObject(Me.Product,
                                                    Me.Destination,
                                                    Cost,
                                                    0,
                                                    DestinationStockValue,
                                                    0,
                                                    BaseQuantity,
                                                    0,
                                                    If(String.IsNullOrEmpty(Transfer.Description),
                                                       "Inventory Transfer",
                                                       Transfer.Description),
                                                    Transfer.TransactionNumber,
                                                    "",
                                                    Transfer.TransactionDate,
                                                    Transfer.TransactionType,
                                                    Id,
                                                    0))
                End If

                Return results
            End Get
        End Property

        ''' <summary>
        ''' Decides whether tracking is handled as stock coming in. With AllowTrackingOnStockIn, any
        ''' line with a real destination counts. Otherwise it counts only when
        ''' AllowTrackingOnStockOut is set, the source is elsewhere and the destination is real. For
        ''' example, elsewhere to location 5 with only stock-out tracking gives True, while location
        ''' 3 to location 5 gives False.
        ''' </summary>
        Protected Overrides ReadOnly Property StockIn As Boolean
            Get
                If ProductDetails.AllowTrackingOnStockIn Then
                    Return (Destination <> ELSEWHERE_LOCATION)
                Else
                    If ProductDetails.AllowTrackingOnStockOut AndAlso _
                        Source = ELSEWHERE_LOCATION Then
                        Return (Destination <> ELSEWHERE_LOCATION)
                    Else
                        Return False
                    End If
                End If
            End Get
        End Property

        Public ReadOnly Property DestinationUnitCost As Decimal
            Get
                Return GetProperty(_DestinationUnitCostProperty)
            End Get
        End Property

        Friend Overloads Overrides ReadOnly Property ApplyLandingCost As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub DoProcess()
            ' Serial-costed products skip this step because OnBeforeInsertUpdate reloads their
            ' original unit cost when the line is posted. An invalid source location gives an
            ' original unit cost of 0.
            If ProductDetails.CostingMethod <> InventoryCostingMethod.Serial Then
                LoadProperty(_OriginalUnitCostProperty, If(LocationDetails.IsValid,
                                           ProductDetails.GetUnitCost(Source, 0, BaseQuantity, , TrackingCommon.GetSerialNumberIds(Me)),
                                           0))
            End If
            ' The destination stock value is priced from the unit cost including landed cost,
            ' rounded to four places, and the result is rounded to the currency's decimals. For
            ' example, Cost 100, LandedCost 10 and BaseQuantity 4 pass 27.5 as the unit cost to
            ' GetStockCost.
            LoadProperty(_DestinationStockValueProperty, Math.Round(ProductDetails.GetStockCost(Destination, BaseQuantity, 0, Math.Round((Cost + LandedCost) / BaseQuantity, 4, MidpointRounding.AwayFromZero), TrackingCommon.GetSerialNumberIds(Me)),
                                                       UserDefaultManager.GetManager.CM.Currency.Decimals,
                                                       MidpointRounding.AwayFromZero))
        End Sub

        ''' <summary>
        ''' Runs inside the save's connection scope, before the merge procedure. It refreshes cost
        ''' when the user could not set it, reloads serial costs on posting, and clears tracking
        ''' details stored earlier for this line id.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(ByVal isPosted As Boolean)
            ' A Cost the user cannot write, for example under Standard costing or with an
            ' elsewhere destination, is always recalculated rather than saved as loaded.
            If CanWriteProperty(_CostProperty.Name) = False Then
                Me.UpdateCost()
            End If

            'Re-Get For Serial
            If isPosted Then
                If ProductDetails.CostingMethod = InventoryCostingMethod.Serial Then
                    LoadProperty(_OriginalUnitCostProperty, If(LocationDetails.IsValid,
                                                    ProductDetails.GetUnitCost(Source, 0, BaseQuantity, , TrackingCommon.GetSerialNumberIds(Me)),
                                                    0))
                End If

                ' Marking tracking dirty under BypassPropertyChecks makes
                ' FieldManager.UpdateChildren in DoInsertUpdate write the tracking again, which
                ' matters because DeleteOldTrackingDetails runs on every save.
                Using BypassPropertyChecks
                    If Not Me.Tracking Is Nothing Then
                        Tracking.MarkAsDirty()
                    End If
                End Using
            End If
            DeleteOldTrackingDetails(Id)
        End Sub

        ''' <summary>
        ''' Exposes the base MarkDirty to the rest of the assembly.
        ''' </summary>
        Friend Overloads Sub MarkDirty()
            MyBase.MarkDirty()
        End Sub

        Friend Overrides Sub SetLandedCost(ByVal value As Decimal)
            ' Landed cost is kept to four decimal places, with midpoints rounded away from zero.
            ' For example, 1.23455 is stored as 1.2346.
            SetProperty(_LandedCost, Math.Round(value, 4, MidpointRounding.AwayFromZero))
        End Sub

        ''' <summary>
        ''' Adds a balanced pair of general ledger postings for each real end of the transfer.
        ''' Accounts come from the product group when the product posts by group, and otherwise from
        ''' the source or destination location. Under group posting both pairs hit the same two
        ''' accounts, so the net entry is the difference between OriginalCost and
        ''' DestinationStockValue.
        ''' </summary>
        Friend Overrides Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
            Dim fromControlInv As Integer = 0
            Dim fromControlCog As Integer = 0
            If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                fromControlInv = ProductDetails.Group.CostOfInventoryControl.Id
                fromControlCog = ProductDetails.Group.InventoryControl.Id
            Else
                fromControlInv = LocationDetails.CostOfInventoryControl.Id
                fromControlCog = LocationDetails.InventoryControl.Id
            End If

            Dim toControlInv As Integer = 0
            Dim toControlCog As Integer = 0
            If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                toControlInv = ProductDetails.Group.CostOfInventoryControl.Id
                toControlCog = ProductDetails.Group.InventoryControl.Id
            Else
                toControlInv = DestinationLocationDetails.CostOfInventoryControl.Id
                toControlCog = DestinationLocationDetails.InventoryControl.Id
            End If

            If (Not Me.Source = ELSEWHERE_LOCATION) Then
                ' The source pair books OriginalCost once in each amount slot across the two
                ' controls, so the pair nets to zero.
                AutoPostings.Add(GLPosting.NewObject(fromControlInv, OriginalCost, 0, "AUTOPOSTING", DirectCast(RootParent, StockTransfer).TransactionNumber, "", RootParent.TransactionDate, Me.TransactionType, 0))
                AutoPostings.Add(GLPosting.NewObject(fromControlCog, 0, OriginalCost, "AUTOPOSTING", DirectCast(RootParent, StockTransfer).TransactionNumber, "", RootParent.TransactionDate, Me.TransactionType, 0))
            End If

            If (Not Me.Destination = ELSEWHERE_LOCATION) Then
                ' The destination pair mirrors the source pair with DestinationStockValue and the
                ' amount slots reversed.
                AutoPostings.Add(GLPosting.NewObject(toControlInv, 0, DestinationStockValue, "AUTOPOSTING", DirectCast(RootParent, StockTransfer).TransactionNumber, "", RootParent.TransactionDate, Me.TransactionType, 0))
                AutoPostings.Add(GLPosting.NewObject(toControlCog, DestinationStockValue, 0, "AUTOPOSTING", DirectCast(RootParent, StockTransfer).TransactionNumber, "", RootParent.TransactionDate, Me.TransactionType, 0))
            End If
        End Sub

        ''' <summary>
        ''' Cost is recalculated before the base change handling runs, so rules and notifications
        ''' raised there already see the new Cost. The property name is passed so UpdateCost can
        ''' skip repricing when only Destination changed.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            If (propertyName.Equals(_SourceProperty.Name) OrElse
                propertyName.Equals(_DestinationProperty.Name) OrElse
                propertyName.Equals(_ProductProperty.Name) OrElse
                propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse
                propertyName.Equals(_QuantityProperty.Name)) Then
                UpdateCost(propertyName)
            End If

            MyBase.PropertyHasChanged(propertyName)
        End Sub

        ''' <summary>
        ''' Derives OriginalUnitCost, DestinationUnitCost and Cost, with Cost rounded to the
        ''' currency's decimals. An elsewhere source has no cost of its own, so the destination's
        ''' unit cost is used. Otherwise the source's unit cost is copied to the destination. For
        ''' example, BaseQuantity 3 at unit cost 1.234 with 2 decimals gives Cost 3.70.
        ''' </summary>
        Protected Overrides Sub UpdateCost(Optional propertyName As String = "")
            Dim costDecimalPoints = UserDefaultManager.GetManager.CM.Currency.Decimals

            If Source = ELSEWHERE_LOCATION Then
                LoadProperty(_DestinationUnitCostProperty,
                             ProductDetails.GetUnitCost(Destination, BaseQuantity, 0, , TrackingCommon.GetSerialNumberIds(Me)))

                LoadProperty(_CostProperty,
                             Math.Round(BaseQuantity * DestinationUnitCost, costDecimalPoints, MidpointRounding.AwayFromZero))
            Else
                ' A change to Destination alone leaves the source-based price as it is.
                If (propertyName <> _DestinationProperty.Name) Then
                    LoadProperty(_OriginalUnitCostProperty, If(LocationDetails.IsValid,
                                                           ProductDetails.GetUnitCost(Source, 0, BaseQuantity, , TrackingCommon.GetSerialNumberIds(Me)),
                                                           0))
                    LoadProperty(_DestinationUnitCostProperty, OriginalUnitCost)

                    LoadProperty(_CostProperty,
                                 Math.Round(BaseQuantity * OriginalUnitCost, costDecimalPoints, MidpointRounding.AwayFromZero))
                End If
            End If

            ' Checking Cost's rules runs ChangeCost, which resets DestinationUnitCost from
            ' UnitCost.
            ValidationRules.CheckRules(_CostProperty)
        End Sub

        ''' <summary>
        ''' Cost is editable only with a real destination, a valid product and a costing method
        ''' other than Standard. Tracking is editable only while IncludedInStockTransfer is set. All
        ''' other properties defer to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_CostProperty.Name) Then
                Return (Destination <> ELSEWHERE_LOCATION) AndAlso
                        ProductDetails.IsValid AndAlso
                       ProductDetails.CostingMethod <> InventoryCostingMethod.Standard
            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                Return IncludedInStockTransfer
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' A change inside the tracking child is raised as a change of the Tracking property so
        ''' that its rules and dependents run again.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If (TypeOf e.ChildObject Is TransactionLineTracking) Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' The priorities 2 and 5 order these rules, so the quantity rules run before ChangeCost.
        ''' The dependent property entries re-run Quantity and Source validation when Source,
        ''' Destination or Tracking changes, so stock-on-hand and same-location checks stay current.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of L2LStockTransferLine)(AddressOf IsValidLocation, _SourceProperty)
            ValidationRules.AddRule(Of L2LStockTransferLine)(AddressOf IsValidLocation, _DestinationProperty)
            ValidationRules.AddRule(Of L2LStockTransferLine)(AddressOf ValidateStockOnHand, _QuantityProperty, 2)
            ValidationRules.AddDependentProperty(_SourceProperty, _QuantityProperty)

            ValidationRules.AddRule(Of L2LStockTransferLine)(AddressOf LocationsCannotBeTheSame, _SourceProperty)
            ValidationRules.AddDependentProperty(_DestinationProperty, _SourceProperty, False)

            ValidationRules.AddRule(Of L2LStockTransferLine)(AddressOf ChangeQuantity, _QuantityProperty, 2)
            ValidationRules.AddRule(Of L2LStockTransferLine)(AddressOf ChangeCost, _CostProperty, 5)

            ' Tracking rules are tied to product, source, quantity and tracking together.
            ValidationRules.AddTrackingRules(Of L2LStockTransferLine)(_ProductProperty, _SourceProperty, _QuantityProperty, _TrackingProperty)

            ValidationRules.AddDependentProperty(_DestinationProperty, _QuantityProperty)
            ValidationRules.AddDependentProperty(_DestinationProperty, _SourceProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityProperty)
        End Sub

        ''' <summary>
        ''' Serves both location properties. It reads the changed property by name through
        ''' CallByName and parses it to an integer. Lines on a processed transfer are accepted
        ''' unchecked. A real location must have valid details and appear among the product's
        ''' locations, while ELSEWHERE_LOCATION passes both checks.
        ''' </summary>
        Protected Shared Function IsValidLocation(ByVal target As L2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Parent IsNot Nothing AndAlso DirectCast(target.Parent, IStockTransferLineList).RootParent.IsProcessed Then Return True

            Dim valueLocation As Integer = Integer.Parse(CallByName(target, e.PropertyName, CallType.Get).ToString)

            Dim IsValid As Boolean = False
            ' The property name prefix picks which set of location details applies.
            If (e.PropertyName.StartsWith("Source")) Then
                IsValid = target.LocationDetails.IsValid OrElse valueLocation = ELSEWHERE_LOCATION
            End If

            If (e.PropertyName.StartsWith("Destination")) Then
                IsValid = target.DestinationLocationDetails.IsValid OrElse valueLocation = ELSEWHERE_LOCATION
            End If

            If IsValid = False Then
                e.Description = "A valid location must be selected"
                Return False
            ElseIf valueLocation <> ELSEWHERE_LOCATION AndAlso Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id.Equals(valueLocation)) Then
                e.Description = "A valid location used by the product must be selected"
                Return False
            ElseIf valueLocation <> ELSEWHERE_LOCATION AndAlso Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id.Equals(valueLocation)) Then
                e.Description = "A valid location that can be stocked from by the product must be selected"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Fails when moving this quantity would leave the source below zero. It counts every line
        ''' in the list with the same product and source, so two lines of 6 and 5 against 10 on hand
        ''' give minus 1. The check applies only to an active, valid, stock-diminishing product at a
        ''' valid source that the product uses.
        ''' </summary>
        Private Shared Function ValidateStockOnHand(ByVal target As L2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RootParent Is Nothing Then Return True
            If target.Source = ELSEWHERE_LOCATION Then Return True

            Dim stockOnHand = target.ProductDetails.GetStockOnHand(target.Source)

            If target.ProductDetails.IsValid AndAlso
               target.ProductDetails.Active AndAlso
               target.LocationDetails.IsValid AndAlso
               target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Source) AndAlso
               target.ProductDetails.IsDiminishingStock Then

                ' A negative result is reported as a warning when negative stock is allowed and
                ' warning is switched on, and as an error when negative stock is not allowed. When
                ' negative stock is allowed and warning is off, the check is skipped.
                If Not target.ProductDetails.AllowNegativeStock OrElse target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then
                    If target.BaseQuantity > 0 AndAlso (stockOnHand - target.GetStockUsedForLocation(target.Product, target.Source)) < 0 Then
                        If target.ProductDetails.AllowNegativeStock AndAlso target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then
                            e.Severity = Csla.Validation.RuleSeverity.Warning
                            ' The available figure is shown in the line's unit of measure by
                            ' dividing base stock by UnitOfMeasureFactor.
                            e.Description = $"Stock will go into negative ({(stockOnHand.SafeDivide(target.UnitOfMeasureFactor)).ToString("0.00###")} available)"
                        Else
                            e.Severity = Csla.Validation.RuleSeverity.Error
                            e.Description = $"Stock will go into negative and is not allowed ({(stockOnHand.SafeDivide(target.UnitOfMeasureFactor)).ToString("0.00##")} available)."
                        End If
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Sums BaseQuantity over all lines in the parent list, this one included, that move the
        ''' given product out of the given location. With no StockTransferLineList parent the sum is
        ''' 0.
        ''' </summary>
        Private Function GetStockUsedForLocation(ProductId As Integer, LocationId As Integer) As Decimal
            If Not TypeOf Parent Is StockTransferLineList Then
                Return 0
            End If

            Return Aggregate obj As IStockTransferLine In DirectCast(Parent, IQueryable(Of IStockTransferLine))
                   Where obj.Product = ProductId AndAlso obj.Source = LocationId
                   Into Sum(obj.BaseQuantity)
        End Function

        ''' <summary>
        ''' Rejects elsewhere-to-elsewhere lines and lines whose two ends are the same location. It
        ''' is checked only once a product is chosen, and it is skipped when the line has no parent
        ''' or the transfer is processed.
        ''' </summary>
        Private Overloads Shared Function LocationsCannotBeTheSame(ByVal target As L2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Parent Is Nothing OrElse DirectCast(target.Parent, IStockTransferLineList).RootParent.IsProcessed Then Return True

            If target.Product <> 0 Then
                If target.Source = ELSEWHERE_LOCATION AndAlso target.Destination = ELSEWHERE_LOCATION Then
                    e.Description = "Cannot transfer elsewhere to elsewhere"
                    Return False
                End If
            End If

            If target.Product <> 0 Then
                If target.Source.Equals(target.Destination) Then
                    e.Description = "Cannot transfer to the same location"
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Reprices Cost from DestinationUnitCost when the quantity changes. For example, unit cost
        ''' 2.5 times BaseQuantity 3 gives 7.5. It is skipped during partial rule runs, on processed
        ''' transfers and while tracking is changing.
        ''' </summary>
        Private Overloads Shared Function ChangeQuantity(ByVal target As L2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.All Then Return True
            If target.Parent IsNot Nothing AndAlso DirectCast(target.Parent, IStockTransferLineList).RootParent.IsProcessed Then Return True
            If target.TrackingIsChanging Then Return True

            target.LoadProperty(_CostProperty, Math.Round(target.DestinationUnitCost * target.BaseQuantity, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            target.ValidationRules.CheckRules(_CostProperty)

            Return True
        End Function

        ''' <summary>
        ''' Keeps DestinationUnitCost in step with a Cost the user entered, so a later quantity
        ''' change reprices from it.
        ''' </summary>
        Private Overloads Shared Function ChangeCost(ByVal target As L2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Parent IsNot Nothing AndAlso DirectCast(target.Parent, IStockTransferLineList).RootParent.IsProcessed Then Return True

            target.LoadProperty(_DestinationUnitCostProperty, target.UnitCost)

            Return True
        End Function

#End Region

#Region " Factory Methods "

        Friend Overloads Shared Function NewObject() As L2LStockTransferLine
            Return DataPortal.CreateChild(Of L2LStockTransferLine)()
        End Function

        Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As L2LStockTransferLine
            Return DataPortal.FetchChild(Of L2LStockTransferLine)(edr)
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As IStockTransferLine) As L2LStockTransferLine
            Return DataPortal.CreateChild(Of L2LStockTransferLine)(source)
        End Function

        ''' <summary>
        ''' A new blank line gets the next id, the location-to-location type and zero locations. It
        ''' runs only the fetch-state rules, so it starts without errors from an empty entry.
        ''' </summary>
        Protected Overrides Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_TransferTypeProperty, TransferType.LocationToLocation)
            LoadProperty(_DestinationProperty, 0)
            LoadProperty(_SourceProperty, 0)

            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' The type and locations are set before the base copies values from the given line, so
        ''' those copied values win over the zeros.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal source As IStockTransferLine)
            LoadProperty(_TransferTypeProperty, TransferType.LocationToLocation)
            LoadProperty(_SourceProperty, 0)
            LoadProperty(_DestinationProperty, 0)

            MyBase.Child_Create(source)
        End Sub

        ''' <summary>
        ''' Loads a stored line from the reader columns.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("TransferLineId"))

                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_SourceProperty, .GetInteger("FromLocation"))
                LoadProperty(_DestinationProperty, .GetInteger("ToLocation"))

                If Source = 0 Then LoadProperty(_SourceProperty, 0)
                If Destination = 0 Then LoadProperty(_DestinationProperty, 0)

                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))

                LoadProperty(_CostProperty, .GetDecimal("Cost"))
                ' DestinationUnitCost is rebuilt from the stored Cost through UnitCost, because it
                ' is not read from the reader.
                LoadProperty(_DestinationUnitCostProperty, Me.UnitCost)
                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

                CheckRules(Validation.ValidationRuleState.OnFetch)

                ' The same rule as before a save applies here: a Cost the user cannot edit is
                ' recalculated rather than trusted as stored.
                If Not CanWriteProperty(_CostProperty.Name) Then
                    UpdateCost()
                End If
            End With
        End Sub

        ''' <summary>
        ''' Deletes the stored line by its id through a stored procedure.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteTransferLine]"

                    cmd.Parameters.AddWithValue("@TransferLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        ''' <summary>
        ''' Saves the line with a single merge procedure for both insert and update.
        ''' OnBeforeInsertUpdate, the merge, the child updates and OnAfterInsertUpdate all run
        ''' inside one connection manager scope, in that order.
        ''' </summary>
        Private Overloads Sub DoInsertUpdate(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                OnBeforeInsertUpdate(isPosted)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeTransferLine]"

                    ' Passed as input and output so the procedure can hand back the stored line
                    ' id.
                    cmd.Parameters.AddWithValue("@TransferLineId", Id).Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@TransferId", parent.Id)

                    cmd.Parameters.AddWithValue("@TransferTypeId", TransferType)

                    cmd.Parameters.AddWithValue("@ProductId", Me.Product)
                    cmd.Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                    cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)

                    ' An elsewhere end sends no location parameter at all.
                    If Not Me.Source = ELSEWHERE_LOCATION Then cmd.Parameters.AddWithValue("@FromLocation", Me.Source)
                    If Not Me.Destination = ELSEWHERE_LOCATION Then cmd.Parameters.AddWithValue("@ToLocation", Me.Destination)

                    cmd.Parameters.AddWithValue("@Quantity", Me.Quantity)
                    cmd.Parameters.AddWithValue("@Cost", Me.Cost)
                    cmd.Parameters.AddWithValue("@LandedCost", Me.LandedCost)

                    cmd.Parameters.AddWithValue("@Notes", Me.Notes)
                    cmd.Parameters.AddWithValue("@LineNo", Me.LineNo)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                    cmd.ExecuteNonQuery()

                    ' The id returned by the procedure is loaded before the children are updated,
                    ' so any child saved next sees it.
                    LoadProperty(_IdProperty, Convert.ToInt32(cmd.Parameters("@TransferLineId").Value))

                    FieldManager.UpdateChildren(Me, isPosted)
                End Using

                OnAfterInsertUpdate(isPosted)
            End Using
        End Sub

#End Region

    End Class

End Namespace
