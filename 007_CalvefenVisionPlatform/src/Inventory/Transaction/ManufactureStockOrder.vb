' Builds a one-shot manufacturing stock order for the work orders waiting to be manufactured, then
' turns its selected lines into a stock transfer and per-supplier purchase orders.
' DataPortal_Fetch sets the object up as new: it loads defaults and the work order ids, builds
' StockList through ManufactureStockOrderLineList.GetList(Me), and runs every rule once. Edits to
' the lines raise a change on StockList, and that reruns the number, reference and rights rules
' that depend on it. IsSavable allows a save only while the object is new and at least one line is
' included. DataPortal_Insert then creates the transfer before the purchase orders inside one
' transaction scope. Update and delete always throw.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Linq
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Common


Namespace Inventory.Transaction
    <Serializable()> _
    Public NotInheritable Class ManufactureStockOrder
        Inherits Core.CalvefenGeneralBusinessBase(Of ManufactureStockOrder)

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Id is read-only here and is only loaded in DataPortal_Fetch from GetNextId, so callers
        ''' never assign it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fetch starts this at 0. CanCreateStockList blocks GenerateStockList while its
        ''' ValidLocation or Required rule is broken.
        ''' </summary>
        Private Shared ReadOnly _DefaultSourceLocationProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DefaultSourceLocation)
        <Validation.Required()> _
        Public Property DefaultSourceLocation() As Integer
            Get
                Return GetProperty(_DefaultSourceLocationProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DefaultSourceLocationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Fetch defaults this to the MF defaults' ManufactureLocation, so usually only the source
        ''' location has to be picked before the list can be generated.
        ''' </summary>
        Private Shared ReadOnly _DestinationLocationProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DestinationLocation)
        <Validation.Required()> _
        Public Property DestinationLocation() As Integer
            Get
                Return GetProperty(_DestinationLocationProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DestinationLocationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When True, purchase orders are always saved; when False, each order that reports
        ''' IsProcessable is processed instead (see CreatePurchaseOrders).
        ''' </summary>
        Private Shared ReadOnly _SavePurchaseOrdersProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SavePurchaseOrders)
        Public Property SavePurchaseOrders() As Boolean
            Get
                Return GetProperty(_SavePurchaseOrdersProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SavePurchaseOrdersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Same switch as SavePurchaseOrders, applied to the single stock transfer built in
        ''' CreateTransfer.
        ''' </summary>
        Private Shared ReadOnly _SaveTransfersProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SaveTransfers)
        Public Property SaveTransfers() As Boolean
            Get
                Return GetProperty(_SaveTransfersProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SaveTransfersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Filled once in DataPortal_Fetch from the getWorkOrderHeadersForManufacturing procedure,
        ''' before GetList(Me) is called, so the list is in place when the line list is built from
        ''' this object.
        ''' </summary>
        Private Shared ReadOnly _WorkOrdersProperty As Csla.PropertyInfo(Of List(Of Integer)) = RegisterProperty(Of List(Of Integer))(Function(c) c.WorkOrders)
        Public ReadOnly Property WorkOrders() As List(Of Integer)
            Get
                Return GetProperty(_WorkOrdersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read-only to callers; it is replaced only through LoadProperty in Fetch and
        ''' GenerateStockList, so no setter rules fire on replacement.
        ''' </summary>
        Private Shared ReadOnly _StockListProperty As Csla.PropertyInfo(Of ManufactureStockOrderLineList) = RegisterProperty(Of ManufactureStockOrderLineList)(Function(c) c.StockList)
        Public ReadOnly Property StockList() As ManufactureStockOrderLineList
            Get
                Return GetProperty(_StockListProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        <Validation.Required()> _
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransferNumberProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransferNumber)
        <Validation.StringLength(25)> _
        Public Property TransferNumber() As String
            Get
                Return GetProperty(_TransferNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TransferNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Used as the first purchase order's number; later orders in the same insert get
        ''' successive increments of it.
        ''' </summary>
        Private Shared ReadOnly _OrderNumberProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OrderNumber)
        <Validation.StringLength(25)> _
        Public Property OrderNumber() As String
            Get
                Return GetProperty(_OrderNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_OrderNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Copied unchanged onto every purchase order created. It is required only when an ordered
        ''' line's supplier demands a reference.
        ''' </summary>
        Private Shared ReadOnly _OrderReferenceProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OrderReference)
        <Validation.StringLength(25)> _
        Public Property OrderReference() As String
            Get
                Return GetProperty(_OrderReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_OrderReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Copied to each purchase order and line only where their CanWriteProperty allows it; zero
        ''' means no project.
        ''' </summary>
        Private Shared ReadOnly _ProjectIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProjectId)
        Public Property ProjectId() As Integer
            Get
                Return GetProperty(_ProjectIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AnalysisCodeIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCodeId)
        Public Property AnalysisCodeId() As Integer
            Get
                Return GetProperty(_AnalysisCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the whole line list, discarding any edits to earlier lines. It does nothing
        ''' unless both locations are valid and the object is still new.
        ''' </summary>
        Public Sub GenerateStockList()

            If CanCreateStockList = True Then
                LoadProperty(_StockListProperty, ManufactureStockOrderLineList.GetList(Me))
                ' LoadProperty raises no change notification, so this call is what reruns the
                ' rules that depend on StockList and refreshes bindings.
                PropertyHasChanged(_StockListProperty.Name)
            End If
        End Sub

#End Region

#Region "Child events"
        ''' <summary>
        ''' Relays changes inside lines up to the StockList property. The five rules registered as
        ''' dependent on StockList then re-check when a line's Include or quantities change.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is ManufactureStockOrderLineList OrElse TypeOf e.ChildObject Is ManufactureStockOrderLine Then
                PropertyHasChanged(_StockListProperty.Name)
            End If
        End Sub
#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Because DataPortal_Update throws, saving is limited to new objects. StockList must be
        ''' loaded, and at least one line must have Include set even when the base object is
        ''' otherwise savable.
        ''' </summary>
        Public Overrides ReadOnly Property IsSavable() As Boolean
            Get
                'Enable the save button only if a line is valid and included.
                If MyBase.IsSavable AndAlso IsNew AndAlso StockList IsNot Nothing Then
                    Return StockList.Any(Function(obj) obj.Include)
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Broken rules are matched by property name string. For example, an invalid
        ''' DefaultSourceLocation returns False even for a new object, and so does a valid pair on
        ''' an object that is no longer new.
        ''' </summary>
        Public ReadOnly Property CanCreateStockList() As Boolean
            Get
                Return Not BrokenRulesCollection.Any(Function(obj) obj.Property = "DefaultSourceLocation" OrElse obj.Property = "DestinationLocation") AndAlso IsNew
            End Get
        End Property
        ''' <summary>
        ''' The two numbers are read-only while their transaction type auto-numbers. The project and
        ''' analysis code are read-only when the CR defaults' level is None. Every other property
        ''' defers to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_TransferNumberProperty.Name) Then
                If TransactionAutoNumber.UseAutoGenerator(GetType(StockTransfer)) Then
                    Return False
                Else
                    Return MyBase.CanWriteProperty(propertyName)
                End If
            ElseIf propertyName.Equals(_OrderNumberProperty.Name) Then
                If TransactionAutoNumber.UseAutoGenerator(GetType(Calvefen.Vision.Platform.Creditors.Transaction.PurchaseOrder)) Then
                    Return False
                Else
                    Return MyBase.CanWriteProperty(propertyName)
                End If
            ElseIf propertyName.Equals(_AnalysisCodeIdProperty.Name) Then
                If DefaultManager.GetManager().CR.AnalysisCodeLevel = TransactionLevelMethod.None Then
                    Return False
                Else
                    Return MyBase.CanWriteProperty(propertyName)
                End If
            ElseIf propertyName.Equals(_ProjectIdProperty.Name) Then
                If DefaultManager.GetManager().CR.ProjectLevel = TransactionLevelMethod.None Then
                    Return False
                Else
                    Return MyBase.CanWriteProperty(propertyName)
                End If
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The transfer and order numbers are checked for duplicates against existing transfer
            ' and purchase order numbers, keyed to the StockTransfer and PurchaseOrder types.
            ValidationRules.AddRule(Of ManufactureStockOrder, Validation.CommonRules.NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed, New Validation.CommonRules.NoDuplicatesAllowedArgs(_TransferNumberProperty, "[ic].[Transfer]", "TransferNumber", "TransferId", GetType(StockTransfer)))
            ValidationRules.AddRule(Of ManufactureStockOrder, Validation.CommonRules.NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed, New Validation.CommonRules.NoDuplicatesAllowedArgs(_OrderNumberProperty, "[cr].[PurchaseOrder]", "PurchaseOrderNumber", "PurchaseOrderId", GetType(Calvefen.Vision.Platform.Creditors.Transaction.PurchaseOrder)))

            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)

            ' These five rules inspect StockList, so they are registered as its dependents below
            ' and re-run whenever StockList reports a change.
            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf OrderReferenceValidated, _OrderReferenceProperty)
            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf OrderNumberValidated, _OrderNumberProperty)
            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf TransferNumberValidated, _TransferNumberProperty)
            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf SaveTransferValidated, _SaveTransfersProperty)
            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf SavePurchaseOrdersValidated, _SavePurchaseOrdersProperty)

            ' The primary property comes first: a change to StockList triggers the rules of the
            ' property named second.
            ValidationRules.AddDependentProperty(_StockListProperty, _OrderReferenceProperty)
            ValidationRules.AddDependentProperty(_StockListProperty, _OrderNumberProperty)
            ValidationRules.AddDependentProperty(_StockListProperty, _TransferNumberProperty)
            ValidationRules.AddDependentProperty(_StockListProperty, _SaveTransfersProperty)
            ValidationRules.AddDependentProperty(_StockListProperty, _SavePurchaseOrdersProperty)

            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf Validation.CommonRules.ValidLocation, _DefaultSourceLocationProperty)
            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf Validation.CommonRules.ValidLocation, _DestinationLocationProperty)

            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf IsProjectRequired, _ProjectIdProperty)
            ValidationRules.AddRule(Of ManufactureStockOrder)(AddressOf IsAnalysisCodeRequired, _AnalysisCodeIdProperty)
        End Sub

        ''' <summary>
        ''' Applies only when ProjectLevel is not None. Example: ForceProject False and ProjectId 0
        ''' passes; ForceProject True and ProjectId 0 fails with a message; any non-zero id is
        ''' passed on to ValidProject.
        ''' </summary>
        Private Shared Function IsProjectRequired(ByVal target As ManufactureStockOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim defaults As Creditors.DefaultInfo = DefaultManager.GetManager().CR
            If e.PropertyName.Equals("ProjectId") AndAlso defaults.ProjectLevel <> TransactionLevelMethod.None Then
                If Not defaults.ForceProject AndAlso target.ProjectId = 0 Then
                    Return True
                ElseIf target.ProjectId = 0 Then
                    e.Description = "A project is required"
                    Return False
                Else
                    Return Validation.CommonRules.ValidProject(target, e)
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Mirrors IsProjectRequired using AnalysisCodeLevel and ForceAnalysisCode; a non-zero id
        ''' is checked by ValidSupplierAnalysisCode.
        ''' </summary>
        Private Shared Function IsAnalysisCodeRequired(ByVal target As ManufactureStockOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim defaults As Creditors.DefaultInfo = DefaultManager.GetManager().CR
            If e.PropertyName.Equals("AnalysisCodeId") AndAlso defaults.AnalysisCodeLevel <> TransactionLevelMethod.None Then
                If Not defaults.ForceAnalysisCode AndAlso target.AnalysisCodeId = 0 Then
                    Return True
                ElseIf target.AnalysisCodeId = 0 Then
                    e.Description = "An analysis code is required"
                    Return False
                Else
                    Return Validation.CommonRules.ValidSupplierAnalysisCode(target, e)
                End If
            End If
            Return True
        End Function


        ''' <summary>
        ''' An empty list or a filled-in number passes at once. Otherwise the rule fails only if
        ''' some included line has QuantityToTransfer above zero, since only then is a transfer
        ''' created.
        ''' </summary>
        Private Shared Function TransferNumberValidated(ByVal target As ManufactureStockOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.StockList.Count = 0 OrElse Not String.IsNullOrEmpty(target.TransferNumber) Then
                Return True
            End If

            If target.StockList.Any(Function(obj) obj.Include AndAlso obj.QuantityToTransfer > 0) Then
                e.Description = "Transfer number required"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' The same pattern as the transfer rule, driven by QuantityToOrder, which decides whether
        ''' CreatePurchaseOrders makes any order.
        ''' </summary>
        Private Shared Function OrderNumberValidated(ByVal target As ManufactureStockOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.StockList.Count = 0 OrElse Not String.IsNullOrEmpty(target.OrderNumber) Then
                Return True
            End If

            If target.StockList.Any(Function(obj) obj.Include AndAlso obj.QuantityToOrder > 0) Then
                e.Description = "Purchase order number required"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' The reference is shared by all orders, so a single included, ordered line whose supplier
        ''' has ReferenceRequired set is enough to require it.
        ''' </summary>
        Private Shared Function OrderReferenceValidated(ByVal target As ManufactureStockOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.StockList.Count = 0 OrElse Not String.IsNullOrEmpty(target.OrderReference) Then
                Return True
            End If

            If target.StockList.Any(Function(obj) obj.Include AndAlso obj.QuantityToOrder > 0 AndAlso obj.SupplierDetails.ReferenceRequired = True) Then
                e.Description = "Purchase order reference required"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Checked only when a transfer will be created. Example: with SaveTransfers True, the user
        ''' needs CanAdd. With SaveTransfers False, the rule fails only if both CanAdd and CanAccess
        ''' are False.
        ''' </summary>
        Private Shared Function SaveTransferValidated(ByVal target As ManufactureStockOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.StockList.Any(Function(obj) obj.Include AndAlso obj.QuantityToTransfer > 0) Then
                If target.SaveTransfers = True AndAlso Core.Transaction.CalvefenTransactionBase(Of StockTransfer, StockTransferLineList, StockTransferLine).CanAdd() = False Then
                    e.Description = "Users does not have rights to create stock transfers"
                    Return False
                End If
                If target.SaveTransfers = False AndAlso Core.Transaction.CalvefenTransactionBase(Of StockTransfer, StockTransferLineList, StockTransferLine).CanAdd() = False AndAlso Core.Transaction.CalvefenTransactionBase(Of StockTransfer, StockTransferLineList, StockTransferLine).CanAccess() = False Then
                    e.Description = "Users does not have rights to process stock transfers"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' The same two rights checks as SaveTransferValidated, using the PurchaseOrder transaction
        ''' type and the SavePurchaseOrders flag.
        ''' </summary>
        Private Shared Function SavePurchaseOrdersValidated(ByVal target As ManufactureStockOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.StockList.Any(Function(obj) obj.Include AndAlso obj.QuantityToOrder > 0) Then
                If target.SavePurchaseOrders = True AndAlso Core.Transaction.CalvefenTransactionBase(Of Creditors.Transaction.PurchaseOrder, Creditors.Transaction.PurchaseOrderLineList, Creditors.Transaction.PurchaseOrderLine).CanAdd() = False Then
                    e.Description = "Users does not have rights to save create purchase orders"
                    Return False
                End If
                If target.SavePurchaseOrders = False AndAlso Core.Transaction.CalvefenTransactionBase(Of Creditors.Transaction.PurchaseOrder, Creditors.Transaction.PurchaseOrderLineList, Creditors.Transaction.PurchaseOrderLine).CanAdd() = False AndAlso Core.Transaction.CalvefenTransactionBase(Of Creditors.Transaction.PurchaseOrder, Creditors.Transaction.PurchaseOrderLineList, Creditors.Transaction.PurchaseOrderLine).CanAccess() = False Then
                    e.Description = "Users does not have rights to process purchase orders"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing for any id; instances are obtained through CreateObject.
        ''' </summary>
        Private Shared Function GetObject(ByVal Id As Integer) As ManufactureStockOrder
            Return Nothing
        End Function
        Private Shared Sub DeleteObject(ByVal Id As Integer)

        End Sub
        ''' <summary>
        ''' Requests id 1 from the base GetObject; DataPortal_Fetch ignores the criteria value and
        ''' builds a fresh new object.
        ''' </summary>
        Public Shared Function CreateObject() As ManufactureStockOrder
            Return Core.CalvefenGeneralBusinessBase(Of ManufactureStockOrder).GetObject(1)
        End Function

        ''' <summary>
        ''' Turns off the IEditableObject edit cycle, so data binding does not snapshot and roll
        ''' back this object's edits.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Marks the object new before loading, so IsNew holds for CanCreateStockList and
        ''' IsSavable, and a later save goes to DataPortal_Insert.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of ManufactureStockOrder, Integer))
            MarkNew()

            ' The company connection manager is held open for the whole load, so the work order
            ' query and GetList can share one connection.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                LoadProperty(_IdProperty, GetNextId())

                LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

                If TransactionAutoNumber.UseAutoGenerator(GetType(StockTransfer)) Then LoadProperty(_TransferNumberProperty, TransactionAutoNumber.GetDefaultText)
                If TransactionAutoNumber.UseAutoGenerator(GetType(Calvefen.Vision.Platform.Creditors.Transaction.PurchaseOrder)) Then LoadProperty(_OrderNumberProperty, TransactionAutoNumber.GetDefaultText)

                LoadProperty(_DefaultSourceLocationProperty, 0)
                LoadProperty(_DestinationLocationProperty, DefaultManager.GetManager.MF.ManufactureLocation)

                ' Defaults to saving rather than processing only when the user can add orders but
                ' CanAccess is False. For example, CanAdd True with CanAccess True gives False, so
                ' processable orders get processed.
                LoadProperty(_SavePurchaseOrdersProperty, Core.Transaction.CalvefenTransactionBase(Of Creditors.Transaction.PurchaseOrder, Creditors.Transaction.PurchaseOrderLineList, Creditors.Transaction.PurchaseOrderLine).CanAdd() AndAlso Core.Transaction.CalvefenTransactionBase(Of Creditors.Transaction.PurchaseOrder, Creditors.Transaction.PurchaseOrderLineList, Creditors.Transaction.PurchaseOrderLine).CanAccess() = False)
                LoadProperty(_SaveTransfersProperty, Core.Transaction.CalvefenTransactionBase(Of StockTransfer, StockTransferLineList, StockTransferLine).CanAdd() AndAlso Core.Transaction.CalvefenTransactionBase(Of StockTransfer, StockTransferLineList, StockTransferLine).CanAccess() = False)

                ' A new list is loaded on each fetch, and the reader then appends one
                ' ManufactureOrderId per returned row.
                LoadProperty(_WorkOrdersProperty, New List(Of Integer))
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandText = "[ic].[getWorkOrderHeadersForManufacturing]"
                    cmd.CommandType = CommandType.StoredProcedure
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            WorkOrders.Add(dr.GetInteger("ManufactureOrderId"))
                        End While
                    End Using
                End Using

                LoadProperty(_StockListProperty, ManufactureStockOrderLineList.GetList(Me))
            End Using

            ' Run last, after every default and the stock list are loaded, because LoadProperty
            ' fires no rules. This fills the broken rules that CanCreateStockList and IsSavable
            ' read.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' The transaction scope makes the transfer and all purchase orders commit or roll back
        ''' together, including their process calls.
        ''' </summary>
        <Csla.Transactional(Csla.TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            ' Opening the manager here keeps one reference-counted connection alive across both
            ' create calls.
            Using CompanyManager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                'Create the stock tranfer
                CreateTransfer()
                CreatePurchaseOrders()
            End Using
        End Sub

        ''' <summary>
        ''' Builds at most one transfer, with one location-to-location line per included line that
        ''' has a quantity to transfer, each in the product's base unit.
        ''' </summary>
        Private Sub CreateTransfer()
            'Create the stock tranfer
            If StockList.Any(Function(obj) obj.Include AndAlso obj.QuantityToTransfer > 0) Then
                Dim newTransfer As StockTransfer = Core.Transaction.CalvefenTransactionBase(Of StockTransfer, StockTransferLineList, StockTransferLine).NewObject(Nothing, True, False)
                newTransfer.TransactionDate = TransactionDate
                ' The number is copied only when the new transfer allows writing it; under
                ' auto-numbering the transfer assigns its own.
                If newTransfer.CanWriteProperty("TransactionNumber") Then newTransfer.TransactionNumber = TransferNumber
                newTransfer.Description = "Transfer for Work Orders Completion"
                For Each line As ManufactureStockOrderLine In StockList
                    If line.Include AndAlso line.QuantityToTransfer > 0 Then
                        With newTransfer.Lines.AddNew(TransferType.LocationToLocation, False)
                            .Product = line.ProductId
                            .Source = line.SourceLocationId
                            .Destination = line.DestinationLocationId
                            ' First throws if the product has no unit of measure flagged Base.
                            .UnitOfMeasure = .ProductDetails.ProductUnitOfMeasures.First(Function(obj) obj.Base).Id
                            .Quantity = line.QuantityToTransfer
                        End With
                    End If
                Next

                ' The transfer is processed only if it reports itself processable and
                ' SaveTransfers is False. Otherwise it is saved, which also covers a transfer that
                ' cannot be processed.
                If newTransfer.IsProcessable = True AndAlso SaveTransfers = False Then
                    newTransfer = CType(CType(newTransfer, Core.Transaction.ITransaction).Process(), StockTransfer)
                Else
                    newTransfer = newTransfer.Save()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Groups included lines with a quantity to order by supplier, one purchase order per
        ''' supplier. All orders are built first, then each is processed or saved.
        ''' </summary>
        Private Sub CreatePurchaseOrders()
            'Create the purchase order
            Dim purchaseOrderList As New List(Of Creditors.Transaction.PurchaseOrder)
            Dim TempSupplierId As Integer = 0
            Dim TempPurchaseOrder As Creditors.Transaction.PurchaseOrder = Nothing
            ' This running copy lets each new order take the next number without changing
            ' OrderNumber itself.
            Dim TempOrderNumber As String = OrderNumber

            ' Sorting by SupplierId puts each supplier's lines next to each other, so a change of
            ' SupplierId from the previous line is enough to start a new order.
            For Each line As ManufactureStockOrderLine In (From obj In StockList Where obj.Include AndAlso obj.QuantityToOrder > 0 Order By obj.SupplierId)

                If TempSupplierId <> line.SupplierId Then
                    TempSupplierId = line.SupplierId
                    TempPurchaseOrder = Core.Transaction.CalvefenTransactionBase(Of Creditors.Transaction.PurchaseOrder, Creditors.Transaction.PurchaseOrderLineList, Creditors.Transaction.PurchaseOrderLine).NewObject(Nothing, True, False)
                    TempPurchaseOrder.Supplier = line.SupplierId
                    TempPurchaseOrder.TransactionDate = TransactionDate
                    TempPurchaseOrder.Reference = OrderReference
                    ' The number is consumed and advanced only when the order accepts it. With
                    ' three suppliers, the first gets OrderNumber, the second that value
                    ' incremented once, and the third incremented twice.
                    If TempPurchaseOrder.CanWriteProperty("TransactionNumber") Then
                        TempPurchaseOrder.TransactionNumber = TempOrderNumber
                        TempOrderNumber = CommonCommands.IncrementReferenceNumber(TempOrderNumber)
                    End If
                    If TempPurchaseOrder.CanWriteProperty("Project") Then TempPurchaseOrder.Project = ProjectId
                    If TempPurchaseOrder.CanWriteProperty("AnalysisCode") Then TempPurchaseOrder.AnalysisCode = AnalysisCodeId
                    purchaseOrderList.Add(TempPurchaseOrder)
                End If
                ' Every ordered line becomes an inventory-type purchase line on the current
                ' supplier's order.
                With CType(TempPurchaseOrder.Lines.AddNew(PurchaseLineType.IC, True), Creditors.Transaction.ICPurchaseOrderLine)
                    .Account = line.ProductId
                    .Location = line.DestinationLocationId
                    ' A factor of 1 keeps the quantity unchanged. Otherwise the quantity is
                    ' converted into whole order units, rounded up. Example: QuantityToOrder 10
                    ' with factor 4 gives Ceiling(2.5) = 3.
                    .QuantityOrder = If(.UnitOfMeasureFactor = 1, line.QuantityToOrder, System.Math.Ceiling(line.QuantityToOrder / .UnitOfMeasureFactor))
                    ' Writability is taken from the stock order line's CanWriteProperty, not from
                    ' the new purchase line.
                    If line.CanWriteProperty("Project") Then .Project = ProjectId
                    If line.CanWriteProperty("AnalysisCode") Then .AnalysisCode = AnalysisCodeId

                End With
            Next

            ' Each order is handled on its own, processed when processable and SavePurchaseOrders
            ' is False, and saved otherwise. The enclosing transaction scope still ties them
            ' together.
            For Each purchaseorder As Creditors.Transaction.PurchaseOrder In purchaseOrderList
                If purchaseorder.IsProcessable AndAlso SavePurchaseOrders = False Then
                    CType(purchaseorder, Core.Transaction.ITransaction).Process()
                Else
                    purchaseorder.Save()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Objects are only ever inserted as new; any update path throws.
        ''' </summary>
        <Csla.Transactional(Csla.TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            Throw New NotImplementedException("Cannot update this object")
        End Sub

        ''' <summary>
        ''' Deletion is likewise refused with an exception.
        ''' </summary>
        <Csla.Transactional(Csla.TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As Csla.SingleCriteria(Of StockTransfer, Integer))
            Throw New NotImplementedException("Cannot delete this object")
        End Sub
#End Region

    End Class


End Namespace
