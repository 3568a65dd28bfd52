' Loads one read-only stock allocation line from the current row of a data reader and exposes it
' for display. GetObject passes the reader to DataPortal.FetchChild, which builds the object
' through the private constructor and then calls Child_Fetch. Child_Fetch copies each column into
' a registered property. Several code and description column pairs are merged into single "code
' (description)" display strings. The list class calls GetObject once for each row, so every
' instance reflects exactly one result row and does not move the reader itself.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry

    <Serializable()> _
    Public NotInheritable Class AllocateStockLineInfo
        Inherits CalvefenReadOnlyBase(Of AllocateStockLineInfo)

#Region " Business Methods "

        ''' <summary>
        ''' The Id and TransactionNumber property infos are Friend, so other code in the assembly
        ''' can reach them. The remaining property infos are private to this class.
        ''' </summary>
        Friend Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Friend Shared _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        ''' <summary>
        ''' Customer, Product, Location and UnitOfMeasure hold the combined display strings built in
        ''' Child_Fetch, not the raw codes.
        ''' </summary>
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)
        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Product)
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Location)
        Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasure)
        Private Shared ReadOnly _QuantityOrderedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOrdered)
        Private Shared ReadOnly _QuantityAllocateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityAllocate)
        ''' <summary>
        ''' ReserveDate is nullable because the row may have no reservation. DeliveryDate is not
        ''' nullable and is always read as a plain date.
        ''' </summary>
        Private Shared ReadOnly _ReserveDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ReserveDate)
        Private Shared ReadOnly _LocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LocationId)
        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        Private Shared ReadOnly _UnitOfMeasureFactorProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitOfMeasureFactor)
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Private Shared ReadOnly _QuantityOutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOutstanding)
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DeliveryDate)

        ''' <summary>
        ''' An explicit shared constructor makes the runtime run the shared RegisterProperty
        ''' initializers when the type is first used, instead of at a time of its own choosing.
        ''' </summary>
        Shared Sub New()

        End Sub

        ''' <summary>
        ''' Id is the transaction line identifier and is loaded from the TransactionLineId column.
        ''' The parent transaction's key is in TransactionId.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Public ReadOnly Property Customer As String
            Get
                Return GetProperty(_CustomerProperty)
            End Get
        End Property

        Public ReadOnly Property Product As String
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property

        Public ReadOnly Property Location As String
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasure As String
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Public ReadOnly Property QuantityOrdered As Decimal
            Get
                Return GetProperty(_QuantityOrderedProperty)
            End Get
        End Property

        Public ReadOnly Property QuantityAllocate As Decimal
            Get
                Return GetProperty(_QuantityAllocateProperty)
            End Get
        End Property

        Public ReadOnly Property ReserveDate As Date?
            Get
                Return GetProperty(_ReserveDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' LocationId, ProductId, UnitOfMeasureFactor and QuantityOutstanding are loaded from the
        ''' row but are only readable inside this class. Their setters use LoadProperty, which
        ''' stores the value without running business or authorisation rules.
        ''' </summary>
        Private Property LocationId As Integer
            Get
                Return GetProperty(_LocationIdProperty)
            End Get
            Set(ByVal Value As Integer)
                LoadProperty(_LocationIdProperty, Value)
            End Set
        End Property

        Private Property ProductId As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
            Set(ByVal Value As Integer)
                LoadProperty(_ProductIdProperty, Value)
            End Set
        End Property

        Private Property UnitOfMeasureFactor As Decimal
            Get
                Return GetProperty(_UnitOfMeasureFactorProperty)
            End Get
            Set(ByVal Value As Decimal)
                LoadProperty(_UnitOfMeasureFactorProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other key fields, TransactionId is public and settable from outside. Its
        ''' setter also goes through LoadProperty, so no rules are checked when it is assigned.
        ''' </summary>
        Public Property TransactionId As Integer
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(ByVal Value As Integer)
                LoadProperty(_TransactionIdProperty, Value)
            End Set
        End Property

        Private Property QuantityOutstanding As Decimal
            Get
                Return GetProperty(_QuantityOutstandingProperty)
            End Get
            Set(ByVal Value As Decimal)
                LoadProperty(_QuantityOutstandingProperty, Value)
            End Set
        End Property

        Public ReadOnly Property TransactionType As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The display text comes from the enum member's name passed through ToFriendlyName.
        ''' Renaming a TransactionType member therefore changes what users see.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return Me.TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Public ReadOnly Property DeliveryDate As Date
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor forces creation to go through GetObject and the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' The reader must already be positioned on a row; the caller advances it. FetchChild
        ''' creates the instance and routes the reader to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As AllocateStockLineInfo
            Return DataPortal.FetchChild(Of AllocateStockLineInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the current row by column name. The names used here must therefore match the
        ''' result set returned by the caller's stored procedure.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("TransactionLineId"))
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                ' The code and name are joined with the name in brackets. For example, code C001
                ' and name Retail become "C001 (Retail)". Product, location and unit of measure
                ' are built the same way.
                LoadProperty(_CustomerProperty, $"{.GetString("CustomerCode")} ({.GetString("CustomerName")})")
                LoadProperty(_ProductProperty, $"{.GetString("ProductCode")} ({.GetString("ProductDescription")})")
                LoadProperty(_LocationProperty, $"{.GetString("LocationCode")} ({.GetString("LocationDescription")})")
                LoadProperty(_UnitOfMeasureProperty, $"{.GetString("UnitOfMeasureCode")} ({.GetString("UnitOfMeasureDescription")})")
                LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
                ' The column QuantityAllocated is stored in the property named QuantityAllocate.
                LoadProperty(_QuantityAllocateProperty, .GetDecimal("QuantityAllocated"))
                ' A nullable read keeps a missing reserve date as Nothing, whereas DeliveryDate
                ' below uses GetDateTime.
                LoadProperty(_ReserveDateProperty, .GetNullableDateTime("ReserveDate"))
                LoadProperty(_QuantityOutstandingProperty, .GetDecimal("QuantityOutstanding"))
                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_LocationIdProperty, .GetInteger("LocationId"))
                LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                LoadProperty(_UnitOfMeasureFactorProperty, .GetDecimal("UnitOfMeasureFactor"))
                ' The stored column value is converted to the TransactionType enumeration, which
                ' TransactionTypeName then renders as text.
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))

            End With

        End Sub

#End Region

    End Class

End Namespace
