Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data
Imports System.Data.SqlClient

Namespace Inventory.Enquiry

    ''' <summary>
    ''' Supplier details for a product, one object per row. The IEnquiryDetail members are Private,
    ''' so callers can only see them through the interface.
    ''' </summary>
    <Serializable()> _
    Public Class SupplierInfo
        Inherits CalvefenReadOnlyBase(Of SupplierInfo)
        Implements IEnquiryDetail

#Region " Properties "

        ''' <summary>
        ''' Each property follows the same pattern: a shared PropertyInfo is registered through a
        ''' lambda that names the property, and a getter reads the managed value with GetProperty.
        ''' There is no setter, so values are written only by LoadProperty in Child_Fetch. After a
        ''' fetch, the object cannot be changed through its public members.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base Id. It holds the SupplierId column rather than a product key, and
        ''' ObjectId further down returns this same value.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)
        Public ReadOnly Property ProductCode As String
            Get
                Return GetProperty(_ProductCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierCode)
        Public ReadOnly Property SupplierCode As String
            Get
                Return GetProperty(_SupplierCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierName)
        Public ReadOnly Property SupplierName As String
            Get
                Return GetProperty(_SupplierNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsBackToBackSupplierProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBackToBackSupplier)
        ''' <summary>
        ''' Loaded with GetBoolean from the column of the same name. The flag is only carried here,
        ''' and nothing in this class acts on it.
        ''' </summary>
        Public ReadOnly Property IsBackToBackSupplier As Boolean
            Get
                Return GetProperty(_IsBackToBackSupplierProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierPriority)
        ''' <summary>
        ''' An Integer loaded from SupplierPriority. This class never sorts or compares rows by it,
        ''' so any ordering of suppliers comes from the query or from the caller.
        ''' </summary>
        Public ReadOnly Property SupplierPriority As Integer
            Get
                Return GetProperty(_SupplierPriorityProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity break, minimum quantity and days to deliver are Nullable. Nothing means the row
        ''' held NULL, which is different from zero.
        ''' </summary>
        Private Shared ReadOnly _UnitOfMeasureQuantityBreakProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.UnitOfMeasureQuantityBreak)
        Public ReadOnly Property UnitOfMeasureQuantityBreak As Nullable(Of Decimal)
            Get
                Return GetProperty(_UnitOfMeasureQuantityBreakProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureMinimumQuantityProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.UnitOfMeasureMinimumQuantity)
        Public ReadOnly Property UnitOfMeasureMinimumQuantity As Nullable(Of Decimal)
            Get
                Return GetProperty(_UnitOfMeasureMinimumQuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' This is stored as Decimal, so fractional days such as 2.5 are kept as they are.
        ''' </summary>
        Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.DaysToDeliver)
        Public ReadOnly Property DaysToDeliver As Nullable(Of Decimal)
            Get
                Return GetProperty(_DaysToDeliverProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
        ''' <summary>
        ''' Both fields are Protected, so a derived class can reach these registrations. In this
        ''' class, Child_Fetch loads neither of them.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Core.Enumerations.ObjectType) = RegisterProperty(Of Enumerations.ObjectType)(Function(c) c.ObjectType)

#End Region

#Region " Interface Implementations "

        ''' <summary>
        ''' LineNumber, TransactionId, AlternateTransactionId, SourceOrderId and SourceOrderLineId
        ''' each return a constant 0 and never a database value. A supplier row carries no
        ''' transaction or order line data.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other transaction members, this always returns a value, Journal, so a
        ''' HasValue check on it is always True.
        ''' </summary>
        Private ReadOnly Property TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                ' A constant, not a column value, so every SupplierInfo reports the same
                ' transaction type whatever row it came from.
                Return Platform.Core.Enumerations.TransactionType.Journal
            End Get
        End Property

        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                ' Returns Nothing, so HasValue is False here, while TransactionType always has a
                ' value. Code that reads both sees a primary type but no alternate one.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' ObjectId is the supplier's Id and ObjectType is Supplier. This row therefore identifies
        ''' the supplier, not the product.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                ' Reads the Id property, so it reflects whatever SupplierId Child_Fetch loaded.
                ' For a row with SupplierId 42, the interface reports object 42.
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property ObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                ' Constant for every row and paired with ObjectId. Together they point a consumer
                ' of IEnquiryDetail at supplier 42 in the example above, not at the product in
                ' ProductCode.
                Return Platform.Core.Enumerations.ObjectType.Supplier
            End Get
        End Property

        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty ' Until we record this in future
            End Get
        End Property

        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                ' Like the other numeric interface members, this returns 0 for every instance, so
                ' it cannot be used to tell rows apart.
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Private, so outside code cannot create an instance with New. GetObject obtains instances
        ''' through DataPortal.FetchChild, which then runs Child_Fetch on the new object.
        ''' </summary>
        Private Sub New()


        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can call it. It expects a reader already
        ''' positioned on a row. FetchChild creates a SupplierInfo and passes edr to Child_Fetch,
        ''' which loads that one row. Nothing here advances the reader, so the caller must move it
        ''' forward and call this once per row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SupplierInfo

            Return DataPortal.FetchChild(Of SupplierInfo)(edr)

        End Function

        ''' <summary>
        ''' Some column names differ from the property names. Id comes from SupplierId, ProductCode
        ''' from Code, and UnitOfMeasureQuantityBreak from UnitOfMeasureQuantity. The source column
        ''' must be renamed here if it changes.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As Data.ExtendedSafeDataReader)

            ' Every value is read by column name from the current row. The column order in the
            ' query therefore does not matter, but each name used below must exist in the result
            ' set.
            With dr

                LoadProperty(_IdProperty, .GetInteger("SupplierId"))
                LoadProperty(_ProductCodeProperty, .GetString("Code"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SupplierCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_SupplierNameProperty, .GetString("SupplierName"))
                ' Read straight from its own column and not derived from any other value.
                LoadProperty(_IsBackToBackSupplierProperty, .GetBoolean("IsBackToBackSupplier"))
                LoadProperty(_SupplierPriorityProperty, .GetInteger("SupplierPriority"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                ' The three decimal columns all use GetNullableDecimal. A NULL DaysToDeliver
                ' therefore becomes Nothing, while a stored 0 stays 0D and 2.5 stays 2.5.
                LoadProperty(_DaysToDeliverProperty, .GetNullableDecimal("DaysToDeliver"))
                ' Loaded from a column whose name matches the property. Only the quantity break on
                ' the next line reads a differently named column.
                LoadProperty(_UnitOfMeasureMinimumQuantityProperty, .GetNullableDecimal("UnitOfMeasureMinimumQuantity"))
                ' This property reads the UnitOfMeasureQuantity column, not a column called
                ' UnitOfMeasureQuantityBreak.
                LoadProperty(_UnitOfMeasureQuantityBreakProperty, .GetNullableDecimal("UnitOfMeasureQuantity"))

            End With

        End Sub

#End Region

    End Class

End Namespace
