' Models one stocking location of a structured product inside its StructuredProductLocationList:
' bin, reorder and maximum levels, delivery days, the allowed activities and an optional alternate
' purchase location. Values reach the object through Child_Create defaults or Child_Fetch from a
' reader, change through CSLA property setters and are saved by one merge stored procedure or
' removed by a delete procedure. Validation rules read sibling rows in the parent list and the
' root product's posting method, so the object must sit in that list for the duplicate,
' alternate-location and posting-account checks to apply. CanWriteProperty locks LocationId once
' inventory postings exist and locks AlternatePurchaseLocation while the row itself allows
' purchases.
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common


Namespace Inventory

    <Serializable()>
    Public NotInheritable Class StructuredProductLocation
        Inherits CalvefenGeneralBusinessBase(Of StructuredProductLocation)


#Region " Properties & Fields "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationId)
        <Required()>
        Public Property LocationId() As Integer
            Get
                Return GetProperty(_LocationIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_LocationIdProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _BinNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BinNumber)
        <StringLength(255)>
        Public Property BinNumber() As String
            Get
                Return GetProperty(_BinNumberProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_BinNumberProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _ReorderLevelProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ReorderLevel)
        <PositiveRange()>
        Public Property ReorderLevel() As Decimal
            Get
                Return GetProperty(_ReorderLevelProperty)
            End Get
            Set(ByVal Value As Decimal)
                SetProperty(_ReorderLevelProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _MaximumLevelProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaximumLevel)
        ''' <summary>
        ''' Going by the order-level rule messages, -1 is the accepted value for no maximum, so the
        ''' lower bound is -1 rather than 0.
        ''' </summary>
        <Range(-1, 7.922816251426434E+28)>
        Public Property MaximumLevel() As Decimal
            Get
                Return GetProperty(_MaximumLevelProperty)
            End Get
            Set(ByVal Value As Decimal)
                SetProperty(_MaximumLevelProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DaysToDeliver)
        <PositiveRange()>
        Public Property DaysToDeliver() As Decimal
            Get
                Return GetProperty(_DaysToDeliverProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_DaysToDeliverProperty, value)
            End Set
        End Property

        <Obsolete("This property has been replaced by AllowJobs, AllowService & AllowInventory properties")>
        Public Property LocationStocked As Boolean
            Get
                ' True when any of the three flags is set; for example, AllowJobs alone true still
                ' reads as stocked.
                Return AllowJobs OrElse AllowService OrElse AllowInventory
            End Get
            Set(ByVal value As Boolean)
                ' Writing the legacy flag sets all three activity flags to the same value, so
                ' setting False after the example above clears AllowJobs as well.
                AllowJobs = value
                AllowService = value
                AllowInventory = value
            End Set
        End Property

        <Obsolete("Use AllowSales property")>
        Public Property LocationCanSell As Boolean
            Get
                Return AllowSales
            End Get
            Set(ByVal value As Boolean)
                AllowSales = value
            End Set
        End Property

        <Obsolete("Use AllowPurchases property")>
        Public Property LocationCanPurchase As Boolean
            Get
                Return AllowPurchases
            End Get
            Set(ByVal value As Boolean)
                AllowPurchases = value
            End Set
        End Property

        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
        Public Property AllowSales As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_AllowSalesProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
        Public Property AllowPurchases As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_AllowPurchasesProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
        Public Property AllowJobs As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowJobsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
        Public Property AllowService As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowServiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)
        Public Property AllowInventory As Boolean
            Get
                Return GetProperty(_AllowInventoryProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowInventoryProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AlternatePurchaseLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AlternatePurchaseLocation)
        Public Property AlternatePurchaseLocation As Integer
            Get
                Return GetProperty(_AlternatePurchaseLocationProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_AlternatePurchaseLocationProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _LastPurchaseCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastPurchaseCost)
        <PositiveRange()>
        Public Property LastPurchaseCost() As Decimal
            Get
                Return GetProperty(_LastPurchaseCostProperty)
            End Get
            Set(value As Decimal)
                ' Rounds to the configured sales price precision with halves away from zero; with
                ' a precision of 2, 1.235 is stored as 1.24 and -1.235 as -1.24.
                SetProperty(_LastPurchaseCostProperty, Decimal.Round(value, DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Gets if the object can be removed.
        ''' </summary>
        Public ReadOnly Property CanRemove() As Boolean
            Get
                ' A row that has never been saved cannot have postings, so no database round trip
                ' is made.
                If IsNew Then Return True
                ' Looks for any inventory posting for any product built from this structured
                ' product at this location; one posting is enough to block removal.
                Return Not ScalarCommand.RecordExists("SELECT TOP 1 PS.TransactionId FROM [trn].[PostIC] PS INNER JOIN [ic].[Product] P ON PS.ProductId = P.ProductId WHERE P.StructuredProductId = @StructuredProductId AND PS.LocationId = @LocationId",
                       New Dictionary(Of String, Object) From {
                       {"@StructuredProductId", StructuredProductId()},
                       {"@LocationId", LocationId}})
            End Get
        End Property

        Private Function HasTransactions() As Boolean
            ' Static keeps the result per instance between calls; once a query finds postings the
            ' True value is reused, while a False result is queried again on the next call.
            Static ret As Boolean = Nothing
            ' Rows not yet saved return the cached value without querying.
            If IsNew Then Return ret
            If Not ret Then
                ret = ScalarCommand.RecordExists("SELECT TOP 1 TransactionId FROM [trn].[PostIC] WHERE [ProductId] IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @StructuredProductId) " &
                       "AND [LocationId] = @LocationId",
                       New Dictionary(Of String, Object) From {
                       {"@StructuredProductId", StructuredProductId()},
                       {"@LocationId", LocationId}})
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Resolves the owning structured product's Id through the parent list's root; a row that
        ''' is detached or whose list has no root gives 0, which the posting queries then use as the
        ''' parameter.
        ''' </summary>
        Private Function StructuredProductId() As Integer
            If TypeOf Me.Parent Is StructuredProductLocationList AndAlso CType(Me.Parent, StructuredProductLocationList).RootParent IsNot Nothing Then
                Return CType(Me.Parent, StructuredProductLocationList).RootParent.Id
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Loads the cost directly, skipping the setter's rounding and the rules, but only when
        ''' CanWriteProperty permits writes to the cost property.
        ''' </summary>
        Protected Friend Sub UpdateLastPurchaseCost(lastPurchaseUnitCost As Decimal)
            If Me.CanWriteProperty(_LastPurchaseCostProperty.Name) Then
                LoadProperty(_LastPurchaseCostProperty, lastPurchaseUnitCost)
            End If
        End Sub

#End Region

#Region " Can Read / Write Properties "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Once the row exists, its location can change only while no postings reference it, so
            ' posted history stays tied to the original location.
            If Not IsNew AndAlso propertyName = _LocationIdProperty.Name Then
                Return Not HasTransactions()
            ElseIf propertyName = _AlternatePurchaseLocationProperty.Name Then
                ' An alternate purchase location only makes sense for a row that cannot purchase,
                ' so it is read-only whenever AllowPurchases is True.
                Return Not AllowPurchases
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            ' Lower priority numbers run first, so the priority 0 clean-up on AllowPurchases
            ' precedes the priority 1 checks, and the location lookups at priority 5 come after
            ' the priority 1 check on LocationId.
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of StructuredProductLocation)(AddressOf CheckUniqueLocation, _LocationIdProperty, 5)

            ValidationRules.AddRule(Of StructuredProductLocation)(AddressOf ValidLocation, _LocationIdProperty, 5)
            ValidationRules.AddRule(Of StructuredProductLocation)(AddressOf ValidLocation, _AlternatePurchaseLocationProperty, 5)

            ' The same rule is attached to both AllowPurchases and AlternatePurchaseLocation, so
            ' changing either revalidates the pairing.
            ValidationRules.AddRule(Of StructuredProductLocation)(AddressOf HasAlternatePurchaseLocation, _AllowPurchasesProperty, 1)

            ' Runs before the other AllowPurchases rules so the alternate is cleared before it is
            ' checked.
            ValidationRules.AddRule(Of StructuredProductLocation)(AddressOf UpdateAlternatePurchaseLocation, _AllowPurchasesProperty, 0)

            ValidationRules.AddRule(Of StructuredProductLocation)(AddressOf HasAlternatePurchaseLocation, _AlternatePurchaseLocationProperty, 1)

            ' A change to AllowPurchases also reruns the AlternatePurchaseLocation rules.
            ValidationRules.AddDependentProperty(_AllowPurchasesProperty, _AlternatePurchaseLocationProperty)

            ValidationRules.AddRule(Of StructuredProductLocation)(AddressOf ValidateOrderLevel, _ReorderLevelProperty)
            ValidationRules.AddRule(Of StructuredProductLocation)(AddressOf ValidateOrderLevel, _MaximumLevelProperty)

            ' The True argument makes the dependency two-way, so editing either level reruns the
            ' rule on the other and both error messages stay in step.
            ValidationRules.AddDependentProperty(_ReorderLevelProperty, _MaximumLevelProperty, True)

            ValidationRules.AddRule(Of StructuredProductLocation)(AddressOf Validation.CommonRules.ValidLocation, _LocationIdProperty, 1)

        End Sub

        ''' <summary>
        ''' Shared by LocationId and AlternatePurchaseLocation; the message prefix tells the user
        ''' which of the two failed, for example " Location must be active" versus "Alternate
        ''' Purchase  Location must be active".
        ''' </summary>
        Private Shared Function ValidLocation(target As StructuredProductLocation, e As RuleArgs) As Boolean
            Dim message As String = ""
            Dim location As LocationDetailInfo = Nothing

            If e.PropertyName.Equals(_LocationIdProperty.Name) Then
                location = LocationDetailInfo.GetObject(target.LocationId)
                message = ""
            ElseIf e.PropertyName.Equals(_AlternatePurchaseLocationProperty.Name) Then
                ' Zero means no alternate location, so there is nothing to look up.
                If target.AlternatePurchaseLocation = 0 Then Return True
                location = LocationDetailInfo.GetObject(target.AlternatePurchaseLocation)
                message = "Alternate Purchase "
            Else
                Return False
            End If

            ' The existence check applies only to LocationId; an unknown alternate location goes
            ' straight on to the Active test.
            If Not location.IsValid AndAlso e.PropertyName.Equals(_LocationIdProperty.Name) Then
                e.Description = String.Format("{0} Location does not exist", message)
                Return False
            End If

            If Not location.Active Then
                e.Description = String.Format("{0} Location must be active", message)
                Return False
            End If

            If e.PropertyName.Equals(_LocationIdProperty.Name) Then
                Dim structuredProductLocationList = TryCast(target.Parent, StructuredProductLocationList)
                ' Null-conditional access yields Nothing when the row has no list or the list has
                ' no root, and the nullable comparison below then counts as not equal, skipping
                ' the posting account check.
                Dim postingMethod As InventoryPostByMethod? = structuredProductLocationList?.RootParent?.PostingMethod

                If postingMethod = InventoryPostByMethod.Location Then
                    ' The description is set ahead of the call and is only shown if
                    ' ArePostingAccountsValid returns False.
                    e.Description = "Posting accounts are invalid"
                    Return location.ArePostingAccountsValid()
                End If
            End If

            Return True
        End Function


        Private Shared Function ValidateOrderLevel(target As StructuredProductLocation, e As RuleArgs) As Boolean
            ' Skips the check while the rule engine is already busy on this object, so the two-way
            ' dependency between the levels does not recurse.
            If target.RuleState <> ValidationRuleState.None Then Return True
            ' Example: ReorderLevel 10 with MaximumLevel 5 fails; with MaximumLevel -1 the
            ' MaximumLevel >= 0 test is false and the rule passes.
            If e.PropertyName.Equals(_ReorderLevelProperty.Name) AndAlso target.MaximumLevel >= 0 AndAlso target.ReorderLevel > target.MaximumLevel Then
                e.Description = "Reorder level cannot be greater than maximum level unless maximum level is -1"
                Return False
            ElseIf e.PropertyName.Equals(_MaximumLevelProperty.Name) AndAlso target.MaximumLevel >= 0 AndAlso target.ReorderLevel > target.MaximumLevel Then
                e.Description = "Maximum level cannot be less than reorder level unless maximum level is -1"
                Return False
            End If

            Return True
        End Function

        Private Shared Function CheckUniqueLocation(target As StructuredProductLocation, e As RuleArgs) As Boolean
            If Not (target.Parent Is Nothing) Then
                ' Compares against every sibling in the parent list, including itself, so the Id
                ' test is what excludes the row's own entry; new rows receive an Id from GetNextId
                ' in Child_Create for this reason.
                For Each i As StructuredProductLocation In DirectCast(target.Parent, StructuredProductLocationList)
                    If target.LocationId = i.LocationId AndAlso target.Id <> i.Id Then
                        e.Description = "Duplicate locations are not allowed"
                        Return False
                    End If
                Next
            End If

            Return True
        End Function

        ''' <summary>
        ''' The first check applies whenever an alternate is set; the sibling check only applies
        ''' when this row cannot purchase and has a parent list.
        ''' </summary>
        Private Shared Function HasAlternatePurchaseLocation(target As StructuredProductLocation, e As RuleArgs) As Boolean
            If target.LocationId = target.AlternatePurchaseLocation AndAlso target.AlternatePurchaseLocation <> 0 Then
                e.Description = "Alternate purchase location cannot be the same as the original location."
                Return False
            End If

            If Not (target.Parent Is Nothing) AndAlso Not target.AllowPurchases AndAlso target.AlternatePurchaseLocation <> 0 Then
                With CType(target.Parent, StructuredProductLocationList)
                    ' Example: row A at location 3 with purchasing off and alternate 7 passes only
                    ' if a sibling at location 7 has AllowPurchases True.
                    If Not .Any(Function(obj) obj.AllowPurchases AndAlso obj.LocationId = target.AlternatePurchaseLocation) Then
                        e.Description = "Alternate purchase location must be a location that can be purchased into."
                        Return False
                    End If
                End With
            End If

            Return True
        End Function


        ''' <summary>
        ''' Attached to AllowPurchases at priority 0, it keeps dependent data consistent rather than
        ''' validating, so it always returns True.
        ''' </summary>
        Private Shared Function UpdateAlternatePurchaseLocation(target As StructuredProductLocation, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True

            If target.AllowPurchases Then
                ' BypassPropertyChecks is needed because CanWriteProperty refuses
                ' AlternatePurchaseLocation while AllowPurchases is True.
                Using target.BypassPropertyChecks
                    target.AlternatePurchaseLocation = 0
                End Using
            ElseIf Not (target.Parent Is Nothing) Then
                With CType(target.Parent, StructuredProductLocationList)
                    ' Finds siblings that use this location as their alternate; since this row no
                    ' longer allows purchases, their AllowPurchases rules are rerun so
                    ' HasAlternatePurchaseLocation flags them.
                    Dim validLocations = .Where(Function(obj) Not obj.AllowPurchases AndAlso obj.AlternatePurchaseLocation = target.LocationId AndAlso target.Id <> obj.Id)
                    For Each validLocation As StructuredProductLocation In validLocations
                        validLocation.CheckRules(_AllowPurchasesProperty)
                    Next
                End With
            End If

            Return True
        End Function

#End Region

#Region " Structure "

        ''' <summary>
        ''' Private so instances come only from the factory methods through the data portal;
        ''' IEditableObject support is turned off for this child.
        ''' </summary>
        Private Sub New()
            'Require use of factory methods
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Factory "

        ''' <summary>
        ''' Expects a reader already positioned on a row; the data portal creates the object and
        ''' calls Child_Fetch with it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StructuredProductLocation
            Return DataPortal.FetchChild(Of StructuredProductLocation)(dr)
        End Function

        Friend Shared Function NewObject() As StructuredProductLocation
            Return DataPortal.CreateChild(Of StructuredProductLocation)()
        End Function

#End Region

#Region " Data Access "

        Protected Overrides Sub Child_Create()
            ' New rows take an Id from GetNextId so CheckUniqueLocation can tell unsaved siblings
            ' apart before the database assigns real Ids.
            LoadProperty(_IdProperty, GetNextId())
            ' Every activity flag defaults to allowed for a newly added location.
            LoadProperty(_AllowSalesProperty, True)
            LoadProperty(_AllowPurchasesProperty, True)
            LoadProperty(_AllowJobsProperty, True)
            LoadProperty(_AllowServiceProperty, True)
            LoadProperty(_AllowInventoryProperty, True)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Column names here must match the result set the caller reads, for example
        ''' StructuredProductLocationId and BinNo rather than the property names.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("StructuredProductLocationId"))
                LoadProperty(_LocationIdProperty, .GetInteger("LocationId"))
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
                ' The stored cost is rounded with the same precision and midpoint rule as the
                ' setter, so fetched and edited values agree.
                LoadProperty(_LastPurchaseCostProperty, Decimal.Round(edr.GetDecimal("LastPurchaseCost"), DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update share one merge procedure, which takes the parent so the row is linked
        ''' to its structured product by Id.
        ''' </summary>
        Private Overloads Sub Child_Insert(parent As StructuredProduct)
            DoInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(parent As StructuredProduct)
            DoInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As StructuredProduct)
            Using mgr As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteStructuredProductLocation]"

                    ' ReadProperty reads the Id without the authorization checks a property getter
                    ' would apply.
                    cmd.Parameters.AddWithValue("@StructuredProductLocationId", ReadProperty(_IdProperty))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(parent As StructuredProduct)
            Using mgr As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeStructuredProductLocation]"

                    ' The Id is sent in and read back, so the merge procedure can replace the Id
                    ' assigned in Child_Create with the stored key.
                    Dim idParam = New SqlClient.SqlParameter("@StructuredProductLocationId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Id}
                    ' Bypasses property checks so every value can be read for saving.
                    Using BypassPropertyChecks
                        cmd.Parameters.Add(idParam)
                        cmd.Parameters.AddWithValue("@StructuredProductId", parent.Id)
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

                        ' The cost is only sent for new rows or when it has been changed;
                        ' otherwise the parameter is left out and the procedure's own handling of
                        ' a missing value applies.
                        If IsNew OrElse FieldManager.IsFieldDirty(_LastPurchaseCostProperty) Then
                            cmd.Parameters.AddWithValue("@LastPurchaseCost", LastPurchaseCost)
                        End If

                        cmd.ExecuteNonQuery()
                        ' LoadProperty stores the returned key without marking the row as changed
                        ' by the user or running rules.
                        LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
