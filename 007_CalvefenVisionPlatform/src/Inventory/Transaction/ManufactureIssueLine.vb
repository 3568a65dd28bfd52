' Models one line of a manufacture issue: an assembly issued into stock, with its quantities,
' costs, locations and links to a source order line. It is a child object: the data portal's
' NewObject and GetObject run Child_Create and Child_Fetch, and the parent's save runs
' Child_Insert, Child_Update or Child_DeleteSelf. Insert and update both go through
' OnInsertUpdate, which prepares tracking, merges the row with a stored procedure and then saves
' child objects. Validation rules recompute setup-and-teardown costs when Assembly or Quantity
' change and cap Quantity against the source order line. The stock checks walk each assembly's
' component tree and add up usage over every line in the parent list.
Imports Csla
Imports System.Transactions
Imports Calvefen.Vision.Platform.Controls.ListGrid
Imports Calvefen.Vision.Platform.Core.Utilities
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Invoicing.Orders
Imports Calvefen.Vision.Platform.Core.Enumerations.Inventory
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Rules.Security
Imports Calvefen.Vision.Platform.Core.Rules.BusinessSecurity
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Transaction
    <Serializable()>
    Public NotInheritable Class ManufactureIssueLine
        Inherits ManufactureTransactionLine(Of ManufactureIssueLine)

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Read-only to callers; it changes only through MarkSalesOrderLineId and is reset to 0 by
        ''' CloneAsNew.
        ''' </summary>
        Public ReadOnly Property SalesOrderLineId As Integer
            Get
                Return GetProperty(_SalesOrderLineIdProperty)
            End Get
        End Property
        Public Shared ReadOnly _SalesOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesOrderLineId)

        ''' <summary>
        ''' Always true because an issued assembly enters stock; CanWriteProperty passes this to
        ''' IsTrackingRequired when it decides whether Tracking can be edited.
        ''' </summary>
        Protected Overrides ReadOnly Property StockIn As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Holds the Quantity of the last sibling line visited by GetStockUsedForLocation.
        ''' </summary>
        Private Property QtyMultiplier As Decimal = 0

        Protected Overrides ReadOnly Property TrackingTransactionType As TransactionType
            Get
                Return TransactionType.ManufactureIssue
            End Get
        End Property

        ''' <summary>
        ''' The value is stored only when the root parent is a ManufactureIssue that uses work
        ''' orders; in every other case the call does nothing and the current value stays.
        ''' </summary>
        Friend Sub MarkSalesOrderLineId(ByVal SalesOrderLineId As Integer)
            If RootParent IsNot Nothing AndAlso TypeOf RootParent Is ManufactureIssue AndAlso CType(RootParent, ManufactureIssue).UseWorkOrder Then
                LoadProperty(_SalesOrderLineIdProperty, SalesOrderLineId)
            End If
        End Sub
#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' For a posted save, Tracking is marked dirty inside BypassPropertyChecks, so the later
        ''' FieldManager.UpdateChildren call sees it as needing a save even when nothing was edited.
        ''' Old tracking details are deleted whether or not the line is posted.
        ''' </summary>
        Private Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)

            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then
                        Tracking.MarkAsDirty()
                    End If
                End Using
            End If

            DeleteOldTrackingDetails()

        End Sub

        ''' <summary>
        ''' A change inside the tracking child is raised as a change of the Tracking property, so
        ''' the tracking rules added in AddBusinessRules run again.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If

        End Sub

        ''' <summary>
        ''' Tracking can be written only when the product needs tracking for incoming stock; all
        ''' other properties follow the base class rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_TrackingProperty.Name) Then
                Return ProductDetails.IsTrackingRequired(StockIn)
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        ''' <summary>
        ''' The cost rule has priority 1 and the quantity check priority 2, so Quantity is validated
        ''' after the costs for the new quantity are set.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                .AddRule(Of ManufactureIssueLine)(AddressOf UpdateSetupAndTeardownCosts, _AssemblyProperty, 1)
                .AddRule(Of ManufactureIssueLine)(AddressOf UpdateSetupAndTeardownCosts, _QuantityProperty, 1)
                .AddRule(Of ManufactureIssueLine)(AddressOf ValidateQuantityIssued, _QuantityProperty, 2)

                ' A change of Assembly or SourceLocation re-runs the Quantity rules, and a change
                ' of Quantity re-runs the UnitCost rules.
                .AddDependentProperty(_AssemblyProperty, _QuantityProperty)

                .AddDependentProperty(_SourceLocationProperty, _QuantityProperty)
                .AddDependentProperty(_QuantityProperty, _UnitCostProperty)

                .AddTrackingRules(Of ManufactureIssueLine)(_AssemblyProperty, _DestinationLocationProperty, _QuantityProperty, _TrackingProperty)
            End With

        End Sub
        ''' <summary>
        ''' Always returns true, so it never breaks a rule; it only sets the two cost properties,
        ''' and it does nothing while AssemblyDetails is invalid. With no unit cost yet, an assembly
        ''' total of 50 and Quantity 4, cost becomes 50 and unit cost 12.5.
        ''' </summary>
        Private Shared Function UpdateSetupAndTeardownCosts(ByVal target As ManufactureIssueLine, ByVal e As RuleArgs) As Boolean

            If target.AssemblyDetails.IsValid Then
                If Not target.SetupAndTeardownUnitCost.HasValue Then
                    target.SetupAndTeardownCost = target.AssemblyDetails.SetupAndTeardownCostTotal
                    target.SetupAndTeardownUnitCost = target.AssemblyDetails.SetupAndTeardownCostTotal.SafeDivide(target.Quantity)
                Else
                    ' When there is no source order line and a total exists, the total is kept and
                    ' the unit cost follows it: cost 50 with Quantity 5 gives 10. Otherwise the
                    ' unit cost is kept and the total follows it: 12.5 with Quantity 2 gives 25.
                    If target.SourceOrderLineId = 0 AndAlso target.SetupAndTeardownCost.HasValue Then
                        target.SetupAndTeardownUnitCost = target.SetupAndTeardownCost.Value.SafeDivide(target.Quantity)
                    Else
                        target.SetupAndTeardownCost = target.SetupAndTeardownUnitCost * target.Quantity
                    End If
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Lines without a source order line, or with nothing ordered, always pass. With 10
        ''' ordered, 6 issued, 1 returned and Quantity 6, the check is 6 + 6 - 1 = 11 &gt; 10, so
        ''' the rule fails and reports a maximum of 10 - (6 - 1) = 5.
        ''' </summary>
        Protected Shared Function ValidateQuantityIssued(ByVal target As ManufactureIssueLine, ByVal e As RuleArgs) As Boolean
            If target.SourceOrderLineId <= 0 OrElse target.QuantityOrdered = 0 Then Return True

            If target.QuantityOrdered < (target.QuantityIssued + target.Quantity - target.QuantityReturned) Then
                e.Description = String.Format("Maximum quantity to issue for this line is {0:0.0###}", (target.QuantityOrdered - (target.QuantityIssued - target.QuantityReturned)))
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns true at once for a zero quantity. It returns false with no description when the
        ''' assembly or the source location is invalid or inactive. Otherwise it checks each
        ''' component in turn and stops at the first one that fails, leaving its message in
        ''' e.Description.
        ''' </summary>
        Private Function CanManufactureAssembly(ByVal QuantityToManufacture As Decimal, ByVal AssemblyDetails As AssemblyDetailInfo, ByVal e As RuleArgs) As Boolean
            If QuantityToManufacture = 0 Then
                Return True
            End If

            If AssemblyDetails.IsValid AndAlso AssemblyDetails.Active AndAlso SourceLocationDetails.IsValid AndAlso SourceLocationDetails.Active Then
                For Each Component In AssemblyDetails.Components
                    Dim ComponentStockDetails = Component.ProductDetails

                    ' The component must have a record for the source location, and that record
                    ' must allow inventory unless the product does not diminish stock.
                    If Not Component.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = SourceLocationDetails.Id AndAlso (obj.AllowInventory OrElse Not ComponentStockDetails.IsDiminishingStock)) Then
                        e.Description = String.Format("Component {0} ({1}) in assembly:{4} ({5}) is not stocked or does not have location: {2} ({3})", Component.ProductDetails.Code, Component.ProductDetails.Description, SourceLocationDetails.Code, SourceLocationDetails.Description, AssemblyDetails.Code, AssemblyDetails.Description)
                        Return False
                    End If

                    ' A sub-assembly counts as short when stock on hand at the source location is
                    ' less than what all lines in the parent list would use, and its product does
                    ' not allow negative stock.
                    If Component.ProductDetails.IsAssembly AndAlso Component.IsValid AndAlso Component.IsActive AndAlso _
                        Component.ProductDetails.IsDiminishingStock AndAlso Not Component.ProductDetails.AllowNegativeStock AndAlso Component.ProductDetails.GetStockOnHand(SourceLocationDetails.Id) < GetStockUsedForLocation(SourceLocationDetails.Id, Component.ProductDetails.Id) Then

                        If Component.CanManufactureOnTheFly Then
                            ' A short sub-assembly that can be manufactured on the fly is checked
                            ' again at its own level for the scaled quantity: 3 to manufacture
                            ' with a base quantity of 2 checks 6 units, plus wastage. A component
                            ' that passes this check skips the plain stock check below.
                            If CanManufactureAssembly(Component.GetQuantityIncludingWastage(QuantityToManufacture * Component.BaseQuantity), AssemblyDetailInfo.GetObjectByProduct(Component.ProductDetails.Id), e) Then
                                Continue For
                            Else
                                Return False
                            End If
                        Else
                            e.Description = String.Format("Sub assembly: {0} ({1}) in assembly: {4} ({5}) in location: {2} ({3}) does not have " & _
                                                          "enough stock to manufacture and can't be manufactured on the fly and does not allow " & _
                                                          "negative stock", ComponentStockDetails.Code, ComponentStockDetails.Description, SourceLocationDetails.Code,
                                                          SourceLocationDetails.Description, AssemblyDetails.Code, AssemblyDetails.Description)
                            Return False
                        End If
                    End If

                    ' Plain components get the same comparison of stock on hand against total
                    ' usage, and any shortfall fails when negative stock is not allowed.
                    If Component.ProductDetails.IsValid AndAlso Component.ProductDetails.Active AndAlso Component.ProductDetails.IsDiminishingStock AndAlso Not Component.ProductDetails.AllowNegativeStock AndAlso Component.ProductDetails.GetStockOnHand(SourceLocationDetails.Id) < GetStockUsedForLocation(SourceLocationDetails.Id, Component.ProductDetails.Id) Then
                        e.Description = String.Format("Component: {0} ({1}) in assembly: {4} ({5}) in location: {2} ({3}) does not have " & _
                                                      "enough stock to manufacture and does not allow negative stock", Component.ProductDetails.Code,
                                                      Component.ProductDetails.Description, SourceLocationDetails.Code, SourceLocationDetails.Description,
                                                      AssemblyDetails.Code, AssemblyDetails.Description)
                        Return False
                    End If
                Next
            Else
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns 0 when the line is not inside a ManufactureIssueLineList. Otherwise it adds up
        ''' the usage of every line in the list, this one included, so several lines drawing on one
        ''' product at one location are counted together.
        ''' </summary>
        Private Function GetStockUsedForLocation(ByVal LocationId As Integer, ByVal ProductId As Integer) As Decimal

            If Not TypeOf Parent Is ManufactureIssueLineList Then Return 0

            Dim r As Decimal = 0

            For Each currLine In CType(Parent, ManufactureIssueLineList)
                QtyMultiplier = currLine.Quantity
                r += currLine.GetStockUsedForLocationForLine(currLine.AssemblyDetails, LocationId, ProductId)
            Next

            Return r

        End Function

        ''' <summary>
        ''' Recursive. For each component that matches ProductId, Quantity × BaseQuantity plus
        ''' wastage is added. Every sub-assembly component is opened with GetObjectByProduct and
        ''' searched too, so nested components count, each level scaled by this line's own Quantity.
        ''' </summary>
        Private Function GetStockUsedForLocationForLine(ByVal AssemblyDetails As AssemblyDetailInfo, ByVal LocationId As Integer, ByVal ProductId As Integer) As Decimal

            Dim count As Decimal = 0

            If AssemblyDetails.IsValid AndAlso AssemblyDetails.Active AndAlso SourceLocationDetails.IsValid AndAlso SourceLocationDetails.Active Then

                For Each Component In AssemblyDetails.Components
                    Dim ComponentStockDetails = Component.ProductDetails

                    ' The LocationId = SourceLocation condition means a line whose source location
                    ' is different adds nothing for that location.
                    If Component.ProductDetails.IsValid AndAlso
                       ComponentStockDetails.Active AndAlso
                       Component.ProductDetails.IsDiminishingStock AndAlso
                       LocationId = SourceLocation AndAlso
                       ProductId = Component.ProductDetails.Id Then

                        count += Component.GetQuantityIncludingWastage(Quantity * Component.BaseQuantity)
                    End If

                    If Component.ProductDetails.IsAssembly Then
                        Dim subassembly = AssemblyDetailInfo.GetObjectByProduct(Component.ProductDetails.Id)
                        count += GetStockUsedForLocationForLine(subassembly, LocationId, ProductId)
                    End If

                    ComponentStockDetails = Nothing
                Next

            End If

            Return count

        End Function

#End Region

#Region " Constructors "

        Protected Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Builds a line from the current reader row through the data portal, which runs
        ''' Child_Fetch.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ManufactureIssueLine
            Return DataPortal.FetchChild(Of ManufactureIssueLine)(edr)
        End Function

        ''' <summary>
        ''' Builds a new line through the data portal, which runs Child_Create.
        ''' </summary>
        Protected Friend Shared Function NewObject() As ManufactureIssueLine
            Return DataPortal.CreateChild(Of ManufactureIssueLine)()
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A new line gets a provisional id from GetNextId and a default Quantity of 1.
        ''' OnInsertUpdate later replaces that id with the one returned by the database.
        ''' </summary>
        Private Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_QuantityProperty, 1D)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ManufactureIssueLine).Name, 0))
            MyBase.Child_Create()
        End Sub
        ''' <summary>
        ''' The order of loading matters. AssemblyDetails relies on Assembly being loaded first, and
        ''' both cost derivations rely on Quantity and QuantityOrdered being loaded first.
        ''' </summary>
        Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ManufactureIssueLineId"))
                LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureFactorProperty, .GetDecimal("UnitOfMeasureFactor"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_MaterialBaseQuantityProperty, .GetDecimal("MaterialBaseQuantity"))
                LoadProperty(_QuantityIssuedProperty, .GetDecimal("QuantityIssued"))
                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))
                LoadProperty(_UnitCostProperty, .GetDecimal("UnitCost"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SourceLocationProperty, .GetInteger("FromLocationId"))
                LoadProperty(_DestinationLocationProperty, .GetInteger("ToLocationId"))
                LoadProperty(_ProductProperty, AssemblyDetails.ProductId)
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))

                LoadProperty(_SetupAndTeardownUnitCostProperty, .GetNullableDecimal("SetupAndTeardownCostFromMO"))

                ' When the stored setup unit cost is null, it is derived from the assembly total
                ' over the ordered quantity: 40 over 8 ordered gives 5. With Quantity 3 the total
                ' below then becomes 15.
                If Not SetupAndTeardownUnitCost.HasValue Then
                    LoadProperty(_SetupAndTeardownUnitCostProperty, AssemblyDetails.SetupAndTeardownCostTotal.SafeDivide(QuantityOrdered))
                End If

                LoadProperty(_SetupAndTeardownCostProperty, SetupAndTeardownUnitCost * Quantity)

                ' Replaces the UnitCost loaded above with the stored total over Quantity: 90 over
                ' 3 gives 30.
                LoadProperty(_UnitCostProperty, .GetDecimal("TotalCost").SafeDivide(Quantity))

                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ManufactureIssueLine).Name, Id))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update share one path; the merge procedure handles both new and existing
        ''' rows.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As ManufactureIssue, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub
        Private Sub Child_Update(ByVal parent As ManufactureIssue, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        ''' Deletes the row by Id, whether or not the issue is posted.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As ManufactureIssue, ByVal IsPosted As Boolean)
            Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm1 = CM.Connection.CreateCommand
                    cm1.CommandType = CommandType.StoredProcedure
                    cm1.CommandText = "[ic].[deleteManufactureIssueLine]"
                    With cm1.Parameters
                        .AddWithValue("@ManufactureIssueLineId", Id)
                    End With

                    cm1.ExecuteNonQuery()
                End Using
            End Using
        End Sub
#End Region

#Region " Other Methods "

        ''' <summary>
        ''' Lines with no assembly are skipped completely: no row is written and their child objects
        ''' are not saved.
        ''' </summary>
        Private Sub OnInsertUpdate(ByVal parent As ManufactureIssue, ByVal IsPosted As Boolean)

            If Assembly = 0 Then Exit Sub

            Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                OnBeforeInsertUpdate(IsPosted)

                Using cm1 = CM.Connection.CreateCommand
                    cm1.CommandType = CommandType.StoredProcedure
                    cm1.CommandText = "[ic].[mergeManufactureIssueLine]"
                    With cm1.Parameters
                        ' The id goes in and comes back. A new line sends its provisional id and
                        ' receives the id the database assigned.
                        Dim idParam = .AddWithValue("@ManufactureIssueLineId", Id)
                        idParam.Direction = ParameterDirection.InputOutput
                        .AddWithValue("@ManufactureIssueId", CType(parent, ManufactureTransaction(Of ManufactureIssue, ManufactureIssueLineList, ManufactureIssueLine)).Id)
                        .AddWithValue("@AssemblyId", Assembly)
                        .AddWithValue("@LineNo", LineNo)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@FromLocationId", SourceLocation)
                        .AddWithValue("@ToLocationId", DestinationLocation)
                        .AddWithValue("@SourceOrderId", SourceOrderId)
                        .AddWithValue("@SourceOrderLineId", SourceOrderLineId)
                        .AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        .AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                        .AddWithValue("@Quantity", Quantity)
                        .AddWithValue("@BaseQuantity", BaseQuantity)
                        .AddWithValue("@MaterialBaseQuantity", MaterialBaseQuantity)
                        .AddWithValue("@UnitCost", UnitCost)
                        .AddWithValue("@TotalCost", Total)
                        ' Setup-and-teardown costs are stored only for posted saves; unposted
                        ' saves send DBNull.
                        .AddWithValue("@SetupAndTeardownUnitCost", IIf(IsPosted, SetupAndTeardownUnitCost, DBNull.Value))
                        .AddWithValue("@SetupAndTeardownCost", IIf(IsPosted, SetupAndTeardownCost, DBNull.Value))
                        .AddWithValue("@Notes", Notes)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        cm1.ExecuteNonQuery()

                        ' The parent's materials are re-keyed from the provisional id to the new
                        ' id before Id is overwritten, because UpdateLineId still needs the old
                        ' value to find them.
                        If IsNew Then
                            CType(parent, ManufactureIssue).Materials.UpdateLineId(Id, Convert.ToInt32(idParam.Value))

                            LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                        End If
                    End With
                End Using

                ' update extended properties
                FieldManager.UpdateChildren(Me, IsPosted)
            End Using

        End Sub

#End Region

#Region " Item Cloning "

        ''' <summary>
        ''' The copy becomes a fresh issue line: issued and returned quantities are zeroed and all
        ''' order links are cleared. Rules are then checked again in the OnFetch state, and with
        ''' SourceOrderLineId at 0 the quantity cap no longer applies.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()

            MyBase.CloneAsNew()

            LoadProperty(_QuantityIssuedProperty, 0)
            LoadProperty(_QuantityReturnedProperty, 0)

            LoadProperty(_SourceOrderIdProperty, 0)
            LoadProperty(_SourceOrderLineIdProperty, 0)
            LoadProperty(_SalesOrderLineIdProperty, 0)

            CheckRules(ValidationRuleState.OnFetch)

        End Sub

#End Region


    End Class

End Namespace
