' Holds one product line of a manufacture stock order, recording how much of the product to
' transfer from a source location and how much to buy from a supplier, plus a list type that loads
' these lines from a stored procedure. ManufactureStockOrderLineList.Child_Fetch runs the
' procedure with the parent's work orders and locations and builds one line per returned row
' through ManufactureStockOrderLine.GetObject and its Child_Fetch. Each line picks a default
' supplier from the product's suppliers and starts included when either quantity is non-zero.
' After loading, CanWriteProperty and CSLA validation rules govern edits: the supplier is locked
' while nothing is to be ordered, Include is locked while both quantities are zero, and Include is
' cleared automatically when both quantities drop to zero.
Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Transaction

    ''' <summary>
    ''' This is the class that will hold data pertaining to manufacturing of products
    ''' </summary>
    <Serializable>
    Public NotInheritable Class ManufactureStockOrderLine : Inherits CalvefenGeneralBusinessBase(Of ManufactureStockOrderLine)
#Region " Properties"


        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)

        Public ReadOnly Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceLocationId)

        Public ReadOnly Property SourceLocationId() As Integer
            Get
                Return GetProperty(_SourceLocationIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DestinationLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DestinationLocationId)

        Public ReadOnly Property DestinationLocationId() As Integer
            Get
                Return GetProperty(_DestinationLocationIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierId)

        Public Property SupplierId() As Integer
            Get
                Return GetProperty(_SupplierIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SupplierIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _QuantityRequiredProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityRequired)

        Public ReadOnly Property QuantityRequired() As Decimal
            Get
                Return GetProperty(_QuantityRequiredProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityToTransferProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityToTransfer)

        <PositiveRange()>
        Public Property QuantityToTransfer() As Decimal
            Get
                Return GetProperty(_QuantityToTransferProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityToTransferProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _QuantityToOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityToOrder)

        <PositiveRange()>
        Public Property QuantityToOrder() As Decimal
            Get
                Return GetProperty(_QuantityToOrderProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityToOrderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _QuantityAtSourceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityAtSource)

        Public ReadOnly Property QuantityAtSource() As Decimal
            Get
                Return GetProperty(_QuantityAtSourceProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityAtDestinationProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityAtDestination)

        Public ReadOnly Property QuantityAtDestination() As Decimal
            Get
                Return GetProperty(_QuantityAtDestinationProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityOnOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOnOrder)

        Public ReadOnly Property QuantityOnOrder() As Decimal
            Get
                Return GetProperty(_QuantityOnOrderProperty)
            End Get
        End Property

        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)

        Public Property Include() As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductDetailsProperty As PropertyInfo(Of ProductDetailInfo) = RegisterProperty(Of ProductDetailInfo)(Function(c) c.ProductDetails)

        Public ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                Return GetProperty(_ProductDetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierDetailsProperty As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(Function(c) c.SupplierDetails)

        Public ReadOnly Property SupplierDetails() As SupplierDetailInfo
            Get
                ' The cached supplier is reused only while its Id still matches SupplierId, so
                ' changing SupplierId makes the next read load the matching supplier instead of
                ' returning stale details.
                If FieldManager.FieldExists(_SupplierDetailsProperty) Then
                    If ReadProperty(_SupplierDetailsProperty).Id = SupplierId Then
                        Return GetProperty(_SupplierDetailsProperty)
                    End If
                End If
                LoadProperty(_SupplierDetailsProperty, SupplierDetailInfo.GetObject(SupplierId))
                Return GetProperty(_SupplierDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Locks fields that have no meaning for the current quantities. For example, with
        ''' QuantityToOrder 0 and QuantityToTransfer 2, SupplierId is read-only but Include stays
        ''' writable; with both at 0, both are read-only. Other properties defer to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_SupplierIdProperty.Name) Then
                If QuantityToOrder = 0 Then
                    Return False
                End If
            ElseIf propertyName.Equals(_IncludeProperty.Name) Then
                If QuantityToOrder = 0 AndAlso QuantityToTransfer = 0 Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Business Methods "

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Rules are listed in priority order; the quantity rules use priority 1 and
            ' IncludeUpdated uses 0, so CSLA runs IncludeUpdated first and can clear Include
            ' before the quantity checks, which then pass early because the line is excluded.
            ValidationRules.AddRule(AddressOf SupplierValidated, _SupplierIdProperty)

            ValidationRules.AddRule(AddressOf QuantityToTransferValidated, _QuantityToTransferProperty, 1)

            ValidationRules.AddRule(AddressOf QuantityToOrderValidated, _QuantityToOrderProperty, 1)

            ValidationRules.AddRule(AddressOf IncludeUpdated, _QuantityToTransferProperty, 0)

            ValidationRules.AddRule(AddressOf IncludeUpdated, _QuantityToOrderProperty, 0)

            ValidationRules.AddRule(AddressOf IncludeUpdated, _IncludeProperty, 0)

            ' Each dependency makes a change to the first property recheck the rules of the
            ' second, so editing QuantityToOrder or toggling Include revalidates the supplier.
            ValidationRules.AddDependentProperty(_QuantityToOrderProperty, _SupplierIdProperty)

            ValidationRules.AddDependentProperty(_IncludeProperty, _SupplierIdProperty)
            ' Toggling Include rechecks both quantity rules, since they only apply to included
            ' lines.
            ValidationRules.AddDependentProperty(_IncludeProperty, _QuantityToTransferProperty)
            ValidationRules.AddDependentProperty(_IncludeProperty, _QuantityToOrderProperty)

        End Sub

        Private Shared Function SupplierValidated(ByVal target As ManufactureStockOrderLine, ByVal e As RuleArgs) As Boolean
            ' No supplier is needed when nothing is to be ordered or the line is excluded, so
            ' these cases always pass.
            If target.QuantityToOrder = 0 OrElse Not target.Include Then Return True
            If Not target.SupplierDetails.IsValid Then
                e.Description = "Supplier is not valid"
                Return False
            End If
            If Not target.SupplierDetails.Active Then
                e.Description = "Supplier is not active"
                Return False
            End If

            Return True
        End Function

        Private Shared Function QuantityToTransferValidated(ByVal target As ManufactureStockOrderLine, ByVal e As RuleArgs) As Boolean
            If Not target.Include Then Return True
            ' With QuantityAtSource 4 and QuantityToTransfer 5 the rule fails; the transfer rights
            ' check is reached only for a positive quantity that the source stock can cover, so a
            ' quantity of 0 passes without it.
            If target.QuantityToTransfer > target.QuantityAtSource Then
                e.Description = "Not enough stock at the source location"
                Return False
            ElseIf target.QuantityToTransfer > Decimal.Zero AndAlso Not StockTransfer.CanAdd() Then
                e.Description = "Don't have rights to create or process stock transfers"
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function QuantityToOrderValidated(ByVal target As ManufactureStockOrderLine, ByVal e As RuleArgs) As Boolean
            If Not target.Include Then Return True
            ' Purchase-order rights matter only when something will actually be ordered on an
            ' included line.
            If target.QuantityToOrder > Decimal.Zero AndAlso Not PurchaseOrder.CanAdd() Then
                e.Description = "Don't have rights to create or process purchase orders"
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Acts as a side-effect rule rather than a check: it always returns True, but when an
        ''' included line has both quantities at 0 it switches Include off.
        ''' </summary>
        Private Shared Function IncludeUpdated(ByVal target As ManufactureStockOrderLine, ByVal e As RuleArgs) As Boolean
            If target.QuantityToTransfer = 0 AndAlso target.QuantityToOrder = 0 AndAlso target.Include Then
                ' LoadProperty is used because CanWriteProperty makes Include read-only once both
                ' quantities are 0, which a normal setter would refuse; PropertyHasChanged then
                ' raises the change notification and triggers the dependent supplier and quantity
                ' rules.
                target.LoadProperty(_IncludeProperty, False)
                target.PropertyHasChanged(_IncludeProperty.Name)
            End If
            Return True
        End Function

#End Region

#Region " Constructors "

        Private Sub New()
            ' Turns off CSLA's IEditableObject handling for the line, so data binding's BeginEdit
            ' and CancelEdit calls are not applied to it.
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' The reader must already be on a row; DataPortal.FetchChild creates the line and passes
        ''' the reader to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ManufactureStockOrderLine
            Return DataPortal.FetchChild(Of ManufactureStockOrderLine)(dr)
        End Function

        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                ' The Id is not read from the row; it comes from GetNextId.
                LoadProperty(_IdProperty, GetNextId())
                LoadProperty(_SourceLocationIdProperty, .GetInteger("SourceLocationId"))
                LoadProperty(_DestinationLocationIdProperty, .GetInteger("DestinationLocationId"))
                LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                LoadProperty(_ProductDetailsProperty, ProductDetailInfo.GetObject(ProductId))

                'Get highest priority supplier. (Zero being the highest)
                Dim ProductSupplier As ProductSupplierDetailInfo = ProductDetails.ProductSuppliers.OrderBy(Function(o) o.SupplierPriority).FirstOrDefault()
                LoadProperty(_SupplierIdProperty, If(ProductSupplier Is Nothing, 0, ProductSupplier.Id))

                ' The procedure's QuantityToPurchase column feeds QuantityToOrder.
                LoadProperty(_QuantityToOrderProperty, .GetDecimal("QuantityToPurchase"))
                LoadProperty(_QuantityToTransferProperty, .GetDecimal("QuantityToTransfer"))
                ' The required quantity is derived rather than read: ordering 3 and transferring 5
                ' gives QuantityRequired 8, and it keeps that value if the user later edits either
                ' quantity.
                LoadProperty(_QuantityRequiredProperty, QuantityToOrder + QuantityToTransfer)
                LoadProperty(_QuantityAtSourceProperty, .GetDecimal("QuantityAtSource"))
                LoadProperty(_QuantityAtDestinationProperty, .GetDecimal("QuantityAtDestination"))
                LoadProperty(_QuantityOnOrderProperty, .GetDecimal("QuantityOnOrder"))
                ' A line starts included when either quantity is non-zero, which matches the
                ' condition under which CanWriteProperty lets Include be edited.
                LoadProperty(_IncludeProperty, Not QuantityToTransfer = Decimal.Zero OrElse Not QuantityToOrder = Decimal.Zero)
            End With

            ' Runs the supplier rule straight after loading so a default supplier that is invalid
            ' or inactive is flagged before the user edits anything.
            ValidationRules.CheckRules(_SupplierIdProperty)

        End Sub


#End Region

    End Class

    ''' <summary>
    ''' This is a collection that will hold all the data pertaining to the data
    ''' that is being transfered between the locations
    ''' this list will be used for manufacture orders
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public NotInheritable Class ManufactureStockOrderLineList : Inherits CalvefenBusinessListBase(Of ManufactureStockOrderLineList, ManufactureStockOrderLine)

        ''' <summary>
        ''' Builds the list from the parent order's work orders and locations through Child_Fetch.
        ''' </summary>
        Friend Shared Function GetList(parent As ManufactureStockOrder) As ManufactureStockOrderLineList
            Return DataPortal.FetchChild(Of ManufactureStockOrderLineList)(parent)
        End Function

        Private Sub New()

        End Sub

        Private Sub Child_Fetch(parent As ManufactureStockOrder)
            ' Without both a source and a destination location the procedure is not called and the
            ' list stays empty.
            If parent.DefaultSourceLocation > 0 AndAlso parent.DestinationLocation > 0 Then
                ' List-changed events are suppressed while rows are added in bulk, so bound
                ' controls are not notified once per line.
                RaiseListChangedEvents = False
                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using sql = cm.Connection.CreateCommand
                        sql.CommandType = CommandType.StoredProcedure
                        sql.CommandText = "[ic].[getManufactureStock]"
                        ' The parent's work orders are sent as a table-valued parameter, letting
                        ' one call return stock lines for all of them.
                        sql.Parameters.AddTableParameter("@ManufactureOrders", parent.WorkOrders)
                        sql.Parameters.AddWithValue("@DefaultSourceLocationId", parent.DefaultSourceLocation)
                        sql.Parameters.AddWithValue("@DestinationLocationId", parent.DestinationLocation)
                        Using edr = New ExtendedSafeDataReader(sql.ExecuteReader)
                            ' Each row becomes one line; its Child_Fetch reads the columns of the
                            ' current row only.
                            While edr.Read()
                                Add(ManufactureStockOrderLine.GetObject(edr))
                            End While
                        End Using
                    End Using
                End Using
                ' Events are switched back on after loading so later additions and edits notify
                ' bound controls again.
                RaiseListChangedEvents = True
            End If
        End Sub

    End Class

End Namespace
