' A read-only, serializable snapshot of one sales order line as seen for manufacturing, filled
' once from the current row of a data reader and not changed afterwards. GetObject hands the
' reader to the CSLA data portal's FetchChild, which creates the object and calls Child_Fetch to
' copy the row's columns into the private fields. Most getters only return those fields. The
' completion and outstanding-manufacture properties work out their answers from the loaded
' quantities each time they are read. The caller must already have moved the reader onto a row,
' because nothing here calls Read.
Namespace Inventory.Transaction

    <Serializable()>
    Public NotInheritable Class SalesOrderManufactureLineInfo
        Inherits Core.CalvefenReadOnlyBase(Of SalesOrderManufactureLineInfo)

#Region " Properties "

        ''' <summary>
        ''' Filled from the SalesOrderLineId column, so it identifies the sales order line, not the
        ''' manufacture order line.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property
        ''' <summary>
        ''' Each private field below is written only in Child_Fetch, which is what keeps the object
        ''' read-only once it has been fetched.
        ''' </summary>
        Private _Id As Integer

        Public ReadOnly Property SalesOrderId() As Integer
            Get
                Return _SalesOrderId
            End Get
        End Property
        ''' <summary>
        ''' Taken from the SalesOrderId column of the row.
        ''' </summary>
        Private _SalesOrderId As Integer

        Public ReadOnly Property CustomerId() As Integer
            Get
                Return _CustomerId
            End Get
        End Property
        ''' <summary>
        ''' Not read from the row; it is passed in by the caller, so every line built by one list
        ''' call gets the same value.
        ''' </summary>
        Private _CustomerId As Integer

        Public ReadOnly Property AccountType() As Core.Enumerations.SalesLineType
            Get
                Return Me._AccountType
            End Get
        End Property
        ''' <summary>
        ''' Set by Child_Fetch from whichever of AccountId, ProductId or JobId is positive. If none
        ''' is positive, it keeps the enum's default and the account fields stay at zero or Nothing.
        ''' </summary>
        Private _AccountType As Core.Enumerations.SalesLineType

        Public ReadOnly Property AccountId() As Integer
            Get
                Return _AccountId
            End Get
        End Property
        Private _AccountId As Integer

        Public ReadOnly Property AssemblyId() As Integer
            Get
                Return _AssemblyId
            End Get
        End Property
        ''' <summary>
        ''' Only assigned for product (IC) lines; stays 0 for GL and job lines.
        ''' </summary>
        Private _AssemblyId As Integer

        Public ReadOnly Property AccountCode() As String
            Get
                Return _AccountCode
            End Get
        End Property
        Private _AccountCode As String

        Public ReadOnly Property AccountDescription() As String
            Get
                Return _AccountDescription
            End Get
        End Property
        Private _AccountDescription As String

        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return _UnitOfMeasureCode
            End Get
        End Property
        Private _UnitOfMeasureCode As String

        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return _UnitOfMeasureDescription
            End Get
        End Property
        Private _UnitOfMeasureDescription As String

        Public ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return _UnitOfMeasureFactor
            End Get
        End Property
        ''' <summary>
        ''' Scales the ordered, allocated and delivered quantities in OutstandingManufactureQuantity
        ''' before ManufactureQuantity is subtracted.
        ''' </summary>
        Private _UnitOfMeasureFactor As Decimal

        Public ReadOnly Property DeliveryDate() As Date
            Get
                Return _DeliveryDate
            End Get
        End Property
        Private _DeliveryDate As Date

        Public ReadOnly Property LineNo() As Integer
            Get
                Return _LineNo
            End Get
        End Property
        Private _LineNo As Integer

        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        Public ReadOnly Property OrderedQuantity() As Decimal
            Get
                Return _OrderedQuantity
            End Get
        End Property
        Private _OrderedQuantity As Decimal

        Public ReadOnly Property AllocatedQuantity() As Decimal
            Get
                Return _AllocatedQuantity
            End Get
        End Property
        Private _AllocatedQuantity As Decimal

        Public ReadOnly Property DeliveredQuantity() As Decimal
            Get
                Return Me._DeliveredQuantity
            End Get
        End Property
        ''' <summary>
        ''' Net of returns, so it can drop after goods come back.
        ''' </summary>
        Private _DeliveredQuantity As Decimal

        Public ReadOnly Property InvoicedQuantity As Decimal
            Get
                Return _InvoicedQuantity
            End Get
        End Property
        ''' <summary>
        ''' Net of credits, in the same way as DeliveredQuantity is net of returns.
        ''' </summary>
        Private _InvoicedQuantity As Decimal

        Public ReadOnly Property LocationId() As Integer
            Get
                Return _LocationId
            End Get
        End Property
        Private _LocationId As Integer

        Public ReadOnly Property LocationCode() As String
            Get
                Return _LocationCode
            End Get
        End Property
        Private _LocationCode As String

        Public ReadOnly Property LocationDescription() As String
            Get
                Return _LocationDescription
            End Get
        End Property
        Private _LocationDescription As String

        Public ReadOnly Property IsAssembly() As Boolean
            Get
                Return _IsAssembly
            End Get
        End Property
        Private _IsAssembly As Boolean

        Public ReadOnly Property ManufactureOrderLineId() As Integer
            Get
                Return _ManufactureOrderLineId
            End Get
        End Property
        Private _ManufactureOrderLineId As Integer

        Public ReadOnly Property ManufactureOrderId() As Integer
            Get
                Return _ManufactureOrderId
            End Get
        End Property
        Private _ManufactureOrderId As Integer

        Public ReadOnly Property ManufactureQuantity() As Decimal
            Get
                Return _ManufactureQuantity
            End Get
        End Property
        ''' <summary>
        ''' Loaded from the QuantityIssued column.
        ''' </summary>
        Private _ManufactureQuantity As Decimal

        Public ReadOnly Property Total() As Decimal
            Get
                Return Me._Total
            End Get
        End Property
        Private _Total As Decimal


        Public ReadOnly Property Notes() As String
            Get
                Return Me._Notes
            End Get
        End Property
        Private _Notes As String

        Public ReadOnly Property AnalysisCode() As String
            Get
                Return Me._AnalysisCode
            End Get
        End Property
        Private _AnalysisCode As String

        Public ReadOnly Property AnalysisDescription() As String
            Get
                Return Me._AnalysisDescription
            End Get
        End Property
        Private _AnalysisDescription As String

        Public ReadOnly Property ProjectCode() As String
            Get
                Return Me._ProjectCode
            End Get
        End Property
        Private _ProjectCode As String

        Public ReadOnly Property ProjectDescription() As String
            Get
                Return Me._ProjectDescription
            End Get
        End Property
        Private _ProjectDescription As String

        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return Me._SalesRepresentativeCode
            End Get
        End Property
        Private _SalesRepresentativeCode As String

        Public ReadOnly Property SalesRepresentativeDescription() As String
            Get
                Return Me._SalesRepresentativeDescription
            End Get
        End Property
        Private _SalesRepresentativeDescription As String

        Public ReadOnly Property DeliveryCompleted() As Boolean
            Get
                ' Exact equality, so an over-delivered line reports False. For example, ordered 10
                ' and net delivered 12 gives False.
                Return Me.OrderedQuantity = Me.DeliveredQuantity
            End Get
        End Property

        Public ReadOnly Property InvoiceCompleted() As Boolean
            Get
                ' Exact equality on net invoiced quantity, so over-invoicing also reports False.
                Return Me.OrderedQuantity = Me.InvoicedQuantity
            End Get
        End Property

        Public ReadOnly Property Completed() As Boolean
            Get
                ' True only when both the delivery and invoice totals match the ordered quantity
                ' exactly.
                Return Me.DeliveryCompleted AndAlso Me.InvoiceCompleted
            End Get
        End Property

        Public ReadOnly Property OutstandingManufactureQuantity() As Decimal
            Get
                ' For example, ordered 10, allocated 2, delivered 3, factor 6 and issued 20 gives
                ' (10 - 2 - 3) * 6 - 20 = 10. The result goes negative when more has been issued
                ' than remains. A factor of 0 yields just -ManufactureQuantity.
                Return ((Me.OrderedQuantity - Me.AllocatedQuantity - Me.DeliveredQuantity) * Me.UnitOfMeasureFactor) - Me.ManufactureQuantity
            End Get
        End Property

        Public ReadOnly Property IsOutstandingManufacture() As Boolean
            Get
                ' Strictly positive, so zero or a negative balance counts as nothing left to
                ' manufacture.
                Return Me.OutstandingManufactureQuantity > 0
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances are created only through the data portal by way of GetObject.
        ''' </summary>
        Private Sub New()

            MyBase.New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend scope limits creation to this assembly. CustomerId is passed through to
        ''' Child_Fetch unchanged, because the row does not supply it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader, ByVal CustomerId As Integer) As SalesOrderManufactureLineInfo

            Return Csla.DataPortal.FetchChild(Of SalesOrderManufactureLineInfo)(dr, CustomerId)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Load the object from the database.
        ''' </summary>
        ''' <param name="edr">ExtendedSafeDataReader object.</param>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal CustomerId As Integer)

            With edr

                ' Stored as Id, so the line's own key comes from SalesOrderLineId.
                Me._Id = .GetInteger("SalesOrderLineId")
                Me._SalesOrderId = .GetInteger("SalesOrderId")
                Me._CustomerId = CustomerId

                ' The order of the checks decides the line type. A positive AccountId makes the
                ' line GL even if ProductId or JobId is also set, and a product is checked before
                ' a job.
                If .GetInteger("AccountId") > 0 Then
                    Me._AccountType = Core.Enumerations.SalesLineType.GL
                    Me._AccountId = .GetInteger("AccountId")
                    Me._AccountCode = .GetString("AccountCode")
                    Me._AccountDescription = .GetString("AccountDescription")
                ' Product lines also record AssemblyId, and take their code and description from
                ' the Product columns.
                ElseIf .GetInteger("ProductId") > 0 Then
                    Me._AccountType = Core.Enumerations.SalesLineType.IC
                    Me._AccountId = .GetInteger("ProductId")
                    Me._AssemblyId = .GetInteger("AssemblyId")
                    Me._AccountCode = .GetString("ProductCode")
                    Me._AccountDescription = .GetString("ProductDescription")
                ' Job lines take their code and description from the Job columns.
                ElseIf .GetInteger("JobId") > 0 Then
                    Me._AccountType = Core.Enumerations.SalesLineType.JC
                    Me._AccountId = .GetInteger("JobId")
                    Me._AccountCode = .GetString("JobCode")
                    Me._AccountDescription = .GetString("JobDescription")
                End If

                ' This field and the ones after it are read whichever branch matched, or if none
                ' did.
                Me._UnitOfMeasureCode = .GetString("UnitOfMeasureCode")
                Me._UnitOfMeasureDescription = .GetString("UnitOfMeasureDescription")
                Me._UnitOfMeasureFactor = .GetDecimal("UnitOfMeasureFactor")

                Me._DeliveryDate = .GetDateTime("DeliveryDate")
                Me._LineNo = .GetInteger("LineNo")
                Me._Description = .GetString("Description")
                Me._OrderedQuantity = .GetDecimal("QuantityOrdered")
                Me._AllocatedQuantity = .GetDecimal("QuantityAllocated")
                ' Returns are subtracted to give a net figure. For example, delivered 8 and
                ' returned 3 stores 5.
                Me._DeliveredQuantity = .GetDecimal("QuantityDelivered") - .GetDecimal("QuantityReturned")
                ' Credits are subtracted from the invoiced quantity. For example, invoiced 8 and
                ' credited 2 stores 6.
                Me._InvoicedQuantity = .GetDecimal("QuantityInvoiced") - .GetDecimal("QuantityCredited")
                ' The QuantityIssued column becomes ManufactureQuantity, which
                ' OutstandingManufactureQuantity subtracts.
                Me._ManufactureQuantity = .GetDecimal("QuantityIssued")
                Me._LocationId = .GetInteger("LocationId")
                Me._LocationCode = .GetString("LocationCode")
                Me._LocationDescription = .GetString("LocationDescription")
                Me._IsAssembly = .GetBoolean("IsAssembly")
                Me._ManufactureOrderId = .GetInteger("ManufactureOrderId")
                Me._ManufactureOrderLineId = .GetInteger("ManufactureOrderLineId")
                Me._Total = .GetDecimal("Total")
                Me._Notes = .GetString("Notes")

                ' The source columns are named AnalysisCodeCode and AnalysisCodeDescription.
                Me._AnalysisCode = .GetString("AnalysisCodeCode")
                Me._AnalysisDescription = .GetString("AnalysisCodeDescription")
                Me._ProjectCode = .GetString("ProjectCode")
                Me._ProjectDescription = .GetString("ProjectDescription")

                Me._SalesRepresentativeCode = .GetString("SalesRepresentativeCode")
                ' The description is read from the SalesRepresentativeName column.
                Me._SalesRepresentativeDescription = .GetString("SalesRepresentativeName")

            End With

        End Sub

#End Region

    End Class

End Namespace
