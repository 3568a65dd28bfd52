' Read-only manufacturing work order header, filled from one reader row, with its lines loaded
' lazily on first use. The Mark methods route to UpdateStatus, which reloads the order with
' RefreshSelf and acts only when the global MF.UseWorkOrders setting and the order's own
' UseWorkOrders flag are both true. A ManufactureIssue that is QualityAssuranceReady can be
' completed inside a transaction, which also creates a stock transfer for lines away from their
' order location. Otherwise the ManufactureOrder is toggled between Queued and ProcessReady and
' processed. The order reloads itself again at the end so its properties show the stored result.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Transaction

    ''' <remarks>Readonly at present </remarks>
    <Serializable()> _
    Public NotInheritable Class WorkOrderInfo
        Inherits Core.CalvefenReadOnlyBase(Of WorkOrderInfo)

#Region " Properties & Methods "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _manufactureOrderNumber As String
        Public ReadOnly Property ManufactureOrderNumber() As String
            Get
                Return _manufactureOrderNumber
            End Get
        End Property

        ''' <summary>
        ''' Assigned from an integer column in Child_Fetch and compared in UpdateStatus against the
        ''' status the caller requests.
        ''' </summary>
        Private _manufactureStatusId As Core.Enumerations.ManufactureWorkOrderStatus
        Public ReadOnly Property ManufactureStatusId() As Core.Enumerations.ManufactureWorkOrderStatus
            Get
                Return _manufactureStatusId
            End Get
        End Property

        ''' <summary>
        ''' Per-order switch read from "UseWorkOrder"; UpdateStatus does nothing unless this and the
        ''' manager-level setting are both true.
        ''' </summary>
        Private _useWorkOrders As Boolean
        Public ReadOnly Property UseWorkOrders() As Boolean
            Get
                Return _useWorkOrders
            End Get
        End Property

        Private _manufactureStatus As String
        Public ReadOnly Property ManufactureStatus() As String
            Get
                Return _manufactureStatus
            End Get
        End Property

        Private _transactionDate As Date
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return _transactionDate
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String
            Get
                Return _description
            End Get
        End Property

        Private _notes As String
        Public ReadOnly Property Notes() As String
            Get
                Return _notes
            End Get
        End Property

        Private _createdBy As String
        Public ReadOnly Property CreatedBy() As String
            Get
                Return _createdBy
            End Get
        End Property

        Private _createdOn As Date
        Public ReadOnly Property CreatedOn() As Date
            Get
                Return _createdOn
            End Get
        End Property

        Private _customerId As Integer
        Public ReadOnly Property CustomerId() As Integer
            Get
                Return _customerId
            End Get
        End Property

        Private _customerCode As String
        Public ReadOnly Property CustomerCode() As String
            Get
                Return _customerCode
            End Get
        End Property

        Private _customerName As String
        Public ReadOnly Property CustomerName() As String
            Get
                Return _customerName
            End Get
        End Property

        Private _analysisCode As String
        Public ReadOnly Property AnalysisCode() As String
            Get
                Return _analysisCode
            End Get
        End Property

        Private _analysisDescription As String
        Public ReadOnly Property AnalysisDescription() As String
            Get
                Return _analysisDescription
            End Get
        End Property

        Private _projectCode As String
        Public ReadOnly Property ProjectCode() As String
            Get
                Return _projectCode
            End Get
        End Property

        Private _projectDescription As String
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return _projectDescription
            End Get
        End Property

        Private _salesRepresentativeCode As String
        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return _salesRepresentativeCode
            End Get
        End Property

        Private _salesRepresentativeDescription As String
        Public ReadOnly Property SalesRepresentativeDescription() As String
            Get
                Return _salesRepresentativeDescription
            End Get
        End Property

        Private _salesOrderId As Integer
        Public ReadOnly Property SalesOrderId() As Integer
            Get
                Return _salesOrderId
            End Get
        End Property

        Private _salesOrderNumber As String
        Public ReadOnly Property SalesOrderNumber() As String
            Get
                Return _salesOrderNumber
            End Get
        End Property

        Private _reference As String
        Public ReadOnly Property Reference() As String
            Get
                Return _reference
            End Get
        End Property

        Private _deliveryDate As Date?
        Public ReadOnly Property DeliveryDate() As Date?
            Get
                Return _deliveryDate
            End Get
        End Property

        Private _manufactureOn As Date?
        Public ReadOnly Property ManufactureOn() As Date?
            Get
                Return _manufactureOn
            End Get
        End Property

        Private _manufactureBefore As Date?
        Public ReadOnly Property ManufactureBefore() As Date?
            Get
                Return _manufactureBefore
            End Get
        End Property

        Private _priorityCode As String
        Public ReadOnly Property PriorityCode() As String
            Get
                Return _priorityCode
            End Get
        End Property

        Private _priorityDescription As String
        Public ReadOnly Property PriorityDescription() As String
            Get
                Return _priorityDescription
            End Get
        End Property

        Private _prioritySortOrder As Integer
        Public ReadOnly Property PrioritySortOrder() As Integer
            Get
                Return _prioritySortOrder
            End Get
        End Property

        Private _transactionTypeId As Core.Enumerations.TransactionType
        Public ReadOnly Property TransactionTypeId() As Core.Enumerations.TransactionType
            Get
                Return _transactionTypeId
            End Get
        End Property

        ''' <summary>
        ''' Derived on each call from the enum member's name, so a value with no named member yields
        ''' its number as text before formatting.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return Extensions.StringExtensions.ToFriendlyName(TransactionTypeId.ToString)
            End Get
        End Property

        ''' <summary>
        ''' Nothing means not yet loaded; RefreshSelf replaces the list directly from its second
        ''' result set.
        ''' </summary>
        Private _lines As WorkOrderLineInfoList = Nothing
        Public ReadOnly Property Lines() As WorkOrderLineInfoList
            Get
                If _lines Is Nothing Then
                    ' First access runs a separate stored procedure call using the current Id,
                    ' customer, status and transaction type, and the result is cached.
                    _lines = WorkOrderLineInfoList.GetList(Me.Id, Me.CustomerId, Me.ManufactureStatusId, Me.TransactionTypeId)
                End If

                Return _lines
            End Get
        End Property


        Public Sub MarkAsQueued()

            UpdateStatus(Core.Enumerations.ManufactureWorkOrderStatus.Queued)

        End Sub

        Public Sub MarkAsProcessReady()

            UpdateStatus(Core.Enumerations.ManufactureWorkOrderStatus.ProcessReady)

        End Sub

        ''' <summary>
        ''' Only this transition can return a transfer; it is Nothing unless the completion path ran
        ''' and at least one line needed moving.
        ''' </summary>
        Public Function MarkAsComplete() As StockTransfer

            Return UpdateStatus(Core.Enumerations.ManufactureWorkOrderStatus.Complete)

        End Function

        ''' <summary>
        ''' Whatever the request, the order is reloaded before and after. The request is only
        ''' honoured for the current/requested status pairs below. Requests matching none of them,
        ''' such as Complete on a Queued order or Queued on an already Queued order, change nothing
        ''' and return Nothing.
        ''' </summary>
        Private Function UpdateStatus(ByVal Status As Core.Enumerations.ManufactureWorkOrderStatus) As StockTransfer

            Dim completedTransfer As StockTransfer = Nothing

            ' Reloading first makes the status checks below compare against the stored status, not
            ' the one captured when this object was built.
            Me.RefreshSelf()

            ' Invalidate is called on the manager before its MF.UseWorkOrders setting is read on
            ' the next line.
            Common.DefaultManager.GetManager.Invalidate()

            If Common.DefaultManager.GetManager.MF.UseWorkOrders AndAlso Me.UseWorkOrders Then


                ' Completion needs all three conditions. A ManufactureIssue at
                ' QualityAssuranceReady asked to Complete takes this path. Complete in any other
                ' state falls to the Else branch, where neither transition matches.
                If Status = Core.Enumerations.ManufactureWorkOrderStatus.Complete AndAlso Me.ManufactureStatusId = Core.Enumerations.ManufactureWorkOrderStatus.QualityAssuranceReady AndAlso Me.TransactionTypeId = Core.Enumerations.TransactionType.ManufactureIssue Then

                    ' Issue completion and transfer creation commit together. If either throws
                    ' before scope.Complete, disposing the scope rolls both back.
                    Using scope As System.Transactions.TransactionScope = ConnectionManager.GetTransactionScope
                        ' The connection manager stays open across both saves inside the scope.
                        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                            Dim issue As ManufactureIssue = ManufactureIssue.ReadObject(Me.Id)
                            issue.MarkAndSaveAsComplete()

                            ' Uses the lines loaded by RefreshSelf at the start of this call,
                            ' before the issue was completed.
                            completedTransfer = Me.CreateTransfer()
                        End Using
                        scope.Complete()
                    End Using

                Else

                    ' Loaded for every non-completion request, even when neither transition below
                    ' applies.
                    Dim Item As ManufactureOrder = ManufactureOrder.ReadObject(Me.Id)
                    'Auto handle the Status changes here.
                    If Status = Core.Enumerations.ManufactureWorkOrderStatus.ProcessReady AndAlso Me.ManufactureStatusId = Core.Enumerations.ManufactureWorkOrderStatus.Queued Then
                        'To process Order simulate screen status change to process before transaction process as in transaction processing object requires 
                        'Process set.
                        Item.MarkAsProcessReady()
                        ' Process returns a new instance, so the reference is replaced. It is not
                        ' reassigned to anything on this object, which picks up the change through
                        ' the final RefreshSelf.
                        Item = Item.Process()

                    ElseIf Status = Core.Enumerations.ManufactureWorkOrderStatus.Queued AndAlso Me.ManufactureStatusId = Core.Enumerations.ManufactureWorkOrderStatus.ProcessReady Then

                        ' Reverse transition, only from ProcessReady back to Queued.
                        Item.MarkAsQueued()
                        Item = Item.Process()

                    End If


                End If


            End If

            ' The second reload shows the saved status and raises a full property refresh for
            ' bound views.
            Me.RefreshSelf()
            Return completedTransfer
        End Function


        ''' <summary>
        ''' Builds one transfer for the whole work order, with a line for each work order line whose
        ''' ToLocationId differs from its OrderLocationId. When no line differs, it returns Nothing.
        ''' </summary>
        Private Function CreateTransfer() As StockTransfer

            Dim transfer As StockTransfer = Nothing

            If Lines.Any(Function(obj As WorkOrderLineInfo) (obj.ToLocationId <> obj.OrderLocationId)) Then

                transfer = StockTransfer.NewObject(Nothing, True, False)
                ' If the number cannot be written, the transfer keeps whatever number it was given
                ' on creation.
                If transfer.CanWriteProperty("TransactionNumber") Then transfer.TransactionNumber = Me.ManufactureOrderNumber

                transfer.Description = String.Format("Transfer for Work Order {0} ", Me.ManufactureOrderNumber)

                ' Repeats the Any test per line, so only differing lines get a transfer line; the
                ' others are skipped.
                For Each itm As WorkOrderLineInfo In Lines

                    If (itm.ToLocationId <> itm.OrderLocationId) Then

                        Dim line = transfer.Lines.AddNew(Core.Enumerations.TransferType.LocationToLocation, False)

                        line.Product = itm.ProductId
                        line.Source = itm.ToLocationId
                        ' An OrderLocationId of 0 falls back to FromLocationId. For example,
                        ' ToLocationId 5, OrderLocationId 0 and FromLocationId 3 give a transfer
                        ' from 5 to 3; such a line always qualifies when ToLocationId is non-zero.
                        line.Destination = If(itm.OrderLocationId = 0, itm.FromLocationId, itm.OrderLocationId)

                        ' First throws InvalidOperationException when the product has no unit of
                        ' measure marked Base.
                        line.UnitOfMeasure = line.ProductDetails.ProductUnitOfMeasures.First(Function(obj) obj.Base).Id
                        ' The full line quantity is moved in base units of measure.
                        line.Quantity = itm.Quantity

                    End If

                Next

                ' A processable transfer is processed, otherwise it is only saved. Both calls
                ' return a new instance, which is what gets returned.
                If transfer.IsProcessable Then

                    transfer = transfer.Process

                Else

                    transfer = transfer.Save()

                End If

            Else

                transfer = Nothing

            End If

            Return transfer
        End Function


        ''' <summary>
        ''' Reloads the header and lines of this work order from the database.
        ''' </summary>
        Private Sub RefreshSelf()

            ' One stored procedure returns two result sets, the header row and then its lines.
            ' This lets header and lines be reloaded on one reader.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getWorkOrderLinesForManufacturing]"
                    cmd.Parameters.AddWithValue("@ManufactureTransactionId", Me.Id)
                    cmd.Parameters.AddWithValue("@TransactionTypeId", Me.TransactionTypeId)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' When no header row comes back, neither the header fields nor the cached
                        ' lines are changed.
                        If edr.Read Then
                            'Header
                            Me.Child_Fetch(edr)

                            'Details
                            edr.NextResult()
                            ' The reader was moved to the second result set just above, which the
                            ' reader-based GetList requires. The lines are built with the freshly
                            ' read customer and status.
                            _lines = WorkOrderLineInfoList.GetList(edr, Me.CustomerId, Me.ManufactureStatusId, Me.TransactionTypeId)

                        End If

                    End Using

                End Using

            End Using

            ' An empty property name signals that every property may have changed.
            Me.OnPropertyChanged("") 'Full refresh on object, without this UI wont be updated
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory Method for SingleResultObject  
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As WorkOrderInfo

            ' Fills from the row the reader is already on; WorkOrderInfoList calls it once per
            ' Read.
            Return DataPortal.FetchChild(Of WorkOrderInfo)(dr)

        End Function

        Private Sub New()
            '' Require use of Factory methods
        End Sub

        '-Csla-Created-Fetch-Method-----------------------------------------------
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                ' Column names here must match both header sources, the header list procedure and
                ' the first result set of the lines procedure, because both feed this method.
                _Id = .GetInteger("ManufactureOrderId")
                _manufactureOrderNumber = .GetString("ManufactureOrderNumber")
                _useWorkOrders = .GetBoolean("UseWorkOrder")

                ' The integer column is converted implicitly to the status enum, so an unknown
                ' number is stored as is.
                _manufactureStatusId = .GetInteger("ManufactureWorkOrderStatusId")
                _manufactureStatus = .GetString("ManufactureWorkOrderStatus")

                _transactionDate = .GetDateTime("TransactionDate")
                _description = .GetString("Description")
                _notes = .GetString("Notes")

                _createdBy = .GetString("CreatedBy")
                _createdOn = .GetDateTime("CreatedOn")

                _customerId = .GetInteger("OrderCustomerId")
                _customerCode = .GetString("OrderCustomerCode")
                _customerName = .GetString("OrderCustomerName")

                _analysisCode = .GetString("AnalysisCodeCode")
                _analysisDescription = .GetString("AnalysisCodeDescription")

                _projectCode = .GetString("ProjectCode")
                _projectDescription = .GetString("ProjectDescription")

                _salesRepresentativeCode = .GetString("SalesRepresentativeCode")
                _salesRepresentativeDescription = .GetString("SalesRepresentativeName")

                _salesOrderId = .GetInteger("SalesOrderId")
                _salesOrderNumber = .GetString("SalesOrderNumber")
                _reference = .GetString("Reference")

                ' These three dates are nullable; the other dates are read as plain Date values.
                _deliveryDate = .GetNullableDateTime("DeliveryDate")
                _manufactureOn = .GetNullableDateTime("ManufactureOn")
                _manufactureBefore = .GetNullableDateTime("ManufactureBefore")

                _priorityCode = .GetString("PriorityCode")
                _priorityDescription = .GetString("PriorityDescription")
                _prioritySortOrder = .GetInteger("PrioritySortOrder")

                ' TransactionTypeId is read as an enum and passed to the lines procedure by
                ' RefreshSelf and by the Lines property.
                _transactionTypeId = .GetEnum(Of Core.Enumerations.TransactionType)("TransactionTypeId")

            End With

        End Sub


#End Region

    End Class

End Namespace
