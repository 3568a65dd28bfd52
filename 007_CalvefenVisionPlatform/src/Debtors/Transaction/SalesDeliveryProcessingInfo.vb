' Read-only rows for a sales delivery processing screen, loaded through a stored procedure. The
' list's DataPortal_Fetch flushes the shared detail cache and opens the platform connection. It
' then runs [dr].[getSalesDeliveriesForProcessing] and builds one SalesDeliveryProcessingInfo per
' row through GetObject and Child_Fetch, which copy columns into private fields.
' CurrencyDisplayFormat and CanInvoice are not stored. Each read of them looks the value up in the
' detail cache by currency id or invoice customer id. While rows are added, the list is unlocked
' and list-change events are suppressed. Both are restored afterwards.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Transaction
''' <summary>
''' Sales Delivery total ReadOnly information class 
''' </summary>
<Serializable()> _
Public NotInheritable Class SalesDeliveryProcessingInfo
    Inherits CalvefenReadOnlyBase(Of SalesDeliveryProcessingInfo)
    

#Region " Properties "

    ''' <summary>
    ''' Filled from the SalesDeliveryId column.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _Id As Integer

    ''' <summary>
    ''' Filled from the SalesDeliveryNumber column.
    ''' </summary>
    Public ReadOnly Property DeliveryNumber() As String
        Get
            Return _DeliveryNumber
        End Get
    End Property

    Private _DeliveryNumber As String

    Public ReadOnly Property OrderNumber As String
        Get
            Return _OrderNumber
        End Get
    End Property

    Private _OrderNumber As String

    ''' <summary>
    ''' Filled from the Reference column.
    ''' </summary>
    Public ReadOnly Property OrderReference As String
        Get
            Return _OrderReference
        End Get
    End Property

    Private _OrderReference As String

    Public ReadOnly Property TransactionDate As Date
        Get
            Return _TransactionDate
        End Get
    End Property

    Private _TransactionDate As Date

    Public ReadOnly Property OrderCustomerId() As Integer
        Get
            Return _OrderCustomerId
        End Get
    End Property

    Private _OrderCustomerId As Integer

    Public ReadOnly Property OrderCustomerCode() As String
        Get
            Return _OrderCustomerCode
        End Get
    End Property

    Private _OrderCustomerCode As String

    Public ReadOnly Property OrderCustomerName() As String
        Get
            Return _OrderCustomerName
        End Get
    End Property

    Private _OrderCustomerName As String

    Public ReadOnly Property DeliveryCustomerId() As Integer
        Get
            Return _DeliveryCustomerId
        End Get
    End Property

    Private _DeliveryCustomerId As Integer

    Public ReadOnly Property DeliveryCustomerCode() As String
        Get
            Return _DeliveryCustomerCode
        End Get
    End Property

    Private _DeliveryCustomerCode As String

    Public ReadOnly Property DeliveryCustomerName() As String
        Get
            Return _DeliveryCustomerName
        End Get
    End Property

    Private _DeliveryCustomerName As String

    Public ReadOnly Property InvoiceCustomerId() As Integer
        Get
            Return _InvoiceCustomerId
        End Get
    End Property

    Private _InvoiceCustomerId As Integer

    Public ReadOnly Property InvoiceCustomerCode() As String
        Get
            Return _InvoiceCustomerCode
        End Get
    End Property

    Private _InvoiceCustomerCode As String

    Public ReadOnly Property InvoiceCustomerName() As String
        Get
            Return _InvoiceCustomerName
        End Get
    End Property

    Private _InvoiceCustomerName As String

    Public ReadOnly Property AnalysisCodeCode As String
        Get
            Return _AnalysisCodeCode
        End Get
    End Property

    Private _AnalysisCodeCode As String

    Public ReadOnly Property AnalysisCodeDescription As String
        Get
            Return _AnalysisCodeDescription
        End Get
    End Property

    Private _AnalysisCodeDescription As String

    Public ReadOnly Property SalesRepresentativeCode() As String
        Get
            Return _SalesRepresentativeCode
        End Get
    End Property

    Private _SalesRepresentativeCode As String

    Public ReadOnly Property SalesRepresentativeName() As String
        Get
            Return _SalesRepresentativeName
        End Get
    End Property

    Private _SalesRepresentativeName As String

    Public ReadOnly Property ProjectCode As String
        Get
            Return _ProjectCode
        End Get
    End Property

    Private _ProjectCode As String

    Public ReadOnly Property ProjectDescription As String
        Get
            Return _ProjectDescription
        End Get
    End Property

    Private _ProjectDescription As String

    Public ReadOnly Property Notes As String
        Get
            Return _Notes
        End Get
    End Property

    Private _Notes As String

    Public ReadOnly Property CurrencyCode() As String
        Get
            Return _CurrencyCode
        End Get
    End Property

    Private _CurrencyCode As String

    Public ReadOnly Property CurrencyDescription() As String
        Get
            Return _CurrencyDescription
        End Get
    End Property

    Private _CurrencyDescription As String

    ''' <summary>
    ''' Filled from the Total column, while Total below comes from ForeignTotal. The names are
    ''' crossed relative to the columns.
    ''' </summary>
    Public ReadOnly Property BaseTotal() As Decimal
        Get
            Return _BaseTotal
        End Get
    End Property

    Private _BaseTotal As Decimal

    ''' <summary>
    ''' Filled from the ForeignTotal column.
    ''' </summary>
    Public ReadOnly Property Total() As Decimal
        Get
            Return _Total
        End Get
    End Property
    Private _Total As Decimal

    Public ReadOnly Property CurrencyDisplayFormat As Globalization.NumberFormatInfo
        Get
            ' Looked up on every read rather than at fetch time, so the format reflects the cache
            ' contents at that moment.
            Return (DetailInfoCache.GetCache.GetObject(Of CurrencyDetailInfo)(_CurrencyId).NumberFormat)
        End Get
    End Property

    ''' <summary>
    ''' Has no public property. It serves only as the key for the currency format lookup.
    ''' </summary>
    Private _CurrencyId As Integer

    Public ReadOnly Property CanInvoice As Boolean
        Get
            ' True only when the invoice customer's cached record is active. Like the currency
            ' format, it is evaluated on each read.
            Return (DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(InvoiceCustomerId).Active)
        End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private Constructor to enforce factory methods
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Wraps the row the reader is currently on. The caller must already have advanced the reader
    ''' with Read.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As SalesDeliveryProcessingInfo

        Return (DataPortal.FetchChild(Of SalesDeliveryProcessingInfo)(dr))

    End Function

#End Region

#Region " Child Data Access "

    ''' <summary>
    ''' Load our values from the datareader
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        ' Column names must match the stored procedure's result set. A missing column fails here,
        ' not at first use.
        With edr

            _Id = .GetInteger("SalesDeliveryId")
            _DeliveryNumber = .GetString("SalesDeliveryNumber")
            _OrderNumber = .GetString("SalesOrderNumber")
            _OrderReference = .GetString("Reference")
            _TransactionDate = .GetDateTime("TransactionDate")

            ' Ids are stored alongside codes and names from the same row, so display does not need
            ' further lookups for these fields.
            _OrderCustomerId = .GetInteger("OrderCustomerId")
            _DeliveryCustomerId = .GetInteger("DeliveryCustomerId")
            _InvoiceCustomerId = .GetInteger("InvoiceCustomerId")
            _Notes = .GetString("Notes")

            ' The delivery's base total and foreign-currency total are both taken from the row
            ' rather than calculated.
            _BaseTotal = .GetDecimal("Total")
            _Total = .GetDecimal("ForeignTotal")

            _OrderCustomerCode = .GetString("OrderCustomerCode")
            _OrderCustomerName = .GetString("OrderCustomerName")
            _DeliveryCustomerCode = .GetString("DeliveryCustomerCode")
            _DeliveryCustomerName = .GetString("DeliveryCustomerName")
            _InvoiceCustomerCode = .GetString("InvoiceCustomerCode")
            _InvoiceCustomerName = .GetString("InvoiceCustomerName")

            _AnalysisCodeCode = .GetString("AnalysisCodeCode")
            _AnalysisCodeDescription = .GetString("AnalysisCodeDescription")

            _SalesRepresentativeCode = .GetString("SalesRepresentativeCode")
            _SalesRepresentativeName = .GetString("SalesRepresentativeName")

            _ProjectCode = .GetString("ProjectCode")
            _ProjectDescription = .GetString("ProjectDescription")

            ' Only the currency id, code and description are copied. The number format is resolved
            ' later through CurrencyDisplayFormat.
            _CurrencyId = .GetInteger("CurrencyId")
            _CurrencyCode = .GetString("CurrencyCode")
            _CurrencyDescription = .GetString("CurrencyDescription")

        End With

    End Sub

#End Region

End Class

''' <summary>
''' Info List for Sales Delivery values in the Sales Delivery Processing Screen
''' </summary>
<Serializable()> _
Public NotInheritable Class SalesDeliveryProcessingInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesDeliveryProcessingInfoList, SalesDeliveryProcessingInfo)


#Region " Constructors "

    ''' <summary>
    ''' Public Constructor
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads our object from the db layer
    ''' </summary>
    Private Sub DataPortal_Fetch()

        'Flush the cache to prevent date for modifed companies conflicting
        DetailInfoCache.GetCache.Flush()

        ' The list must be writable for Add to succeed during loading.
        Me.IsReadOnly = False

        ' Suppressing events stops bound controls from reacting to every added row.
        RaiseListChangedEvents = False

        ' Connects using the platform connection type.
        Using db = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cm As SqlClient.SqlCommand = db.Connection.CreateCommand

                cm.CommandType = CommandType.StoredProcedure

                cm.CommandText = "[dr].[getSalesDeliveriesForProcessing]"
                ' The extended timeout gives the procedure longer than the default command timeout
                ' to return its rows.
                cm.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)

                    ' Each row becomes one item in procedure order. An empty result leaves an
                    ' empty list.
                    While dr.Read

                        Me.Add(SalesDeliveryProcessingInfo.GetObject(dr))

                    End While
                End Using
            End Using

        End Using

        ' The list is locked again once loading finishes, so callers cannot add or remove items.
        Me.IsReadOnly = True

        ' Events are switched back on only after every row has been added.
        RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
