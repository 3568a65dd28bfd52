' Holds one transaction line for stock allocation. It carries read-only order, product and
' location data loaded from a data reader, plus an editable allocate quantity and reserve date.
' Each change to the allocate quantity is pushed as a difference to the parent
' AllocateStockLineList, which keeps a running variance per product and location. Free stock and
' the stock-on-hand check read that variance back, so lines that share a product and location see
' each other's unsaved edits. Saving sends the allocate quantity to a stored procedure and makes
' it the new allocated baseline.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports System.Text

Namespace Inventory.Transaction
    ''' <summary>
    ''' A CSLA child object that is fetched and saved only through its parent list. Its Parent must
    ''' be an AllocateStockLineList for the quantity logic to work.
    ''' </summary>
    <Serializable()> _
    Public Class AllocateStockLine
        Inherits CalvefenGeneralBusinessBase(Of AllocateStockLine)

#Region " Events & Delegates "

#End Region

#Region " Public Types "

#End Region

#Region " Property & Member declarations "

        ''' <summary>
        ''' The identity comes from the TransactionLineId column. It is sent to the database as the
        ''' sales order line id when the line is saved.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Friend Shared _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)
        Public ReadOnly Property Customer() As String
            Get
                Return GetProperty(_CustomerProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Product)
        Public ReadOnly Property Product() As String
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Location)
        Public ReadOnly Property Location() As String
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure() As String
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityOrderedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOrdered)
        Public ReadOnly Property QuantityOrdered() As Decimal
            Get
                Return GetProperty(_QuantityOrderedProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityAllocatedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityAllocated)
        Public ReadOnly Property QuantityAllocated() As Decimal
            Get
                Return GetProperty(_QuantityAllocatedProperty)
            End Get
        End Property

        ''' <summary>
        ''' The working value the user edits. QuantityAllocated holds the last value loaded or
        ''' saved, and the two start out equal.
        ''' </summary>
        Private Shared ReadOnly _QuantityAllocateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityAllocate)
        <PositiveRange()> _
        Public Property QuantityAllocate() As Decimal
            Get
                Return GetProperty(_QuantityAllocateProperty)
            End Get
            Set(ByVal Value As Decimal)
                ' The setter goes through OnSetQuantityToAllocate so the parent's variance is
                ' updated before the value is stored.
                OnSetQuantityToAllocate(Value)
            End Set
        End Property

        Private ReadOnly Property QuantityOnHand() As Decimal
            Get
                ' With no parent list, on-hand stock counts as zero.
                If Me.Parent Is Nothing Then Return 0
                ' The parent list supplies the stock on hand for this line's product and location
                ' pair.
                Return CType(Me.Parent, AllocateStockLineList).GetStockOnHand(Me.ProductId, Me.LocationId)
            End Get
        End Property

        Public ReadOnly Property QuantityFree() As Decimal
            Get
                ' Adds the parent's allocation variance, scaled by this line's unit-of-measure
                ' factor, to stock on hand, then rounds to 4 places. Example: with 20 on hand, a
                ' variance of -5 and a factor of 2, the result is 20 + (-5 / 2) = 17.5.
                Return Math.Round(Me.QuantityOnHand + (CType(Me.Parent, AllocateStockLineList).GetAllocationVariance(Me.ProductId, Me.LocationId) / Me.UnitOfMeasureFactor), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property


        ''' <summary>
        ''' Optional reservation date. It is cleared by the validation rule whenever the allocate
        ''' quantity is zero.
        ''' </summary>
        Private Shared ReadOnly _ReserveDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ReserveDate)
        <MinDate()> _
        Public Property ReserveDate() As Date?
            Get
                Return GetProperty(_ReserveDateProperty)
            End Get
            Set(ByVal Value As Date?)
                SetProperty(_ReserveDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _LocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationId)
        Public ReadOnly Property LocationId() As Integer
            Get
                Return GetProperty(_LocationIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        Public ReadOnly Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The divisor used in QuantityFree to turn the parent's variance into this line's unit of
        ''' measure.
        ''' </summary>
        Private Shared ReadOnly _UnitOfMeasureFactorProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitOfMeasureFactor)
        Public ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return GetProperty(_UnitOfMeasureFactorProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public ReadOnly Property TransactionId() As Integer
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The order's outstanding quantity, which is the upper limit for the allocate quantity in
        ''' the validation rule.
        ''' </summary>
        Private Shared ReadOnly _QuantityOutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOutstanding)
        Public ReadOnly Property QuantityOutstanding() As Decimal
            Get
                Return GetProperty(_QuantityOutstandingProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionTypeName() As String
            Get
                ' Turns the enum member name into a display string through the ToFriendlyName
                ' extension.
                Return Me.TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate() As Date
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' When non-zero, this is the lower limit for the allocate quantity in the validation rule.
        ''' </summary>
        Protected Shared ReadOnly _QuantityPickingProperty As PropertyInfo(Of [Decimal]) = RegisterProperty(Of [Decimal])(Function(c) c.QuantityPicking)
        Public ReadOnly Property QuantityPicking() As [Decimal]
            Get
                Return GetProperty(_QuantityPickingProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityPackedProperty As PropertyInfo(Of [Decimal]) = RegisterProperty(Of [Decimal])(Function(c) c.QuantityPacked)
        Public ReadOnly Property QuantityPacked() As [Decimal]
            Get
                Return GetProperty(_QuantityPackedProperty)
            End Get
        End Property

        Private ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                ' Looks up product details in a shared cache, keyed by ProductId.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.ProductId)
            End Get
        End Property

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Default constructor
        ''' </summary>
        Private Sub New()
            ' The constructor is private, so instances come only from the data portal through
            ' GetObject.
            MyBase.New()

            ' Switches off CSLA's IEditableObject handling, so data binding does not begin, cancel
            ' or commit edits on this line by itself.
            Me.DisableIEditableObject = True
        End Sub

#End Region

#Region " Public functions / subroutines "
        ''' <summary>
        ''' ReserveDate can always be written while a non-zero quantity is being allocated. Any
        ''' other case, and every other property, falls through to the base authorization.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_ReserveDateProperty.Name) AndAlso Me.QuantityAllocate <> 0 Then
                Return True
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function
        Protected Overrides Sub AddBusinessRules()
            ' Call the base class so that our RuleHandlers still work
            MyBase.AddBusinessRules()

            ' Adds the quantity check for QuantityAllocate at priority 1, on top of the base class
            ' rules.
            ValidationRules.AddRule(Of AllocateStockLine)(AddressOf ValidateQuantityAllocate, _QuantityAllocateProperty, 1)
        End Sub

        ''' <summary>
        ''' Runs the checks in order and reports the first failure: outstanding limit, then picking
        ''' limit, then stock on hand. If all pass and the quantity is zero, it clears the reserve
        ''' date.
        ''' </summary>
        Private Shared Function ValidateQuantityAllocate(ByVal target As AllocateStockLine, ByVal e As RuleArgs) As Boolean
            ' When RuleState is non-zero, the rule passes without running any check.
            If target.RuleState <> 0 Then Return True

            ' Ensure it does not exceed the order outstanding.
            If target.QuantityAllocate > target.QuantityOutstanding Then
                ' Example: with 8 outstanding, allocating 10 fails here, while allocating 8
                ' passes.
                e.Description = "The allocate quantity cannot exceed the order quantity outstanding."
                Return False
            End If

            ' Ensure it is not less than the picking.
            If target.QuantityAllocate < target.QuantityPicking AndAlso target.QuantityPicking <> 0 Then
                ' The picking limit only applies when something is being picked. Example: with 3
                ' picking, allocating 2 fails; with 0 picking, any amount passes this check.
                e.Description = "The allocate quantity cannot be less than the quantity being picked."
                Return False
            End If

            ' Ensure it does not exceed the stock on hand.
            If target.QuantityOnHand + CType(target.Parent, AllocateStockLineList).GetAllocationVariance(target.ProductId, target.LocationId) < 0 Then
                ' This check adds the parent's variance directly to on-hand stock, so raising
                ' allocations on lines with the same product and location pushes the sum down.
                ' Example: 4 on hand with a variance of -6 gives -2, which fails.
                e.Description = "The allocate quantity cannot exceed quantity on hand."
                Return False
            End If

            If target.QuantityAllocate = 0 Then
                ' BypassPropertyChecks is needed here because CanWriteProperty no longer grants
                ' ReserveDate once the quantity is zero, and the bypass also stops the set from
                ' starting another round of rules.
                Using target.BypassPropertyChecks
                    target.ReserveDate = Nothing
                End Using
            End If

            Return True
        End Function

        Private Sub OnSetQuantityToAllocate(ByVal value As Decimal)
            ' The variance is the old value minus the new one. Example: going from 10 to 15 gives
            ' -5, which lowers the parent's variance and so lowers free stock for this product and
            ' location.
            Dim variance As Decimal = ReadProperty(_QuantityAllocateProperty) - value

            ' Setting the same value again leaves the parent's totals alone.
            If variance <> 0 Then
                CType(Me.Parent, AllocateStockLineList).UpdateAllocationVariance(Me.ProductId, Me.LocationId, variance)
            End If
            ' The stored value is rounded to 4 places, away from zero, and SetProperty then runs
            ' the validation rule.
            SetProperty(_QuantityAllocateProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
        End Sub

        ''' <summary>
        ''' Takes fresh order quantities from outside the line, for example after another
        ''' transaction has changed them. It brings the parent's variance up to date and re-runs the
        ''' allocate check.
        ''' </summary>
        Friend Sub RefreshQuantities(quantityOutstanding As Decimal,
                                     quantityOrdered As Decimal,
                                     quantityAllocated As Decimal)

            ' We need to make this call to ensure that if there is a picking transaction
            ' created then stock on hand will be reduced by the other lines currently 
            ' picking.
            CType(Me.Parent, AllocateStockLineList).ResetStockOnHand()

            SetProperty(_QuantityOutstandingProperty, quantityOutstanding)
            SetProperty(_QuantityOrderedProperty, quantityOrdered)

            ' Here the variance is the new allocated value minus the stored one. Example: stored
            ' 10 and incoming 12 gives +2, which is passed to the parent.
            Dim variance As Decimal = quantityAllocated - ReadProperty(_QuantityAllocatedProperty)
            If variance <> 0 Then
                CType(Me.Parent, AllocateStockLineList).UpdateAllocationVariance(Me.ProductId, Me.LocationId, variance)
            End If

            SetProperty(_QuantityAllocatedProperty, quantityAllocated)

            ' The limits the rule checks against have just changed, so the current allocate
            ' quantity is validated again without being set.
            RevalidateAllocate()
        End Sub

        ''' <summary>
        ''' Lets the parent list re-check this line, for example after another line with the same
        ''' product and location has changed the shared variance.
        ''' </summary>
        Friend Sub RevalidateAllocate()
            CheckRules(_QuantityAllocateProperty.Name)
        End Sub
#End Region

#Region " Friend Shared functions / subroutines "
        Friend Shared Function GetObject(edr As Data.ExtendedSafeDataReader) As AllocateStockLine

            ' The data portal creates the object and routes the reader to Child_Fetch.
            Return Csla.DataPortal.FetchChild(Of AllocateStockLine)(edr)
        End Function

        ''' <summary>
        ''' LoadProperty writes the values without running rules or the QuantityAllocate setter, so
        ''' loading adds nothing to the parent's variance.
        ''' </summary>
        Private Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("TransactionLineId"))

                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                ' Display text is built as code followed by the name in brackets, for example "ABC
                ' (Widget)". The same format is used for product, location and unit of measure.
                LoadProperty(_CustomerProperty, String.Format("{0} ({1})", .GetString("CustomerCode"), .GetString("CustomerName")))
                LoadProperty(_ProductProperty, String.Format("{0} ({1})", .GetString("ProductCode"), .GetString("ProductDescription")))
                LoadProperty(_LocationProperty, String.Format("{0} ({1})", .GetString("LocationCode"), .GetString("LocationDescription")))
                LoadProperty(_UnitOfMeasureProperty, String.Format("{0} ({1})", .GetString("UnitOfMeasureCode"), .GetString("UnitOfMeasureDescription")))

                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                ' QuantityAllocate and QuantityAllocated are read from the same column, so a
                ' freshly loaded line starts with no pending change.
                LoadProperty(_QuantityAllocateProperty, .GetDecimal("QuantityAllocated"))
                LoadProperty(_QuantityAllocatedProperty, .GetDecimal("QuantityAllocated"))
                LoadProperty(_ReserveDateProperty, .GetNullableDateTime("ReserveDate"))

                LoadProperty(_QuantityOutstandingProperty, .GetDecimal("QuantityOutstanding"))

                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_LocationIdProperty, .GetInteger("LocationId"))
                LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                LoadProperty(_UnitOfMeasureFactorProperty, .GetDecimal("UnitOfMeasureFactor"))
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))

                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_QuantityPackedProperty, .GetDecimal("QuantityPacked"))
                LoadProperty(_QuantityPickingProperty, .GetDecimal("QuantityPicking"))
            End With

        End Sub

#End Region

#Region " Private Methods "
        ''' <summary>
        ''' The parent's save calls this for the child. Insert and update share one path, because
        ''' the stored procedure adjusts the allocation for an existing order line.
        ''' </summary>
        Private Sub Child_Update()
            DoInsertUpdate()
        End Sub

        Private Sub DoInsertUpdate()
            ' Uses the company connection for the Platform connection type. The connection and the
            ' command are disposed when the Using blocks end.
            Using cm = DATA.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[adjustAllocation]"
                    With command
                        .Parameters.AddWithValue("@SalesOrderLineId", Me.Id)
                        .Parameters.AddWithValue("@QuantityAllocate", Me.QuantityAllocate)
                        ' A missing reserve date is sent as DBNull, so the parameter still carries
                        ' a database null.
                        .Parameters.AddWithValue("@ReserveDate", If(Me.ReserveDate.HasValue, CObj(Me.ReserveDate.Value), DBNull.Value))
                        ' Records the current principal's user name as the one who made the
                        ' change.
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                        .ExecuteNonQuery()

                        ' Only runs if ExecuteNonQuery does not throw. The saved quantity becomes
                        ' the new allocated baseline, and later calls to RefreshQuantities measure
                        ' their variance from it.
                        Me.LoadProperty(_QuantityAllocatedProperty, Me.QuantityAllocate)
                    End With
                End Using
            End Using

        End Sub
#End Region


    End Class
End Namespace
