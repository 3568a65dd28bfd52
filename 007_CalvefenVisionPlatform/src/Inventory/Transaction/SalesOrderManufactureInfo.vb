' Holds a read-only sales order header for manufacturing, filled from one data reader row, with
' its lines loaded lazily. It can create a manufacture work order, either queued or process-ready,
' from the order's assembly lines that still need manufacturing. Before building the order it
' reloads itself from the database, then reloads again so the new work order number and status
' appear. RefreshSelf and Child_Fetch share the column mapping, so a column change affects both
' paths.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Inventory.Transaction
    <Serializable()> _
    Public NotInheritable Class SalesOrderManufactureInfo
        Inherits CalvefenReadOnlyBase(Of SalesOrderManufactureInfo)

        Private _Id As Integer
        Private _salesOrderNumber As String
        Private _reference As String
        Private _transactionDate As Date
        Private _deliveryDate As Date
        Private _total As Decimal
        Private _notes As String
        Private _createdBy As String
        Private _createdOn As Date

        Private _customerId As Integer
        Private _customerCode As String
        Private _customerName As String

        Private _analysisCode As String
        Private _analysisDescription As String

        Private _projectCode As String
        Private _projectDescription As String

        Private _salesRepresentativeCode As String
        Private _salesRepresentativeDescription As String

        Private _manufactureOrderId As Integer
        Private _manufactureOrderNumber As String

        ''' <summary>
        ''' Nothing when the status column is null.
        ''' </summary>
        Private _manufactureStatusId As Nullable(Of ManufactureWorkOrderStatus) = Nothing
        Private _manufactureStatus As String
        Private _manufactureOn As Nullable(Of Date)
        Private _manufactureBefore As Nullable(Of Date)
        Private _manufactureCompletedOn As Nullable(Of Date)

        Private _priorityCode As String
        Private _priorityDescription As String
        Private _prioritySortOrder As Integer

        ''' <summary>
        ''' Stays Nothing until Lines is first read or RefreshSelf replaces it.
        ''' </summary>
        Private _lines As SalesOrderManufactureLineInfoList = Nothing


        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property SalesOrderNumber() As String
            Get
                Return _salesOrderNumber
            End Get
        End Property

        Public ReadOnly Property Reference() As String
            Get
                Return _reference
            End Get
        End Property

        Public ReadOnly Property TransactionDate() As Date
            Get
                Return _transactionDate
            End Get
        End Property

        Public ReadOnly Property DeliveryDate() As Date
            Get
                Return _deliveryDate
            End Get
        End Property

        Public ReadOnly Property Total() As Decimal
            Get
                Return _total
            End Get
        End Property

        Public ReadOnly Property Notes() As String
            Get
                Return _notes
            End Get
        End Property

        Public ReadOnly Property CreatedBy() As String
            Get
                Return _createdBy
            End Get
        End Property

        Public ReadOnly Property CreatedOn() As Date
            Get
                Return _createdOn
            End Get
        End Property


        Public ReadOnly Property CustomerId() As Integer
            Get
                Return _customerId
            End Get
        End Property

        Public ReadOnly Property CustomerCode() As String
            Get
                Return _customerCode
            End Get
        End Property

        Public ReadOnly Property CustomerName() As String
            Get
                Return _customerName
            End Get
        End Property

        Public ReadOnly Property AnalysisCode() As String
            Get
                Return _analysisCode
            End Get
        End Property

        Public ReadOnly Property AnalysisDescription() As String
            Get
                Return _analysisDescription
            End Get
        End Property

        Public ReadOnly Property ProjectCode() As String
            Get
                Return _projectCode
            End Get
        End Property

        Public ReadOnly Property ProjectDescription() As String
            Get
                Return _projectDescription
            End Get
        End Property

        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return _salesRepresentativeCode
            End Get
        End Property

        Public ReadOnly Property SalesRepresentativeDescription() As String
            Get
                Return _salesRepresentativeDescription
            End Get
        End Property

        Public ReadOnly Property ManufactureOrderId() As Integer
            Get
                Return _manufactureOrderId
            End Get
        End Property

        Public ReadOnly Property ManufactureOrderNumber() As String
            Get
                Return _manufactureOrderNumber
            End Get
        End Property

        Public ReadOnly Property ManufactureStatusId() As Nullable(Of Core.Enumerations.ManufactureWorkOrderStatus)
            Get
                Return _manufactureStatusId
            End Get
        End Property

        Public ReadOnly Property ManufactureStatus() As String
            Get
                Return _manufactureStatus
            End Get
        End Property

        Public ReadOnly Property ManufactureOn() As Nullable(Of Date)
            Get
                Return _manufactureOn
            End Get
        End Property

        Public ReadOnly Property ManufactureBefore() As Nullable(Of Date)
            Get
                Return _manufactureBefore
            End Get
        End Property

        Public ReadOnly Property ManufactureCompletedOn() As Nullable(Of Date)
            Get
                Return _manufactureCompletedOn
            End Get
        End Property

        Public ReadOnly Property PriorityCode() As String
            Get
                Return _priorityCode
            End Get
        End Property

        Public ReadOnly Property PriorityDescription() As String
            Get
                Return _priorityDescription
            End Get
        End Property

        Public ReadOnly Property PrioritySortOrder() As Integer
            Get
                Return _prioritySortOrder
            End Get
        End Property

        ''' <summary>
        ''' Loads the lines on first access using this order's Id and CustomerId, then returns the
        ''' same list until RefreshSelf swaps in a new one.
        ''' </summary>
        Public ReadOnly Property Lines() As SalesOrderManufactureLineInfoList
            Get
                If _lines Is Nothing Then
                    _lines = SalesOrderManufactureLineInfoList.GetList(Me.Id, Me.CustomerId)
                End If
                Return _lines
            End Get
        End Property

        ''' <summary>
        ''' Creates the work order in the queued status.
        ''' </summary>
        Public Sub CreateQueuedWorkOrder()
            Me.CreateWorkOrder(True)
        End Sub

        ''' <summary>
        ''' Creates the work order in the process-ready status.
        ''' </summary>
        Public Sub CreateProcessReadyWorkOrder()
            Me.CreateWorkOrder(False)
        End Sub

        ''' <summary>
        ''' Refreshes first so the linked work order check and the outstanding quantities come from
        ''' the database, not from the row loaded earlier. The default manager is invalidated before
        ''' its MF settings are read below.
        ''' </summary>
        Private Sub CreateWorkOrder(Queued As Boolean)
            ' Update lines to ensure everything is fresh
            Me.RefreshSelf()

            ' Invalidate Default Manager
            DefaultManager.GetManager.Invalidate()

            ' Does nothing further if a work order is already linked (ManufactureOrderId above 0)
            ' or if work orders are turned off in the settings.
            If Me.ManufactureOrderId <= 0 AndAlso DefaultManager.GetManager.MF.UseWorkOrders Then
                Dim Order = CalvefenTransactionBase(
                    Of ManufactureOrder,
                        ManufactureOrderLineList,
                        ManufactureOrderLine).NewObject(Nothing, False)

                ' Set the manufacture order number as required
                If Order.CanWriteProperty("TransactionNumber") Then
                    ' The sales order number is used as the work order number only when that
                    ' property is writable; otherwise the number NewObject gave it is kept.
                    Order.TransactionNumber = Me.SalesOrderNumber
                End If

                Order.TransactionDate = Me.TransactionDate
                ' For sales order SO100 the description reads "Manufacture for Sales Order SO100".
                Order.Description = String.Format("Manufacture for Sales Order {0}", Me.SalesOrderNumber)

                ' Mark our Sales Order Id
                Order.MarkUseForWorkOrder(Me.Id)
                ' Set Status to Queued
                If Queued Then
                    ' Queued was passed by CreateQueuedWorkOrder; CreateProcessReadyWorkOrder
                    ' passes False and reaches the Else branch.
                    Order.MarkAsQueued()
                Else
                    Order.MarkAsProcessReady()
                End If

                ' Add our lines
                For Each Line In Me.Lines
                    ' Only assembly lines with a positive outstanding quantity get a work order
                    ' line. If none qualify, the order is still processed with no lines.
                    If Line.IsAssembly Then
                        If Line.OutstandingManufactureQuantity > 0 Then
                            ' Add Assembly Order To Line
                            ' Try to use Sales Order line location by default
                            Dim L = Order.Lines.AddNew
                            L.Assembly = Line.AssemblyId
                            L.MarkSalesOrderLineId(Line.Id)
                            ' The outstanding quantity is scaled by the line's unit of measure
                            ' factor, so 3 outstanding with a factor of 12 gives a quantity of 36.
                            L.Quantity = Line.OutstandingManufactureQuantity * Line.UnitOfMeasureFactor
                            ' Every line is sourced from the manufacture location in the settings,
                            ' whatever the sales order line's location is.
                            L.SourceLocation = DefaultManager.GetManager.MF.ManufactureLocation
                            ' A quality assurance location above 0 takes priority as destination.
                            ' Otherwise the goods go to the sales order line's own location.
                            If DefaultManager.GetManager.MF.QualityAssuranceLocation > 0 Then
                                L.DestinationLocation = DefaultManager.GetManager.MF.QualityAssuranceLocation
                            Else
                                L.DestinationLocation = Line.LocationId
                            End If

                        End If
                    End If
                Next

                ' Create and process the work order
                Order = Order.Process()

                ' Update Sales Order Information
                ' This loads the new manufacture order number and status
                Me.RefreshSelf()

            End If
        End Sub

        ''' <summary>
        ''' Runs the lines procedure for this order Id. The first result set's first row reloads the
        ''' header through Child_Fetch, and the second result set rebuilds the lines. If no header
        ''' row comes back, every field and the cached lines are left as they were.
        ''' </summary>
        Private Sub RefreshSelf()

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getSalesOrderLinesForManufacturing]"

                    cmd.Parameters.AddWithValue("@SalesOrderId", Me.Id)

                    Using edr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' We only use the first row
                        If edr.Read Then
                            ' Child_Fetch rewrites every header field from the row, including
                            ' ManufactureOrderId, which CreateWorkOrder checks after this refresh.
                            Me.Child_Fetch(edr)
                            ' Moves past the header result set to the line rows; it must come
                            ' after the header row is read.
                            edr.NextResult()
                            ' Populate the lines
                            Me._lines = SalesOrderManufactureLineInfoList.GetList(edr, Me.CustomerId)
                        End If
                    End Using
                End Using
            End Using

            ' Notify any property changed events
            Me.OnPropertyChanged("")

        End Sub


#Region " Constructors "

        ''' <summary>
        ''' Private so that instances come only from GetObject.
        ''' </summary>
        Private Sub New()
            ' prevent direct use of new
        End Sub

        ''' <summary>
        ''' Builds the object from the reader's current row; FetchChild calls Child_Fetch, and the
        ''' caller advances the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesOrderManufactureInfo
            Return DataPortal.FetchChild(Of SalesOrderManufactureInfo)(dr)
        End Function

        ''' <summary>
        ''' Maps the row's columns to fields; several column names differ from the property names
        ''' (SalesOrderId, OrderCustomer*, SalesRepresentativeName). Lines are not touched here.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                Me._Id = .GetInteger("SalesOrderId")
                Me._salesOrderNumber = .GetString("SalesOrderNumber")
                Me._reference = .GetString("Reference")
                Me._transactionDate = .GetDateTime("TransactionDate")
                Me._deliveryDate = .GetDateTime("DeliveryDate")
                Me._total = .GetDecimal("Total")
                Me._notes = .GetString("Notes")
                Me._createdBy = .GetString("CreatedBy")
                Me._createdOn = .GetDateTime("CreatedOn")

                Me._customerId = .GetInteger("OrderCustomerId")
                Me._customerCode = .GetString("OrderCustomerCode")
                Me._customerName = .GetString("OrderCustomerName")

                Me._analysisCode = .GetString("AnalysisCodeCode")
                Me._analysisDescription = .GetString("AnalysisCodeDescription")

                Me._projectCode = .GetString("ProjectCode")
                Me._projectDescription = .GetString("ProjectDescription")

                Me._salesRepresentativeCode = .GetString("SalesRepresentativeCode")
                Me._salesRepresentativeDescription = .GetString("SalesRepresentativeName")

                Me._manufactureOrderId = .GetInteger("ManufactureOrderId")
                Me._manufactureOrderNumber = .GetString("ManufactureOrderNumber")
                ' A null status column becomes Nothing rather than an enum value.
                Me._manufactureStatusId = .GetNullableEnum(Of ManufactureWorkOrderStatus)("ManufactureWorkOrderStatusId")
                Me._manufactureStatus = .GetString("ManufactureWorkOrderStatus")
                Me._manufactureOn = .GetNullableDateTime("ManufactureOn")
                Me._manufactureBefore = .GetNullableDateTime("ManufactureBefore")
                Me._manufactureCompletedOn = .GetNullableDateTime("ManufactureCompletedOn")

                Me._priorityCode = .GetString("PriorityCode")
                Me._priorityDescription = .GetString("PriorityDescription")
                Me._prioritySortOrder = .GetInteger("PrioritySortOrder")

            End With
        End Sub

#End Region
    End Class
End Namespace
