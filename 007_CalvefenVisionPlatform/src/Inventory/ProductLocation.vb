' Represents one stocking location of a product as a CSLA child object held in a
' ProductLocationList, with its bin, reorder and maximum levels, delivery days, usage flags,
' alternate purchase location and last purchase cost. Child_Create or Child_Fetch fills the
' fields, the property setters and business rules validate edits against sibling items in the
' parent list, and CanWriteProperty locks fields based on database lookups. Saving goes through
' DoInsertUpdate, which calls one merge procedure for both insert and update and reads the stored
' Id back. QuantityOnHand, CanRemove and the write checks query balance and posting tables
' directly, but only once the item is no longer new.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory

  <Serializable()> _
  Public Class ProductLocation
    Inherits CalvefenGeneralBusinessBase(Of ProductLocation)
    Implements ICloneAsNew

#Region " Shared Properties "

    ''' <summary>
    ''' Registered property metadata used by every GetProperty, SetProperty, LoadProperty and
    ''' ReadProperty call below, and passed to the validation rules and dependency setup in
    ''' AddBusinessRules.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
    Private Shared ReadOnly _LocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationId)
    Private Shared ReadOnly _BinNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BinNumber)
    Private Shared ReadOnly _ReorderLevelProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ReorderLevel)
    Private Shared ReadOnly _MaximumLevelProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaximumLevel)
    Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DaysToDeliver)
    Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
    Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
    Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
    Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
    Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)
    Private Shared ReadOnly _AlternatePurchaseLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AlternatePurchaseLocation)
    Private Shared ReadOnly _LastPurchaseCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastPurchaseCost)

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Set only by Child_Fetch, so it stays 0 on new items; every query that uses it is guarded by
    ''' IsNew, and inserts take the product from the ParentId argument instead.
    ''' </summary>
    Private ReadOnly Property ProductId As Integer
      Get
        Return ReadProperty(_ProductIdProperty)
      End Get
    End Property

    <Required()> _
    Public Property LocationId() As Integer
      Get
        Return GetProperty(_LocationIdProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_LocationIdProperty, value)
      End Set
    End Property

    <StringLength(255)> _
    Public Property BinNumber() As String
      Get
        Return GetProperty(_BinNumberProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_BinNumberProperty, value)
      End Set
    End Property

    <PositiveRange()> _
    Public Property ReorderLevel() As Decimal
      Get
        Return GetProperty(_ReorderLevelProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_ReorderLevelProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' A value of -1 means there is no maximum: ValidateOrderLevel skips the reorder comparison
    ''' when MaximumLevel is negative.
    ''' </summary>
    <Range(-1, Decimal.MaxValue)> _
    Public Property MaximumLevel() As Decimal
      Get
        Return GetProperty(_MaximumLevelProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_MaximumLevelProperty, value)
      End Set
    End Property

    <PositiveRange()> _
    Public Property DaysToDeliver() As Decimal
      Get
        Return GetProperty(_DaysToDeliverProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_DaysToDeliverProperty, value)
      End Set
    End Property

    <Obsolete("This property has been replaced by AllowJobs, AllowService & AllowInventory properties")> _
    Public Property LocationStocked() As Boolean
      Get
        ' True when any of the three flags is set; setting it writes the same value to all three,
        ' so False then True turns on jobs, service and inventory together.
        Return AllowJobs OrElse AllowService OrElse AllowInventory
      End Get
      Set(ByVal value As Boolean)
        AllowJobs = value
        AllowService = value
        AllowInventory = value
      End Set
    End Property

    <Obsolete("Use AllowSales property")> _
    Public Property LocationCanSell() As Boolean
      Get
        Return AllowSales
      End Get
      Set(ByVal value As Boolean)
        AllowSales = value
      End Set
    End Property

    <Obsolete("Use AllowPurchases property")> _
    Public Property LocationCanPurchase() As Boolean
      Get
        Return AllowPurchases
      End Get
      Set(ByVal value As Boolean)
        AllowPurchases = value
      End Set
    End Property

    Public Property AllowSales() As Boolean
      Get
        Return GetProperty(_AllowSalesProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_AllowSalesProperty, value)
      End Set
    End Property


    Public Property AllowPurchases() As Boolean
      Get
        Return GetProperty(_AllowPurchasesProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_AllowPurchasesProperty, value)
      End Set
    End Property


    Public Property AllowJobs() As Boolean
      Get
        Return GetProperty(_AllowJobsProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_AllowJobsProperty, value)
      End Set
    End Property


    Public Property AllowService() As Boolean
      Get
        Return GetProperty(_AllowServiceProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_AllowServiceProperty, value)
      End Set
    End Property


    Public Property AllowInventory() As Boolean
      Get
        Return GetProperty(_AllowInventoryProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_AllowInventoryProperty, value)
      End Set
    End Property

    Public Property AlternatePurchaseLocation() As Integer
      Get
        Return GetProperty(_AlternatePurchaseLocationProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_AlternatePurchaseLocationProperty, value)
      End Set
    End Property

    <PositiveRange()> _
    Public Property LastPurchaseCost() As Decimal
      Get
        Return GetProperty(_LastPurchaseCostProperty)
      End Get
      Set(ByVal value As Decimal)
        ' Rounds with the company's sales price precision, away from zero; with a precision of 2,
        ' 1.005 is stored as 1.01 and -1.005 as -1.01.
        SetProperty(_LastPurchaseCostProperty, Decimal.Round(value, Calvefen.Vision.Platform.Common.DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Public ReadOnly Property QuantityOnHand() As Decimal
      Get
        ' A new item has no balance row yet, so it reports zero without a query.
        If IsNew() Then
          Return 0
        Else
          Return ScalarCommand.Execute(Of Decimal)(String.Format("SELECT Quantity FROM [ic].[ProductBalance] WHERE ProductId = {0} AND LocationId = {1}", ProductId, LocationId))
        End If
      End Get
    End Property

    Public ReadOnly Property CanRemove() As Boolean
      Get
        If IsNew() Then
          Return True
        Else
          ' Removal is allowed only when no posting row exists in trn.PostIC for this product and
          ' location.
          Return Not ScalarCommand.RecordExists(String.Format("SELECT TOP 1 TransactionId FROM [trn].[PostIC] WHERE ProductId = {0} AND LocationId = {1}", ProductId, LocationId))
        End If
      End Get
    End Property

#End Region

#Region " Clone As New "

    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
      ' Marks the copy as new so the next save inserts it, and gives it an Id from GetNextId, the
      ' same source Child_Create uses for a new item.
      MarkNew()
      LoadProperty(_IdProperty, GetNextId)
    End Sub

#End Region

#Region " Behaviors/Permissions "

    ''' <summary>
    ''' Method called whenever a product location property is updated so that 
    ''' List level changes can be propogated down to child locations.
    ''' </summary>
    ''' <remarks>
    ''' Used to track when LastPurchaseCost is updated on the product list level so that
    ''' we can propogate that change down to child location items.
    ''' </remarks>
    Protected Friend Sub UpdateLastPurchaseCost(lastPurchaseUnitCost As Decimal)
      ' Goes through CanWriteProperty, so the propagated cost is silently skipped on a saved item
      ' whose location has a negative balance.
      If CanWriteProperty(_LastPurchaseCostProperty.Name) Then
        SetProperty(_LastPurchaseCostProperty, lastPurchaseUnitCost)
      End If
    End Sub

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

      ' Locations in a list built from a structured product can never be changed, whatever their
      ' state.
      If propertyName = _LocationIdProperty.Name Then
        Dim list = TryCast(Me.Parent, ProductLocationList)
        If list IsNot Nothing Then
          If list.IsCreatedFromStructuredProduct Then
            Return False
          End If
        End If
      End If

      ' VB Static locals in an instance method persist for the life of this object, so each
      ' location's lookup runs at most once per item and later calls reuse the cached answer.
      Static PurchaseLocationHasTransactions As New Dictionary(Of Integer, Boolean)

      ' Once a saved item has any posting transaction for its product and location, its LocationId
      ' can no longer be changed; an Execute result of 0 means no transaction row was found.
      If Not IsNew() AndAlso propertyName.Equals(_LocationIdProperty.Name) Then
        If Not PurchaseLocationHasTransactions.ContainsKey(LocationId) Then
          PurchaseLocationHasTransactions.Add(LocationId, ScalarCommand.Execute(Of Integer)( _
                                              "SELECT TOP 1 TransactionId FROM [trn].[PostIC] WHERE [ProductId] = @ProductId AND [LocationId] = @LocationId", _
                                              New Dictionary(Of String, Object) From {{"@ProductId", ProductId}, _
                                                                                      {"@LocationId", LocationId}}) <> 0)
        End If
        Return Not PurchaseLocationHasTransactions(LocationId)
      End If

      'Last purchase cost can not be changed if location has a negative balance
      Static LastPurchaseCostHasNegativeQuantity As New Dictionary(Of Integer, Boolean)

      ' The same negative-balance check is repeated in DoInsertUpdate at save time, where it
      ' throws instead of returning False.
      If Not IsNew() AndAlso propertyName = _LastPurchaseCostProperty.Name Then
        If Not LastPurchaseCostHasNegativeQuantity.ContainsKey(LocationId) Then
          LastPurchaseCostHasNegativeQuantity.Add(LocationId, _
                                                  ScalarCommand _
                                                  .RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = @ProductId  AND {2} = @LocationId AND {3} < 0", _
                                                                              "[ic].[ProductBalance]", _
                                                                              "ProductId", _
                                                                              "LocationId", _
                                                                              "Quantity"), _
                                                                New Dictionary(Of String, Object) From {{"@ProductId", ProductId}, _
                                                                                                        {"@LocationId", LocationId}}))
        End If
        Return Not LastPurchaseCostHasNegativeQuantity(LocationId)

      ElseIf propertyName.Equals(_AlternatePurchaseLocationProperty.Name) Then
        ' An alternate purchase location only matters when this location cannot purchase, so it is
        ' read-only while AllowPurchases is True.
        Return Not Me.AllowPurchases
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Rules run in priority order, lowest first, so on AllowPurchases
    ''' UpdateAlternatePurchaseLocation (0) clears the alternate before HasAlternatePurchaseLocation
    ''' (1) checks it.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of ProductLocation)(AddressOf CheckUniqueLocation, _LocationIdProperty, 5)
      ValidationRules.AddRule(Of ProductLocation)(AddressOf ValidLocation, _LocationIdProperty, 5)
      ValidationRules.AddRule(Of ProductLocation)(AddressOf ValidLocation, _AlternatePurchaseLocationProperty, 5)
      ValidationRules.AddRule(Of ProductLocation)(AddressOf HasAlternatePurchaseLocation, _AllowPurchasesProperty, 1)
      ValidationRules.AddRule(Of ProductLocation)(AddressOf UpdateAlternatePurchaseLocation, _AllowPurchasesProperty, 0)
      ValidationRules.AddRule(Of ProductLocation)(AddressOf HasAlternatePurchaseLocation, _AlternatePurchaseLocationProperty, 1)
      ' Changing AllowPurchases also reruns the AlternatePurchaseLocation rules; the ReorderLevel
      ' and MaximumLevel dependency is declared both ways, so editing either rechecks the other.
      ValidationRules.AddDependentProperty(_AllowPurchasesProperty, _AlternatePurchaseLocationProperty)
      ValidationRules.AddRule(Of ProductLocation)(AddressOf ValidateOrderLevel, _ReorderLevelProperty)
      ValidationRules.AddRule(Of ProductLocation)(AddressOf ValidateOrderLevel, _MaximumLevelProperty)
      ValidationRules.AddDependentProperty(_ReorderLevelProperty, _MaximumLevelProperty, True)

    End Sub

    Private Shared Function ValidateOrderLevel(ByVal target As ProductLocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' Skipped entirely while RuleState is anything but None.
      If target.RuleState <> Validation.ValidationRuleState.None Then Return True

      ' Example: ReorderLevel 10 with MaximumLevel 5 fails on whichever field was edited; with
      ' MaximumLevel -1 the comparison is skipped and both pass.
      If e.PropertyName.Equals(_ReorderLevelProperty.Name) AndAlso
          target.MaximumLevel >= 0 AndAlso
          target.ReorderLevel > target.MaximumLevel Then

        e.Description = "Reorder level cannot be greater than maximum level unless maximum level is -1"
        Return False
      ElseIf e.PropertyName.Equals(_MaximumLevelProperty.Name) AndAlso
          target.MaximumLevel >= 0 AndAlso
          target.ReorderLevel > target.MaximumLevel Then

        e.Description = "Maximum level cannot be less than reorder level unless maximum level is -1"
        Return False
      End If

      Return True

    End Function

    Private Shared Function CheckUniqueLocation(ByVal target As ProductLocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing Then
        ' The item finds itself in the list too, so Ids tell it apart: two items both at
        ' LocationId 4 with Ids 11 and 12 each fail this rule.
        For Each itm As ProductLocation In CType(target.Parent, ProductLocationList)
          If (target.LocationId = itm.LocationId) AndAlso
          (target.Id <> itm.Id) Then
            e.Description = "Duplicate locations are not allowed"
            Return False
          End If
        Next
      End If

      Return True
    End Function

    Private Shared Function ValidLocation(ByVal target As ProductLocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
      Dim Location As LocationDetailInfo = Nothing
      Dim strPrefix As String = String.Empty
      ' The LocationId rule and the AlternatePurchaseLocation rule share this method; the property
      ' name picks which location to load and the prefix used in the messages.
      If e.PropertyName.Equals(_LocationIdProperty.Name) Then
        Location = LocationDetailInfo.GetObject(target.LocationId)
        strPrefix = ""
      ElseIf e.PropertyName.Equals(_AlternatePurchaseLocationProperty.Name) Then
        ' Zero means no alternate location is set, which is allowed.
        If target.AlternatePurchaseLocation = 0 Then Return True
        Location = LocationDetailInfo.GetObject(target.AlternatePurchaseLocation)
        strPrefix = "Alternate Purchase "
      Else
        ' Registered only for the two properties above, so any other property name fails.
        Return False
      End If

      If Not Location.IsValid AndAlso e.PropertyName.Equals(_LocationIdProperty.Name) Then
        e.Description = String.Format("{0}Location does not exist", strPrefix)
        Return False
      ElseIf Not Location.Active Then
        e.Description = String.Format("{0} Location must be active", strPrefix)
        Return False
      ElseIf e.PropertyName.Equals(_LocationIdProperty.Name) AndAlso
         TryCast(target.Parent, ProductLocationList)?.RootParent?.PostingMethod = Enumerations.InventoryPostByMethod.Location Then
        ' The description is set first but only shows when the posting account check returns
        ' False; this check applies only when the root product posts by location.
        e.Description = "Posting accounts are invalid"
        Return Location.ArePostingAccountsValid()
      End If

      Return True
    End Function

    Private Shared Function HasAlternatePurchaseLocation(ByVal target As ProductLocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' Zero is excluded because it means no alternate, and LocationId 0 with alternate 0 must not
      ' count as a match.
      If target.LocationId = target.AlternatePurchaseLocation AndAlso target.AlternatePurchaseLocation <> 0 Then
        e.Description = "Alternate purchase location cannot be the same as the original location."
        Return False
      End If

      If target.Parent IsNot Nothing AndAlso Not target.AllowPurchases AndAlso target.AlternatePurchaseLocation <> 0 Then
        ' Example: location 3 cannot purchase and names 7 as its alternate; this passes only if
        ' the same list holds an item at LocationId 7 with AllowPurchases True.
        If Not CType(target.Parent, ProductLocationList).Any(Function(obj) obj.AllowPurchases AndAlso obj.LocationId = target.AlternatePurchaseLocation) Then
          e.Description = "Alternate purchase location must be a location that can be purchased into."
          Return False
        End If
      End If

      Return True
    End Function

    Private Shared Function UpdateAlternatePurchaseLocation(ByVal target As ProductLocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.None Then Return True

      If target.AllowPurchases Then
        ' Bypass is needed because CanWriteProperty makes AlternatePurchaseLocation read-only
        ' while AllowPurchases is True.
        Using target.BypassPropertyChecks
          target.AlternatePurchaseLocation = 0
        End Using
      End If

      If target.Parent IsNot Nothing Then
        ' Siblings that name this location as their alternate are rechecked, so turning off
        ' purchases here flags them at once instead of waiting for their own edits.
        Dim l As List(Of ProductLocation) = CType(target.Parent, ProductLocationList).Where(Function(obj) obj.AllowPurchases = False AndAlso obj.AlternatePurchaseLocation = target.LocationId AndAlso target.Id <> obj.Id).ToList
        l.ForEach(Sub(o) o.CheckRules(_AlternatePurchaseLocationProperty))
      End If

      Return True
    End Function

    Private Sub New()
      ' Turns off the base class IEditableObject handling for this child.
      DisableIEditableObject = True
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductLocation
      ' Loads the current reader row through the data portal into Child_Fetch; the caller
      ' positions the reader.
      Return DataPortal.FetchChild(Of ProductLocation)(dr)
    End Function

    Friend Shared Function GetObject() As ProductLocation
      Return DataPortal.CreateChild(Of ProductLocation)()
    End Function

    Protected Overrides Sub Child_Create()
      ' New items allow sales, purchases, jobs, service and inventory by default, and take their
      ' Id from GetNextId until the merge procedure returns the stored one.
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_AllowSalesProperty, True)
      LoadProperty(_AllowPurchasesProperty, True)
      LoadProperty(_AllowJobsProperty, True)
      LoadProperty(_AllowServiceProperty, True)
      LoadProperty(_AllowInventoryProperty, True)
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("ProductLocationId"))
        LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
        LoadProperty(_LocationIdProperty, .GetInteger("LocationId"))
        ' Column names differ from property names here: BinNo feeds BinNumber and
        ' AlternatePurchaseLocationId feeds AlternatePurchaseLocation.
        LoadProperty(_BinNumberProperty, .GetString("BinNo"))
        LoadProperty(_ReorderLevelProperty, .GetDecimal("ReorderLevel"))
        LoadProperty(_MaximumLevelProperty, .GetDecimal("MaximumLevel"))
        LoadProperty(_DaysToDeliverProperty, .GetDecimal("DaysToDeliver"))
        LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
        LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
        LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
        LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
        LoadProperty(_AllowInventoryProperty, .GetBoolean("AllowInventory"))
        LoadProperty(_AlternatePurchaseLocationProperty, .GetInteger("AlternatePurchaseLocationId"))
        ' Rounded the same way as the LastPurchaseCost setter, so a fetched value matches what an
        ' edit would store.
        LoadProperty(_LastPurchaseCostProperty, Decimal.Round(edr.GetDecimal("LastPurchaseCost"), Calvefen.Vision.Platform.Common.DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
      End With
    End Sub

    Private Overloads Sub Child_Insert(ByVal parentId As Integer)
      ' Insert and update both go through the same merge procedure, which handles either case.
      DoInsertUpdate(parentId)
    End Sub

    Private Overloads Sub Child_Update(ByVal parentId As Integer)
      DoInsertUpdate(parentId)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal ParentId As Integer)
      Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[deleteProductLocation]"
          ' Deletes by the stored Id only.
          cmd.Parameters.AddWithValue("@ProductLocationId", ReadProperty(_IdProperty))
          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate(ByVal ParentId As Integer)
      Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        'If last purchase cost is being changed, can only be changed if there are no negative balances like done in CanWriteProperty
        If Not IsNew() AndAlso FieldManager.IsFieldDirty(_LastPurchaseCostProperty) AndAlso _
            ScalarCommand.RecordExists(String.Format("Select NULL FROM {0} 
                                        WHERE {1} = @ProductId And {2} = @LocationId And {3} < 0", _
                                                      "[ic].[ProductBalance]", _
                                                      "ProductId", _
                                                      "LocationId", _
                                                      "Quantity"), _
                                        New Dictionary(Of String, Object) From {{"@ProductId", Me.ProductId}, _
                                                                                {"@LocationId", Me.LocationId}}) Then

          Throw New NotSupportedException("Cannot change last cost When there are negative balances In any location")

        End If

        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[mergeProductLocation]"
          ' InputOutput sends the current Id and receives the stored one, which is loaded back
          ' into Id after the call.
          Dim param As New SqlClient.SqlParameter("@ProductLocationId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Id}
          ' Bypass lets the values be read without per-property authorization checks while the
          ' parameters are built.
          Using BypassPropertyChecks
            cmd.Parameters.Add(param)
            ' The product comes from the parent's ParentId argument, not from ProductId, which is
            ' still 0 on new items.
            cmd.Parameters.AddWithValue("@ProductId", ParentId)
            cmd.Parameters.AddWithValue("@LocationId", LocationId)
            cmd.Parameters.AddWithValue("@BinNo", BinNumber)
            cmd.Parameters.AddWithValue("@ReorderLevel", ReorderLevel)
            cmd.Parameters.AddWithValue("@MaximumLevel", MaximumLevel)
            cmd.Parameters.AddWithValue("@DaysToDeliver", DaysToDeliver)
            cmd.Parameters.AddWithValue("@AllowSales", AllowSales)
            cmd.Parameters.AddWithValue("@AllowPurchases", AllowPurchases)
            cmd.Parameters.AddWithValue("@AllowJobs", AllowJobs)
            cmd.Parameters.AddWithValue("@AllowService", AllowService)
            cmd.Parameters.AddWithValue("@AllowInventory", AllowInventory)
            cmd.Parameters.AddWithValue("@AlternatePurchaseLocationId", AlternatePurchaseLocation)
            ' Cost is sent only for new items or when it was edited; otherwise the parameter is
            ' left out of the call.
            If IsNew() OrElse FieldManager.IsFieldDirty(_LastPurchaseCostProperty) Then
              cmd.Parameters.AddWithValue("@LastPurchaseCost", LastPurchaseCost)
            End If
            cmd.ExecuteNonQuery()
            LoadProperty(_IdProperty, Convert.ToInt32(param.Value))
          End Using
        End Using

      End Using
    End Sub

#End Region

  End Class

End Namespace
