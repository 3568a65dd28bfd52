' Represents one line of a manufacture order as a CSLA child object: the assembly to build, how
' many, its source and destination locations, its costs and an optional link to a sales order
' line. ManufactureOrderLineList creates lines or fetches them row by row from a shared reader
' through the data portal. On save, the parent ManufactureOrder drives Child_Insert, Child_Update
' or Child_DeleteSelf, which call stored procedures and then save the line's own children. Each
' line holds editable order, issue and return quantities next to ordered, issued and returned
' values loaded from the same columns, and its rules compare the two sets.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking

Namespace Inventory.Transaction
    <Serializable()>
    Public NotInheritable Class ManufactureOrderLine
        Inherits ManufactureTransactionLine(Of ManufactureOrderLine)

#Region " Declarations & Properties"

#Region " Overridable Property Overrides "

        ''' <summary>
        ''' Marks the line as not stock-in; CanWriteProperty passes this flag to
        ''' ProductDetails.IsTrackingRequired to decide whether tracking may be edited.
        ''' </summary>
        Protected Overrides ReadOnly Property StockIn As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Tracking records created for this line are tagged with the manufacture order transaction
        ''' type.
        ''' </summary>
        Protected Overrides ReadOnly Property TrackingTransactionType As Enumerations.TransactionType
            Get
                Return TransactionType.ManufactureOrder
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Read-only to callers; it changes only through MarkSalesOrderLineId or when Child_Fetch
        ''' loads it.
        ''' </summary>
        Public Shared ReadOnly _SalesOrderLineIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.SalesOrderLineId)
        Public ReadOnly Property SalesOrderLineId() As Int32
            Get
                Return GetProperty(_SalesOrderLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity has no storage of its own here, so any code that reads or writes it goes
        ''' through QuantityOrder and its rounding. For example, setting 2.34565 stores 2.3457.
        ''' </summary>
        Public Overrides Property Quantity As Decimal
            Get
                Return Me.QuantityOrder
            End Get
            Set(value As Decimal)
                Me.QuantityOrder = value
            End Set
        End Property

        Public Shared ReadOnly _QuantityOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOrder)
        Public Property QuantityOrder() As Decimal
            Get
                Return GetProperty(_QuantityOrderProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityOrderProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Shared ReadOnly _QuantityIssueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityIssue)
        ''' <summary>
        ''' The setter is Friend, so only code in this assembly can change the value. Child_Fetch
        ''' also loads the separate QuantityIssued property from the same column.
        ''' </summary>
        Public Property QuantityIssue() As Decimal
            Get
                Return GetProperty(_QuantityIssueProperty)
            End Get
            Friend Set(value As Decimal)
                SetProperty(_QuantityIssueProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Shared ReadOnly _QuantityReturnProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityReturn)
        Public Property QuantityReturn() As Decimal
            Get
                Return GetProperty(_QuantityReturnProperty)
            End Get
            Friend Set(value As Decimal)
                SetProperty(_QuantityReturnProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

#End Region

#Region " Command Options "

        Friend Sub MarkSalesOrderLineId(SalesOrderLineId As Int32)
            If Me.RootParent IsNot Nothing Then
                If TypeOf Me.RootParent Is ManufactureOrder Then
                    If DirectCast(Me.RootParent, ManufactureOrder).UseWorkOrder = True Then
                        LoadProperty(_SalesOrderLineIdProperty, SalesOrderLineId)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Resets the issued and returned values through LoadProperty, so no change notification or
        ''' rule run follows.
        ''' </summary>
        Friend Sub SetManufactureOrderLineValues(orderLine As ManufactureOrderLine)
            LoadProperty(_QuantityIssuedProperty, Decimal.Zero)
            LoadProperty(_QuantityReturnedProperty, Decimal.Zero)
        End Sub

        ''' <summary>
        ''' A change inside a tracking child is raised again as a change of the Tracking property,
        ''' so the rules and bindings attached to that property run again.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                Me.PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

#End Region

#Region " Validation & Update Checking "

        ''' <summary>
        ''' Issued and returned quantities can never be written here. Locations stay writable only
        ''' while nothing has been issued or returned; for example, QuantityIssued 5 with
        ''' QuantityReturned 0 makes both locations read-only. Any other property falls back to the
        ''' base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_TrackingProperty.Name) Then
                Return ProductDetails.IsTrackingRequired(StockIn)
            ElseIf propertyName.Equals(_QuantityIssuedProperty.Name) OrElse
                    propertyName.Equals(_QuantityReturnedProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_SourceLocationProperty.Name) OrElse
                    propertyName.Equals(_DestinationLocationProperty.Name) Then
                Return Me.QuantityIssued = Decimal.Zero AndAlso Me.QuantityReturned = Decimal.Zero
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' IgnoreRulesWhenNotDirty is added at priority -4, so it runs before the other rules on
        ''' those properties and can cancel them. The quantity check runs at priority 1.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of ManufactureOrderLine)(AddressOf IgnoreRulesWhenNotDirty, _ProductProperty, -4) ' code optimization
            ValidationRules.AddRule(Of ManufactureOrderLine)(AddressOf IgnoreRulesWhenNotDirty, _AssemblyProperty, -4) ' code optimization
            ValidationRules.AddRule(Of ManufactureOrderLine)(AddressOf IgnoreRulesWhenNotDirty, _UnitOfMeasureProperty, -4) ' code optimization
            ValidationRules.AddRule(Of ManufactureOrderLine)(AddressOf IgnoreRulesWhenNotDirty, _SourceLocationProperty, -4) ' code optimization
            ValidationRules.AddRule(Of ManufactureOrderLine)(AddressOf IgnoreRulesWhenNotDirty, _DestinationLocationProperty, -4) ' code optimization

            ValidationRules.AddRule(Of ManufactureOrderLine)(AddressOf ValidateQuantityOrdered, _QuantityOrderProperty, 1)
        End Sub

        ''' <summary>
        ''' The check applies only in the OnNewDirty and OnFetch rule states. Example: ordered 3,
        ''' issued 5, returned 1 gives 3 &lt; 4, which fails; ordered 4 passes.
        ''' </summary>
        Protected Shared Function ValidateQuantityOrdered(target As ManufactureOrderLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnNewDirty AndAlso target.RuleState <> ValidationRuleState.OnFetch Then Return True

            With target
                ' Quantity here is QuantityOrder, while QuantityIssued and QuantityReturned are
                ' the values loaded on fetch.
                If .Quantity < (.QuantityIssued - .QuantityReturned) Then
                    e.Description = "Quantity ordered cannot be less than than the quantity issued less what has been returned."
                    Return False
                End If
            End With
            Return True
        End Function

        ''' <summary>
        ''' Skips the remaining rules for a property when all of these hold: the line already
        ''' exists, its root parent is processed and allows writes after processing, the current
        ''' order does not exceed the fetched ordered amount in magnitude, and that field is not
        ''' dirty. Example: fetched 10, now 8, field clean, so the later rules are skipped. The rule
        ''' itself always returns True, so it never marks the property broken.
        ''' </summary>
        Private Shared Function IgnoreRulesWhenNotDirty(target As ManufactureOrderLine, e As RuleArgs) As Boolean

            ' If RootParent is Nothing, the null-conditional makes the condition Nothing, which If
            ' treats as False, so the rules still run.
            If (Not target.IsNew AndAlso target.RootParent?.IsProcessed) AndAlso
                    target.RootParent?.AllowWriteAfterProcess AndAlso
                    Math.Abs(target.QuantityOrder) <= Math.Abs(target.QuantityOrdered) AndAlso
                    Not target.FieldManager.IsFieldDirty(target.FieldManager.GetRegisteredProperties.First(Function(prop) prop.Name.Equals(e.PropertyName, StringComparison.CurrentCultureIgnoreCase))) Then
                e.StopProcessing = True
            End If
            Return True
        End Function

#End Region

#Region " Data Access "

#Region " Constructors "

        ''' <summary>
        ''' Instances come from NewObject or GetObject through the data portal.
        ''' </summary>
        Protected Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Reads only the reader's current row; the calling list advances the reader.
        ''' </summary>
        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ManufactureOrderLine
            Return DataPortal.FetchChild(Of ManufactureOrderLine)(edr)
        End Function

        Protected Friend Shared Function NewObject() As ManufactureOrderLine
            Return DataPortal.CreateChild(Of ManufactureOrderLine)()
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A new line gets an id from GetNextId, an order quantity of 1 and extended properties
        ''' keyed by 0, before the base creation runs.
        ''' </summary>
        Private Overloads Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_QuantityOrderProperty, Decimal.One)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ManufactureOrderLine).Name, 0))
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Order matters in this method. Id is loaded before the extended properties keyed by it.
        ''' Assembly is loaded before Product, which is read from AssemblyDetails. QuantityOrder is
        ''' loaded before UnitCost, which divides by Quantity: TotalCost 50 over QuantityOrdered 4
        ''' gives 12.5, with SafeDivide handling a zero quantity.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ManufactureOrderLineId"))
                LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                ' The same three columns fill both the editable quantities and the ordered, issued
                ' and returned values, so right after a fetch the two sets are equal.
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityOrderProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityIssueProperty, .GetDecimal("QuantityIssued"))
                LoadProperty(_QuantityReturnProperty, .GetDecimal("QuantityReturned"))

                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_QuantityIssuedProperty, .GetDecimal("QuantityIssued"))
                LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))

                LoadProperty(_UnitCostProperty, .GetDecimal("TotalCost").SafeDivide(Me.Quantity))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SourceLocationProperty, .GetInteger("FromLocationId"))
                LoadProperty(_DestinationLocationProperty, .GetInteger("ToLocationId"))
                LoadProperty(_ProductProperty, Me.AssemblyDetails.ProductId)
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureFactorProperty, .GetDecimal("UnitOfMeasureFactor"))
                LoadProperty(_SetupAndTeardownUnitCostProperty, .GetNullableDecimal("SetupAndTeardownUnitCost"))
                LoadProperty(_SetupAndTeardownCostProperty, .GetNullableDecimal("SetupAndTeardownCost"))

                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ManufactureOrderLine).Name, Me.Id))
                LoadProperty(_SalesOrderLineIdProperty, .GetInteger("SalesOrderLineId"))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update share OnInsertUpdate and its merge procedure.
        ''' </summary>
        Private Sub Child_Insert(parent As ManufactureOrder, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(parent As ManufactureOrder, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        ''' Deletes the row by Id on a connection obtained from ConnectionManager for this call.
        ''' </summary>
        Private Sub Child_DeleteSelf(parent As ManufactureOrder, IsPosted As Boolean)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteManufactureOrderLine]"
                    With cmd
                        .Parameters.AddWithValue("@ManufactureOrderLineId", Me.Id)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' A line with no assembly is skipped entirely, including its children.
        ''' </summary>
        Private Sub OnInsertUpdate(parent As ManufactureOrder, IsPosted As Boolean)
            If Me.Assembly = 0 Then Exit Sub
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeManufactureOrderLine]"
                    With cmd
                        ' The id parameter is input/output so the merge procedure can return the
                        ' database id of a new line.
                        Dim IdParam = .Parameters.AddWithValue("@ManufactureOrderLineId", Me.Id)
                        IdParam.Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@ManufactureOrderId", parent.Id)
                        .Parameters.AddWithValue("@AssemblyId", Me.Assembly)
                        .Parameters.AddWithValue("@LineNo", Me.LineNo)
                        .Parameters.AddWithValue("@Description", Me.Description)
                        .Parameters.AddWithValue("@FromLocationId", Me.SourceLocation)
                        .Parameters.AddWithValue("@ToLocationId", Me.DestinationLocation)
                        If parent.UseWorkOrder = True Then
                            .Parameters.AddWithValue("@SalesOrderLineId", Me.SalesOrderLineId)
                        End If
                        .Parameters.AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                        .Parameters.AddWithValue("@QuantityOrdered", Me.Quantity)

                        .Parameters.AddWithValue("@UnitCost", Me.UnitCost)
                        .Parameters.AddWithValue("@TotalCost", Me.Total)
                        ' A nullable cost without a value is sent as DBNull.
                        .Parameters.AddWithValue("@SetupAndTeardownUnitCost", IIf(Me.SetupAndTeardownUnitCost.HasValue, Me.SetupAndTeardownUnitCost, DBNull.Value))
                        .Parameters.AddWithValue("@SetupAndTeardownCost", IIf(Me.SetupAndTeardownCost.HasValue, Me.SetupAndTeardownCost, DBNull.Value))
                        .Parameters.AddWithValue("@Notes", Me.Notes)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        .ExecuteNonQuery()

                        ' IsNew is still true at this point for an unsaved line, so the returned
                        ' id replaces the temporary one from GetNextId.
                        If Me.IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(IdParam.Value))
                        End If

                        ' Children are saved after the line's row exists, using the final id.
                        FieldManager.UpdateChildren(Me, IsPosted)

                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' A copy starts with nothing issued or returned in either set, which also makes its
        ''' locations writable again under CanWriteProperty.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()
            LoadProperty(_QuantityIssueProperty, Decimal.Zero)
            LoadProperty(_QuantityIssuedProperty, Decimal.Zero)

            LoadProperty(_QuantityReturnProperty, Decimal.Zero)
            LoadProperty(_QuantityReturnedProperty, Decimal.Zero)

        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Holds the lines of one manufacture order and keeps them saved together.
    ''' </summary>
    <Serializable()>
    Public Class ManufactureOrderLineList
        Inherits CalvefenBusinessListBase(Of ManufactureOrderLineList, ManufactureOrderLine)
        Implements IManufactureTransactionLineList

#Region " Overrides "

        ''' <summary>
        ''' After a removal, every clean line left in the list is marked dirty, so the next save
        ''' rewrites all of them.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            Me.ToList.ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())
        End Sub

        ''' <summary>
        ''' Clean lines are marked dirty only while list change events are on. Because Child_Fetch
        ''' turns them off, fetched lines load clean.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As ManufactureOrderLine)
            MyBase.InsertItem(index, item)
            If Me.RaiseListChangedEvents Then
                Me.ToList.ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())
            End If
        End Sub

        ''' <summary>
        ''' Used when a bound control adds a row, so new lines always come from NewObject.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim objItem = ManufactureOrderLine.NewObject
            Add(objItem)
            Return objItem
        End Function

#End Region

#Region " Data Access Methods"

        ''' <summary>
        ''' Returns True if any removed line that had already been saved has issued or returned
        ''' quantities. Unsaved lines are ignored because they have no stock history.
        ''' </summary>
        Friend Function ContainsDeleted() As Boolean
            For Each line As ManufactureOrderLine In Me.DeletedList
                If Not line.IsNew Then
                    If line.QuantityIssued <> Decimal.Zero OrElse line.QuantityReturned <> Decimal.Zero Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        Private Function IManufactureTransactionLineList_AddNew() As IManufactureTransactionLine Implements IManufactureTransactionLineList.AddNew
            Throw New NotImplementedException
        End Function

#Region " Factory Methods "

        Private Sub New()
            'Require use of factory methods
        End Sub

        Friend Shared Function NewList() As ManufactureOrderLineList
            Return DataPortal.CreateChild(Of ManufactureOrderLineList)()
        End Function

        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As ManufactureOrderLineList
            Return DataPortal.FetchChild(Of ManufactureOrderLineList)(edr)
        End Function

#End Region

        ''' <summary>
        ''' Reads every remaining row into a line, with list events off so the inserts do not dirty
        ''' the other lines, then turns events back on.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            Me.RaiseListChangedEvents = False
            With edr
                While .Read
                    Me.Add(ManufactureOrderLine.GetObject(edr))
                End While
            End With
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Navigation Properties "

        ''' <summary>
        ''' Returns Nothing when there is no parent. A parent that does not implement
        ''' IManufactureTransaction raises InvalidCastException.
        ''' </summary>
        Public ReadOnly Property RootParent As IManufactureTransaction Implements IManufactureTransactionLineList.RootParent
            Get
                Return DirectCast(Me.Parent, IManufactureTransaction)
            End Get
        End Property

#End Region

    End Class
End Namespace
