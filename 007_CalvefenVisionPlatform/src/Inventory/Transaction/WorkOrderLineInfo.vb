Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory.Transaction

    ''' <remarks>Readonly at present </remarks>
    <Serializable()> _
    Public NotInheritable Class WorkOrderLineInfo
        Inherits Core.CalvefenReadOnlyBase(Of WorkOrderLineInfo)

#Region " Properties, Methods & Events "

        ''' <summary>
        ''' Read from ManufactureOrderLineId.
        ''' </summary>
        Private _Id As Integer
        ''' <summary>
        ''' Overrides the Id declared by CalvefenReadOnlyBase, so code that handles this object
        ''' through the base type gets the line's own key rather than the header key held in
        ''' ManufactureOrderId.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' Links the line to its header's Id.
        ''' </summary>
        Private _manufactureOrderId As Integer
        ''' <summary>
        ''' Every line fetched for the same header carries the same value here, so grouping lines by
        ''' this property gathers one order's lines.
        ''' </summary>
        Public ReadOnly Property ManufactureOrderId() As Integer
            Get
                Return _manufactureOrderId
            End Get
        End Property

        ''' <summary>
        ''' Not read from the row. It is copied from the header the caller passes, so all lines of
        ''' one order share it, and it is only as current as the header's last load.
        ''' </summary>
        Private _manufactureStatusId As ManufactureWorkOrderStatus
        Public ReadOnly Property ManufactureStatusId() As ManufactureWorkOrderStatus
            Get
                Return _manufactureStatusId
            End Get
        End Property

        ''' <summary>
        ''' Read from its own AssemblyId column, while the matching code and description come from
        ''' the Product columns; nothing in the fetch checks that those three values describe the
        ''' same item.
        ''' </summary>
        Private _assemblyId As Integer
        Public ReadOnly Property AssemblyId() As Integer
            Get
                Return _assemblyId
            End Get
        End Property

        ''' <summary>
        ''' Taken from the ProductCode column.
        ''' </summary>
        Private _assemblyCode As String
        ''' <summary>
        ''' Reads the ProductCode column, so a caller looking for an AssemblyCode column in the
        ''' query result will not find one.
        ''' </summary>
        Public ReadOnly Property AssemblyCode() As String
            Get
                Return _assemblyCode
            End Get
        End Property

        ''' <summary>
        ''' Taken from the ProductDescription column.
        ''' </summary>
        Private _assemblyDescription As String
        Public ReadOnly Property AssemblyDescription() As String
            Get
                Return _assemblyDescription
            End Get
        End Property

        ''' <summary>
        ''' The product moved by a transfer line built from this line.
        ''' </summary>
        Private _productId As Integer
        ''' <summary>
        ''' Held apart from AssemblyId because the row supplies both ProductId and AssemblyId, and
        ''' the two can differ.
        ''' </summary>
        Public ReadOnly Property ProductId() As Integer
            Get
                Return _productId
            End Get
        End Property

        ''' <summary>
        ''' Used as the transfer destination when OrderLocationId is 0.
        ''' </summary>
        Private _fromlocationId As Integer
        Public ReadOnly Property FromLocationId() As Integer
            Get
                Return _fromlocationId
            End Get
        End Property

        ''' <summary>
        ''' Like every field here, this has no setter and is assigned only in Child_Fetch, so it
        ''' keeps the row's value for the whole life of the object.
        ''' </summary>
        Private _fromlocationCode As String
        Public ReadOnly Property FromLocationCode() As String
            Get
                Return _fromlocationCode
            End Get
        End Property

        Private _fromlocationDescription As String
        Public ReadOnly Property FromLocationDescription() As String
            Get
                Return _fromlocationDescription
            End Get
        End Property

        ''' <summary>
        ''' Compared with OrderLocationId: a difference produces a transfer line with this as its
        ''' source.
        ''' </summary>
        Private _tolocationId As Integer
        ''' <summary>
        ''' ToLocationId, ToLocationCode and ToLocationDescription are read as three separate
        ''' columns, so a change to one column name in the query affects only that property.
        ''' </summary>
        Public ReadOnly Property ToLocationId() As Integer
            Get
                Return _tolocationId
            End Get
        End Property

        Private _tolocationCode As String
        Public ReadOnly Property ToLocationCode() As String
            Get
                Return _tolocationCode
            End Get
        End Property

        Private _tolocationDescription As String
        Public ReadOnly Property ToLocationDescription() As String
            Get
                Return _tolocationDescription
            End Get
        End Property

        ''' <summary>
        ''' Separate from AssemblyDescription: this comes from the row's Description column, and
        ''' AssemblyDescription comes from ProductDescription.
        ''' </summary>
        Private _description As String
        Public ReadOnly Property Description() As String
            Get
                Return _description
            End Get
        End Property

        ''' <summary>
        ''' Kept as read; nothing in this class checks that line numbers are unique or in sequence
        ''' within an order.
        ''' </summary>
        Private _lineNo As Integer
        Public ReadOnly Property LineNo() As Integer
            Get
                Return _lineNo
            End Get
        End Property

        ''' <summary>
        ''' Read from QuantityOrdered and used as the transfer quantity in the product's base unit.
        ''' </summary>
        Private _quantity As Decimal
        ''' <summary>
        ''' Decimal keeps fractional quantities exact, for example 2.5 stays 2.5 with no binary
        ''' rounding.
        ''' </summary>
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return _quantity
            End Get
        End Property

        Private _notes As String
        Public ReadOnly Property Notes() As String
            Get
                Return _notes
            End Get
        End Property

        ''' <summary>
        ''' SalesOrderLineId and SalesOrderId are read from separate columns, and nothing here
        ''' checks that the line belongs to that order.
        ''' </summary>
        Private _salesOrderLineId As Integer
        Public ReadOnly Property SalesOrderLineId() As Integer
            Get
                Return _salesOrderLineId
            End Get
        End Property

        Private _salesOrderId As Integer
        Public ReadOnly Property SalesOrderId() As Integer
            Get
                Return _salesOrderId
            End Get
        End Property

        ''' <summary>
        ''' Copied from the header, not read from the row.
        ''' </summary>
        Private _customerId As Integer
        Public ReadOnly Property CustomerId() As Integer
            Get
                Return _customerId
            End Get
        End Property

        ''' <summary>
        ''' The only nullable field, so a row with no delivery date yields Nothing instead of a
        ''' default date, and callers must test HasValue before reading Value.
        ''' </summary>
        Private _deliveryDate As Date?
        Public ReadOnly Property DeliveryDate() As Date?
            Get
                Return _deliveryDate
            End Get
        End Property

        ''' <summary>
        ''' Read from the LocationId column. A value of 0 makes CreateTransfer use FromLocationId
        ''' instead.
        ''' </summary>
        Private _orderlocationId As Integer
        Public ReadOnly Property OrderLocationId() As Integer
            Get
                Return _orderlocationId
            End Get
        End Property

        ''' <summary>
        ''' The order location's code and description come from the LocationCode and
        ''' LocationDescription columns, not from columns with an Order prefix.
        ''' </summary>
        Private _orderlocationCode As String
        Public ReadOnly Property OrderLocationCode() As String
            Get
                Return _orderlocationCode
            End Get
        End Property

        Private _orderlocationDescription As String
        Public ReadOnly Property OrderLocationDescription() As String
            Get
                Return _orderlocationDescription
            End Get
        End Property

        ''' <summary>
        ''' Filled from the AnalysisCodeCode column, whose name repeats "Code".
        ''' </summary>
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

        ''' <summary>
        ''' Filled from the SalesRepresentativeName column, so this Description property holds the
        ''' representative's name.
        ''' </summary>
        Private _salesRepresentativeDescription As String
        Public ReadOnly Property SalesRepresentativeDescription() As String
            Get
                Return _salesRepresentativeDescription
            End Get
        End Property


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory Method for SingleResultObject  
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal CustomerId As Integer, ByVal ManufactureStatusId As ManufactureWorkOrderStatus) As WorkOrderLineInfo

            ' Reads the reader's current row; the caller advances it.
            Return DataPortal.FetchChild(Of WorkOrderLineInfo)(dr, CustomerId, ManufactureStatusId)

        End Function

        ''' <summary>
        ''' Private so that instances come only through GetObject; DataPortal.FetchChild builds the
        ''' object and then calls Child_Fetch with the same reader, customer and status arguments.
        ''' </summary>
        Private Sub New()
            '' Require use of Factory methods
        End Sub

#If Not Silverlight Then

        '-Csla-Created-Fetch-Method-----------------------------------------------
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal CustomerId As Integer, ByVal ManufactureStatusId As ManufactureWorkOrderStatus)

            ' Every read below uses the reader's current row, so GetObject must be called once per
            ' row after the caller has advanced the reader, and each column name must exist in the
            ' caller's result set.
            With edr
                _Id = .GetInteger("ManufactureOrderLineId")
                _manufactureOrderId = .GetInteger("ManufactureOrderId")

                ' The assembly id, code and description come from three different columns that the
                ' query must supply together in one row.
                _assemblyId = .GetInteger("AssemblyId")
                _assemblyCode = .GetString("ProductCode")
                _assemblyDescription = .GetString("ProductDescription")

                ' Read apart from the assembly id because the row carries both a ProductId and an
                ' AssemblyId.
                _productId = .GetInteger("ProductId")

                ' Header status passed in by the caller.
                _manufactureStatusId = ManufactureStatusId

                ' The from-location values come from their own three columns, kept apart from both
                ' the to-location and order-location columns.
                _fromlocationId = .GetInteger("FromLocationId")
                _fromlocationCode = .GetString("FromLocationCode")
                _fromlocationDescription = .GetString("FromLocationDescription")

                ' Read as three plain columns, with no lookup, so code and description show
                ' whatever the query joined for this row.
                _tolocationId = .GetInteger("ToLocationId")
                _tolocationCode = .GetString("ToLocationCode")
                _tolocationDescription = .GetString("ToLocationDescription")

                ' This line-level Description column is a different column from
                ' ProductDescription, which was read above.
                _description = .GetString("Description")
                _lineNo = .GetInteger("LineNo")

                ' The property is called Quantity, but the column is QuantityOrdered, so a query
                ' that renames that column must keep this name.
                _quantity = .GetDecimal("QuantityOrdered")
                _notes = .GetString("Notes")

                ' Both sales order keys come straight from the row; unlike the customer, they are
                ' not taken from the header.
                _salesOrderLineId = .GetInteger("SalesOrderLineId")
                _salesOrderId = .GetInteger("SalesOrderId")
                ' Header customer passed in by the caller.
                _customerId = CustomerId

                ' GetNullableDateTime is used here in place of a plain date read, so a null
                ' DeliveryDate stays Nothing.
                _deliveryDate = .GetNullableDateTime("DeliveryDate")
                ' The order location columns are LocationId, LocationCode and LocationDescription.
                _orderlocationId = .GetInteger("LocationId")
                ' Read together with LocationId, so the order location's code and description
                ' always match the id taken from the same row.
                _orderlocationCode = .GetString("LocationCode")
                _orderlocationDescription = .GetString("LocationDescription")

                ' Analysis code and description are paired columns with the prefix AnalysisCode,
                ' which gives the doubled name AnalysisCodeCode.
                _analysisCode = .GetString("AnalysisCodeCode")
                _analysisDescription = .GetString("AnalysisCodeDescription")

                ' The project code and description are read as plain strings, with no lookup into
                ' other tables.
                _projectCode = .GetString("ProjectCode")
                _projectDescription = .GetString("ProjectDescription")

                ' The code and the name of the sales representative come from two columns of the
                ' same row.
                _salesRepresentativeCode = .GetString("SalesRepresentativeCode")
                ' The Name column goes into the Description field, so the property name and the
                ' column name differ here.
                _salesRepresentativeDescription = .GetString("SalesRepresentativeName")

            End With


        End Sub

#End If

#End Region

    End Class

End Namespace
