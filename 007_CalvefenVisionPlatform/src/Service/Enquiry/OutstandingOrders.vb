' Builds a read-only list of outstanding purchase orders for a service request from one result set
' of an already open reader. OutstandingOrderInfoList.GetList passes the reader to its
' Child_Fetch, which loops over the rows and calls OutstandingOrderInfo.GetObject for each; that
' item copies columns of the current row into its registered properties. The outstanding amount is
' rounded to the decimal places of the user's default currency while loading, so the user default
' manager must be reachable whenever rows are fetched.
Imports Calvefen.Vision.Platform.Common.Extensions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports System.Text
Imports Calvefen.Vision.Platform.Common

Namespace Service.Enquiry
    <Serializable()> _
    Public Class OutstandingOrderInfo
        Inherits CalvefenReadOnlyBase(Of OutstandingOrderInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Id holds the PurchaseOrderId column, not a generic row id.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)

        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierId)

        Public ReadOnly Property SupplierId() As Integer
            Get
                Return GetProperty(_SupplierIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)

        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Total is the order value exactly as read; Outstanding below is a separate, rounded
        ''' amount taken from the service request outstanding column.
        ''' </summary>
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)

        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Private Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Outstanding)

        Public ReadOnly Property Outstanding() As Decimal
            Get
                Return GetProperty(_OutstandingProperty)
            End Get
        End Property

#End Region

#Region " Constructor "

        Private Sub New()
            'Use factory methods.
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Maps only the current row; the list's loop advances the reader.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As OutstandingOrderInfo
            Return DataPortal.FetchChild(Of OutstandingOrderInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PurchaseOrderId"))
                LoadProperty(_SupplierIdProperty, .GetInteger("SupplierId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' The type is set in code rather than read from the row, so every item in this
                ' list reports PurchaseOrder.
                LoadProperty(_TransactionTypeProperty, TransactionType.PurchaseOrder)
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                ' Rounds ServiceRequestOutstanding to the currency's decimal count with midpoints
                ' away from zero: with 2 decimals 12.345 becomes 12.35, not the 12.34 that
                ' banker's rounding would give; with 0 decimals 2.5 becomes 3.
                LoadProperty(_OutstandingProperty, Decimal.Round(.GetDecimal("ServiceRequestOutstanding"), UserDefaultManager.GetManager().CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End With
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public Class OutstandingOrderInfoList
        Inherits CalvefenReadOnlyListBase(Of OutstandingOrderInfoList, OutstandingOrderInfo)

#Region " Constructor "

        Private Sub New()
            'Do not allow new instances of this class.
        End Sub

        ''' <summary>
        ''' Reads the current result set of the service request's financial enquiry; the caller
        ''' owns the reader and its position.
        ''' </summary>
        Friend Shared Function GetList(ByVal serviceRequestId As Integer, ByVal edr As ExtendedSafeDataReader) As OutstandingOrderInfoList
            Return DataPortal.FetchChild(Of OutstandingOrderInfoList)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Both flags are relaxed only for the load: IsReadOnly must be False for Add to succeed,
        ''' and muting list-changed events avoids one notification per row; both are set back once
        ''' the result set is used up.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Consumes rows until the current result set ends without calling NextResult, so the
            ' caller must position the reader on the orders set first and move past it afterwards.
            Do While edr.Read
                Me.Add(OutstandingOrderInfo.GetObject(edr))
            Loop

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
