Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports System.Globalization

Namespace Debtors.Transaction

#Region " Business Object "

    ''' <summary>
    ''' Read-only row for the sales order processing lists. Every field is set once in Child_Fetch.
    ''' The exception is CanFullyPick, which RefreshCanFullyPick can reload.
    ''' </summary>
    <Serializable()> Public NotInheritable Class SalesOrderProcessingInfo : Inherits CalvefenReadOnlyBase(Of SalesOrderProcessingInfo)

#Region " Property Declarations "

        ''' <summary>
        ''' Filled from the SalesOrderId column. RefreshCanFullyPick writes this value into its
        ''' query, so it has to identify the order for the [dr].[CanFullyPick] function.
        ''' </summary>
        Private _Id As Integer
        Private _OrderNumber As String
        Private _OrderReference As String
        Private _TransactionDate As Date
        Private _DeliveryDate As Date
        Private _OrderCustomerId As Integer
        Private _OrderCustomerCode As String
        Private _OrderCustomerName As String
        ''' <summary>
        ''' CanPick and CanDeliver use this id to fetch the delivery customer from DetailInfoCache
        ''' and check its Active flag.
        ''' </summary>
        Private _DeliveryCustomerId As Integer
        Private _DeliveryCustomerCode As String
        Private _DeliveryCustomerName As String
        ''' <summary>
        ''' CanInvoice uses this id for its Active check, so an inactive invoice customer blocks
        ''' invoicing even when the delivery customer is active.
        ''' </summary>
        Private _InvoiceCustomerId As Integer
        Private _InvoiceCustomerCode As String
        Private _InvoiceCustomerName As String
        Private _AnalysisCodeCode As String
        Private _AnalysisCodeDescription As String
        Private _SalesRepresentativeCode As String
        Private _SalesRepresentativeName As String
        Private _ProjectCode As String
        Private _ProjectDescription As String
        Private _DeliveryMethodCode As String
        Private _DeliveryMethodDescription As String
        ''' <summary>
        ''' Holds the cut-off time of day as a Date on the day of fetch. It stays Nothing when the
        ''' column is null.
        ''' </summary>
        Private _DeliveryMethodCutOffTime As Nullable(Of Date)
        Private _Instructions As String
        Private _Notes As String
        Private _CurrencyCode As String
        Private _CurrencyDescription As String
        Private _BaseTotal As Decimal
        Private _Total As Decimal
        ''' <summary>
        ''' The four status strings are only ever compared with the literal "Fully". Any other
        ''' value, including Nothing, counts as not fully done and leaves the matching action open.
        ''' </summary>
        Private _PickingStatus As String
        Private _DeliveryStatus As String
        Private _DeliveryStockStatus As String
        Private _InvoiceStatus As String
        Private _HasPriorityLine As Boolean
        ''' <summary>
        ''' This is the only field that can change after Child_Fetch. It changes in
        ''' RefreshCanFullyPick, which also raises PropertyChanged.
        ''' </summary>
        Private _CanFullyPick As Boolean
        ''' <summary>
        ''' This comes from the caller's flag, not from a column. When it is True, CanPick,
        ''' CanDeliver and CanInvoice all return False, whatever the statuses are.
        ''' </summary>
        Private _Saved As Boolean

        ''' <summary>
        ''' Used only to look up the currency's number format.
        ''' </summary>
        Private _CurrencyId As Integer

#End Region

#Region " Properties "

        ''' <summary>
        ''' Overrides the base class Id, so the base type sees the sales order id as this object's
        ''' identity.
        ''' </summary>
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

        Public ReadOnly Property OrderCustomerId() As Integer
            Get
                Return _OrderCustomerId
            End Get
        End Property

        Public ReadOnly Property OrderCustomerCode() As String
            Get
                Return _OrderCustomerCode
            End Get
        End Property

        Public ReadOnly Property OrderCustomerName() As String
            Get
                Return _OrderCustomerName
            End Get
        End Property

        Public ReadOnly Property DeliveryCustomerId() As Integer
            Get
                Return _DeliveryCustomerId
            End Get
        End Property

        Public ReadOnly Property DeliveryCustomerCode() As String
            Get
                Return _DeliveryCustomerCode
            End Get
        End Property

        Public ReadOnly Property DeliveryCustomerName() As String
            Get
                Return _DeliveryCustomerName
            End Get
        End Property

        Public ReadOnly Property InvoiceCustomerId() As Integer
            Get
                Return _InvoiceCustomerId
            End Get
        End Property

        Public ReadOnly Property InvoiceCustomerCode() As String
            Get
                Return _InvoiceCustomerCode
            End Get
        End Property

        Public ReadOnly Property InvoiceCustomerName() As String
            Get
                Return _InvoiceCustomerName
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

        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return _SalesRepresentativeCode
            End Get
        End Property

        Public ReadOnly Property SalesRepresentativeName() As String
            Get
                Return _SalesRepresentativeName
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

        Public ReadOnly Property DeliveryMethodCode() As String
            Get
                Return _DeliveryMethodCode
            End Get
        End Property

        Public ReadOnly Property DeliveryMethodDescription() As String
            Get
                Return _DeliveryMethodDescription
            End Get
        End Property

        Public ReadOnly Property DeliveryMethodCutOffTime() As Nullable(Of Date)
            Get
                Return _DeliveryMethodCutOffTime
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

        ''' <summary>
        ''' Filled from the "Total" column. Total below is filled from "ForeignTotal", so the
        ''' property names do not match the column names.
        ''' </summary>
        Public ReadOnly Property BaseTotal() As Decimal
            Get
                Return Me._BaseTotal
            End Get
        End Property

        Public ReadOnly Property Total() As Decimal
            Get
                Return Me._Total
            End Get
        End Property

        Public ReadOnly Property PickingStatus() As String
            Get
                Return _PickingStatus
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

        Public ReadOnly Property HasPriorityLine() As Boolean
            Get
                Return _HasPriorityLine
            End Get
        End Property

        Public ReadOnly Property CanFullyPick() As Boolean
            Get
                Return Me._CanFullyPick
            End Get
        End Property

        Public ReadOnly Property Saved() As Boolean
            Get
                Return _Saved
            End Get
        End Property

        ''' <summary>
        ''' No value is stored here. The lookup uses _CurrencyId, which Child_Fetch sets, so reading
        ''' this before a fetch would look up currency id 0.
        ''' </summary>
        Public ReadOnly Property CurrencyDisplayFormat As NumberFormatInfo
            Get
                ' Looked up in the cache on every read. Use it to format Total in the order's own
                ' currency.
                Return DetailInfoCache.GetCache().GetObject(Of CurrencyDetailInfo)(_CurrencyId).NumberFormat
            End Get
        End Property

        ''' <summary>
        ''' AndAlso short-circuits from left to right. If Saved is True, it returns False without
        ''' reading the licence or the cache. If PickingStatus is "Fully", the customer is never
        ''' fetched from the cache.
        ''' </summary>
        Public ReadOnly Property CanPick() As Boolean
            Get
                ' Picking needs all four conditions: the order is not saved, picking is not
                ' "Fully", the licence has inventory ledger maintenance, and the delivery customer
                ' is active. A status of Nothing compares as not equal to "Fully".
                Return (Not Saved AndAlso PickingStatus <> "Fully" AndAlso
                    Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance _
                    AndAlso DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.DeliveryCustomerId).Active)
            End Get
        End Property

        ''' <summary>
        ''' Each call does a fresh cache lookup for the delivery customer, so a change to that
        ''' customer's Active flag shows up on the next read without refetching the row.
        ''' </summary>
        Public ReadOnly Property CanDeliver() As Boolean
            Get
                ' Unlike CanPick, there is no licence check here.
                Return (Not Saved AndAlso DeliveryStatus <> "Fully" AndAlso DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.DeliveryCustomerId).Active)
            End Get
        End Property

        ''' <summary>
        ''' The order of checks matches CanDeliver. The cache is only consulted once the order is
        ''' unsaved and InvoiceStatus is not "Fully".
        ''' </summary>
        Public ReadOnly Property CanInvoice() As Boolean
            Get
                ' This checks the invoice customer, not the delivery customer.
                Return (Not Saved AndAlso InvoiceStatus <> "Fully" AndAlso DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.InvoiceCustomerId).Active)
            End Get
        End Property

#End Region
        ''' <summary>
        ''' Reloads only this order's flag from the database, one query per call. Refreshing a whole
        ''' list costs one round trip per row.
        ''' </summary>
        Public Sub RefreshCanFullyPick()
            ' The old flag is read before the overwrite, so the comparison below can tell whether
            ' the database result actually changed it.
            Dim oldValue As Boolean = CanFullyPick
            ' The integer Id is formatted straight into the query text. For example, Id 42 gives
            ' "SELECT CanFullyPick FROM [dr].[CanFullyPick](42)", and the single scalar result is
            ' read as a Boolean.
            _CanFullyPick = ScalarCommand.Execute(Of Boolean)(String.Format("SELECT CanFullyPick FROM [dr].[CanFullyPick]({0})", Id))

            ' Only a real change raises PropertyChanged, so bound views are not notified
            ' needlessly.
            If oldValue <> CanFullyPick Then
                ' The name string has to match the CanFullyPick property name exactly, or bound
                ' views will not refresh that column.
                OnPropertyChanged("CanFullyPick")
            End If
        End Sub
#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is private, so instances come only through GetObject and the CSLA data
        ''' portal, which fills every field in Child_Fetch.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Called by list code in the same assembly, once per row, with the reader already on that
        ''' row. FetchChild forwards dr and saved, in that order, to the Child_Fetch overload whose
        ''' parameters match.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader, saved As Boolean) As SalesOrderProcessingInfo
            Return DataPortal.FetchChild(Of SalesOrderProcessingInfo)(dr, saved)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The data portal calls this with the arguments given to GetObject. Every column named
        ''' below must be in the reader's result set, because each value is read by name from the
        ''' current row.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, saved As Boolean)
            With edr
                ' Saved comes from the list's fetch flag, not from the reader.
                Me._Saved = saved
                ' The id is read first among the columns. Everything else on the row belongs to
                ' this order, and later refreshes query by this value.
                Me._Id = .GetInteger("SalesOrderId")
                Me._OrderNumber = .GetString("SalesOrderNumber")
                Me._OrderReference = .GetString("Reference")
                Me._TransactionDate = .GetDateTime("TransactionDate")
                Me._DeliveryDate = .GetDateTime("DeliveryDate")

                ' The three customer ids are stored separately from their codes and names, because
                ' the Can* properties look customers up in the cache by id.
                Me._OrderCustomerId = .GetInteger("OrderCustomerId")
                Me._DeliveryCustomerId = .GetInteger("DeliveryCustomerId")
                Me._InvoiceCustomerId = .GetInteger("InvoiceCustomerId")

                Me._Instructions = .GetString("DeliveryInstructions")
                Me._Notes = .GetString("Notes")
                ' BaseTotal is read from "Total" and Total from "ForeignTotal". Swapping these two
                ' lines would silently swap the amounts shown in the lists.
                Me._BaseTotal = .GetDecimal("Total")
                ' "Total" holds the base amount and "ForeignTotal" the order currency amount.
                Me._Total = .GetDecimal("ForeignTotal")

                Me._OrderCustomerCode = .GetString("OrderCustomerCode")
                Me._OrderCustomerName = .GetString("OrderCustomerName")
                Me._DeliveryCustomerCode = .GetString("DeliveryCustomerCode")
                Me._DeliveryCustomerName = .GetString("DeliveryCustomerName")
                Me._InvoiceCustomerCode = .GetString("InvoiceCustomerCode")
                Me._InvoiceCustomerName = .GetString("InvoiceCustomerName")
                Me._AnalysisCodeCode = .GetString("AnalysisCodeCode")
                Me._AnalysisCodeDescription = .GetString("AnalysisCodeDescription")
                Me._SalesRepresentativeCode = .GetString("SalesRepresentativeCode")
                Me._SalesRepresentativeName = .GetString("SalesRepresentativeName")
                Me._ProjectCode = .GetString("ProjectCode")
                Me._ProjectDescription = .GetString("ProjectDescription")
                ' Only this id is needed for formatting. CurrencyCode and CurrencyDescription are
                ' kept for display, but CurrencyDisplayFormat ignores them.
                Me._CurrencyId = .GetInteger("CurrencyId")
                Me._CurrencyCode = .GetString("CurrencyCode")
                Me._CurrencyDescription = .GetString("CurrencyDescription")

                Me._DeliveryMethodCode = .GetString("DeliveryMethodCode")
                Me._DeliveryMethodDescription = .GetString("DeliveryMethodDescription")
                ' The time span is added to today's date to give a Date value. A list kept open
                ' past midnight still shows the earlier day.
                If edr.GetNullableTimeSpan("DeliveryMethodCutOffTime").HasValue Then
                    ' The nullable time span is read twice, once for the null test and once for
                    ' the value. For example, a cut-off of 16:30:00 becomes today's date at 16:30.
                    ' A null column takes no branch, so the field keeps its default of Nothing.
                    Me._DeliveryMethodCutOffTime = Date.Today.Add(edr.GetNullableTimeSpan("DeliveryMethodCutOffTime").GetValueOrDefault)
                End If


                ' These statuses drive CanPick, CanDeliver and CanInvoice, so whatever text the
                ' query returns for a finished stage must be exactly "Fully".
                Me._PickingStatus = .GetString("PickingStatus")
                Me._DeliveryStatus = .GetString("DeliveryStatus")
                Me._DeliveryStockStatus = .GetString("DeliveryStockStatus")
                Me._InvoiceStatus = .GetString("InvoiceStatus")
                ' HasPriorityLine is only stored and exposed. No rule in this class depends on it.
                Me._HasPriorityLine = .GetBoolean("HasPriorityLine")
                ' This value can go stale after picking; RefreshCanFullyPick updates it.
                Me._CanFullyPick = .GetBoolean("CanFullyPick")
            End With
        End Sub

#End Region

    End Class

#End Region

End Namespace
