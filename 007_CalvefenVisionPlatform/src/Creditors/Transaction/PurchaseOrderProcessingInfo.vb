' Holds one read-only purchase order row for delivery and invoice processing, filled from a data
' reader through CSLA's child data portal. GetObject passes the reader and a saved flag to
' DataPortal.FetchChild, which creates the object through the private constructor and calls
' Child_Fetch to copy the current row's columns into the fields. Most properties just return those
' fields. CurrencyDisplayFormat, CanDeliver and CanInvoice instead look up currency and supplier
' details in the shared detail cache each time they are read.
Imports Csla

Namespace Creditors.Transaction

<Serializable()>
Public NotInheritable Class PurchaseOrderProcessingInfo
    Inherits Core.CalvefenReadOnlyBase(Of PurchaseOrderProcessingInfo)

#Region " State Fields "

    ''' <summary>
    ''' Filled from the PurchaseOrderId column and exposed through the overridden Id property.
    ''' </summary>
    Private _Id As Integer
    Private _OrderNumber As String
    Private _OrderReference As String
    Private _TransactionDate As Date
    Private _DeliveryDate As Date
    Private _OrderSupplierId As Integer
    Private _OrderSupplierCode As String
    Private _OrderSupplierName As String
    Private _InvoiceSupplierId As Integer
    Private _InvoiceSupplierCode As String
    Private _InvoiceSupplierName As String
    Private _AnalysisCodeCode As String
    Private _AnalysisCodeDescription As String
    Private _ProjectCode As String
    Private _ProjectDescription As String
    Private _Instructions As String
    Private _Notes As String
    Private _CurrencyCode As String
    Private _CurrencyDescription As String
    ''' <summary>
    ''' Filled from the Total column, while _Total below is filled from ForeignTotal.
    ''' </summary>
    Private _BaseTotal As Decimal
    Private _Total As Decimal
    Private _DeliveryStatus As String
    Private _DeliveryStockStatus As String
    Private _InvoiceStatus As String
    ''' <summary>
    ''' Not read from the data reader: it is the flag passed to GetObject, so every row from one
    ''' list fetch carries the same value.
    ''' </summary>
    Private _Saved As Boolean
    ''' <summary>
    ''' Has no public property of its own and is used only as the cache key in
    ''' CurrencyDisplayFormat.
    ''' </summary>
    Private _CurrencyId As Integer

#End Region

#Region " Public Properties "

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property OrderNumber() As String
        Get
            Return _OrderNumber
        End Get
    End Property

    Public ReadOnly Property OrderReference() As String
        Get
            Return _OrderReference
        End Get
    End Property

    Public ReadOnly Property TransactionDate() As Date
        Get
            Return _TransactionDate
        End Get
    End Property

    Public ReadOnly Property DeliveryDate() As Date
        Get
            Return _DeliveryDate
        End Get
    End Property

    Public ReadOnly Property OrderSupplierId() As Integer
        Get
            Return _OrderSupplierId
        End Get
    End Property

    Public ReadOnly Property OrderSupplierCode() As String
        Get
            Return _OrderSupplierCode
        End Get
    End Property

    Public ReadOnly Property OrderSupplierName() As String
        Get
            Return _OrderSupplierName
        End Get
    End Property

    Public ReadOnly Property InvoiceSupplierId() As Integer
        Get
            Return _InvoiceSupplierId
        End Get
    End Property

    Public ReadOnly Property InvoiceSupplierCode() As String
        Get
            Return _InvoiceSupplierCode
        End Get
    End Property

    Public ReadOnly Property InvoiceSupplierName() As String
        Get
            Return _InvoiceSupplierName
        End Get
    End Property

    Public ReadOnly Property AnalysisCodeCode() As String
        Get
            Return _AnalysisCodeCode
        End Get
    End Property

    Public ReadOnly Property AnalysisCodeDescription() As String
        Get
            Return _AnalysisCodeDescription
        End Get
    End Property

    Public ReadOnly Property ProjectCode() As String
        Get
            Return _ProjectCode
        End Get
    End Property

    Public ReadOnly Property ProjectDescription() As String
        Get
            Return _ProjectDescription
        End Get
    End Property

    Public ReadOnly Property Instructions() As String
        Get
            Return _Instructions
        End Get
    End Property

    Public ReadOnly Property Notes() As String
        Get
            Return _Notes
        End Get
    End Property

    Public ReadOnly Property CurrencyCode() As String
        Get
            Return _CurrencyCode
        End Get
    End Property

    Public ReadOnly Property CurrencyDescription() As String
        Get
            Return _CurrencyDescription
        End Get
    End Property

    Public ReadOnly Property BaseTotal() As Decimal
        Get
            Return _BaseTotal
        End Get
    End Property

    Public ReadOnly Property Total() As Decimal
        Get
            Return _Total
        End Get
    End Property

    Public ReadOnly Property DeliveryStatus() As String
        Get
            Return _DeliveryStatus
        End Get
    End Property

    Public ReadOnly Property DeliveryStockStatus() As String
        Get
            Return _DeliveryStockStatus
        End Get
    End Property

    Public ReadOnly Property InvoiceStatus() As String
        Get
            Return _InvoiceStatus
        End Get
    End Property

    Public ReadOnly Property Saved() As Boolean
        Get
            Return _Saved
        End Get
    End Property

    ''' <summary>
    ''' The format is not stored on the object. Each read looks up the currency detail in the cache
    ''' by _CurrencyId and returns its NumberFormat.
    ''' </summary>
    Public ReadOnly Property CurrencyDisplayFormat As System.Globalization.NumberFormatInfo
        Get
            Return Core.DetailInfoCache.GetCache.GetObject(Of Common.CurrencyDetailInfo)(_CurrencyId).NumberFormat
        End Get
    End Property

    ''' <summary>
    ''' True only when the row is not saved, DeliveryStatus is not exactly "Fully", and the order
    ''' supplier is active. With Saved False, DeliveryStatus "Partly" and an active supplier, the
    ''' result is True. With DeliveryStatus "Fully", AndAlso stops before the supplier cache lookup
    ''' and the result is False.
    ''' </summary>
    Public ReadOnly Property CanDeliver As Boolean
        Get
            Return (Saved = False AndAlso _
                    (DeliveryStatus <> "Fully") AndAlso _
                    (Core.DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(OrderSupplierId).Active = True))
        End Get
    End Property

    ''' <summary>
    ''' Follows the same rule as CanDeliver, but checks InvoiceStatus and the supplier found by
    ''' InvoiceSupplierId. That supplier can differ from the order supplier, so one of these flags
    ''' can be True while the other is False.
    ''' </summary>
    Public ReadOnly Property CanInvoice As Boolean
        Get
            Return (Saved = False AndAlso _
                    (InvoiceStatus <> "Fully") AndAlso _
                    (Core.DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(InvoiceSupplierId).Active = True))
        End Get
    End Property

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Kept private so that instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()
        '' Require use of Factory methods
    End Sub

    ''' <summary>
    ''' The reader must already be positioned on a row, meaning Read has returned True, as the
    ''' list's Fetch loop ensures.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader, ByVal saved As Boolean) As PurchaseOrderProcessingInfo

        ' The array order, reader first and then Boolean, must match the Child_Fetch parameters.
        ' The data portal uses these arguments to find the Child_Fetch method it calls.
        Return DataPortal.FetchChild(Of PurchaseOrderProcessingInfo)(New Object() {dr, saved})

    End Function

    ''' <summary>
    ''' Reads each column by name, so the stored procedure's result set must supply every column
    ''' named here.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal saved As Boolean)

        With edr

            ' Set first from the argument rather than from a column.
            _Saved = saved
            _Id = .GetInteger("PurchaseOrderId")
            _OrderNumber = .GetString("PurchaseOrderNumber")
            _OrderReference = .GetString("Reference")
            _TransactionDate = .GetDateTime("TransactionDate")
            _DeliveryDate = .GetDateTime("DeliveryDate")
            _OrderSupplierId = .GetInteger("OrderSupplierId")
            _InvoiceSupplierId = .GetInteger("InvoiceSupplierId")
            _Instructions = .GetString("DeliveryInstructions")
            _Notes = .GetString("Notes")
            _BaseTotal = .GetDecimal("Total")
            _Total = .GetDecimal("ForeignTotal")
            _OrderSupplierCode = .GetString("OrderSupplierCode")
            _OrderSupplierName = .GetString("OrderSupplierName")
            _InvoiceSupplierCode = .GetString("InvoiceSupplierCode")
            _InvoiceSupplierName = .GetString("InvoiceSupplierName")
            _AnalysisCodeCode = .GetString("AnalysisCodeCode")
            _AnalysisCodeDescription = .GetString("AnalysisCodeDescription")
            _ProjectCode = .GetString("ProjectCode")
            _ProjectDescription = .GetString("ProjectDescription")
            _CurrencyId = .GetInteger("CurrencyId")
            _CurrencyCode = .GetString("CurrencyCode")
            _CurrencyDescription = .GetString("CurrencyDescription")
            _DeliveryStatus = .GetString("DeliveryStatus")
            _DeliveryStockStatus = .GetString("DeliveryStockStatus")
            _InvoiceStatus = .GetString("InvoiceStatus")

        End With

    End Sub

#End Region

End Class

End Namespace
