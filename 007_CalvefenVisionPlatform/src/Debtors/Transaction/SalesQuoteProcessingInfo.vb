' Holds a read-only summary of one sales quote row for quote processing, filled once from a data
' reader and not changed afterwards. Child_Fetch copies the columns of the reader's current row
' into private fields, which the properties return as they are; the Saved flag comes from the
' caller instead. The derived properties format the status name and look up the currency number
' format by the stored currency id. They also decide whether an order, delivery or invoice may be
' created from the quote, combining the quote's own state with the CanAdd check of each target
' transaction type.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports System.Globalization
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

  <Serializable()>
  Public NotInheritable Class SalesQuoteProcessingInfo
    Inherits CalvefenReadOnlyBase(Of SalesQuoteProcessingInfo)

#Region " Business Properties and Methods "

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return _Id
      End Get
    End Property
    Private _Id As Integer

    Public ReadOnly Property QuoteNumber As String
      Get
        Return _QuoteNumber
      End Get
    End Property
    Private _QuoteNumber As String

    Public ReadOnly Property QuoteReference As String
      Get
        Return _QuoteReference
      End Get
    End Property
    Private _QuoteReference As String

    Public ReadOnly Property TransactionDate As Date
      Get
        Return _TransactionDate
      End Get
    End Property
    Private _TransactionDate As Date

    Public ReadOnly Property DeliveryDate As Date
      Get
        Return _DeliveryDate
      End Get
    End Property
    Private _DeliveryDate As Date

    Public ReadOnly Property CustomerId As Integer
      Get
        Return _CustomerId
      End Get
    End Property
    Private _CustomerId As Integer

    Public ReadOnly Property CustomerCode As String
      Get
        Return _CustomerCode
      End Get
    End Property
    Private _CustomerCode As String

    Public ReadOnly Property CustomerName As String
      Get
        Return _CustomerName
      End Get
    End Property
    Private _CustomerName As String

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

    Public ReadOnly Property SalesRepresentativeCode As String
      Get
        Return _SalesRepresentativeCode
      End Get
    End Property
    Private _SalesRepresentativeCode As String

    Public ReadOnly Property SalesRepresentativeName As String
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

    Public ReadOnly Property Instructions As String
      Get
        Return _Instructions
      End Get
    End Property
    Private _Instructions As String

    Public ReadOnly Property Notes As String
      Get
        Return _Notes
      End Get
    End Property
    Private _Notes As String

    Public ReadOnly Property CurrencyCode As String
      Get
        Return _CurrencyCode
      End Get
    End Property
    Private _CurrencyCode As String

    Public ReadOnly Property CurrencyDescription As String
      Get
        Return _CurrencyDescription
      End Get
    End Property
    Private _CurrencyDescription As String

    ''' <summary>
    ''' Filled from the row's Total column, whereas the Total property is filled from ForeignTotal,
    ''' so the property names do not match their columns one to one.
    ''' </summary>
    Public ReadOnly Property BaseTotal As Decimal
      Get
        Return _BaseTotal
      End Get
    End Property
    Private _BaseTotal As Decimal

    Public ReadOnly Property Total As Decimal
      Get
        Return _Total
      End Get
    End Property
    Private _Total As Decimal

    ''' <summary>
    ''' Set from the argument passed to GetObject, not read from the row.
    ''' </summary>
    Public ReadOnly Property Saved As Boolean
      Get
        Return _Saved
      End Get
    End Property
    Private _Saved As Boolean

    Public ReadOnly Property Status As SalesQuoteStatus
      Get
        Return _Status
      End Get
    End Property
    Private _Status As SalesQuoteStatus

    ''' <summary>
    ''' The g specifier yields the enum member name, or its number if the value is undefined, which
    ''' the ToFriendlyName extension then turns into a display form.
    ''' </summary>
    Public ReadOnly Property StatusName As String
      Get
        Return Status.ToString("g").ToFriendlyName
      End Get
    End Property

    ''' <summary>
    ''' Looked up in the shared detail cache on every read, keyed by the currency id stored at fetch
    ''' time.
    ''' </summary>
    Public ReadOnly Property CurrencyDisplayFormat As NumberFormatInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of CurrencyDetailInfo)(_CurrencyId).NumberFormat
      End Get
    End Property

    ''' <summary>
    ''' True only when the quote itself qualifies and the sales order type's CanAdd check passes;
    ''' CanDeliver and CanInvoice follow the same pattern for their own transaction types.
    ''' </summary>
    Public ReadOnly Property CanOrder As Boolean
      Get
        Return CanCreateTransaction AndAlso CalvefenTransactionBase(Of SalesOrder, SalesOrderLineList, SalesOrderLine).CanAdd()
      End Get
    End Property

    Public ReadOnly Property CanDeliver As Boolean
      Get
        Return CanCreateTransaction AndAlso CalvefenTransactionBase(Of SalesDelivery, SalesDeliveryLineList, SalesDeliveryLine).CanAdd()
      End Get
    End Property

    Public ReadOnly Property CanInvoice As Boolean
      Get
        Return CanCreateTransaction AndAlso CalvefenTransactionBase(Of SalesInvoice, SalesInvoiceLineList, SalesInvoiceLine).CanAdd()
      End Get
    End Property

    ''' <summary>
    ''' All three conditions must hold: the quote is unsaved, it is accepted, and its customer is
    ''' active. For example, an accepted quote with Saved True gives False. AndAlso short-circuits,
    ''' so the customer cache lookup happens only when the first two checks pass.
    ''' </summary>
    Private ReadOnly Property CanCreateTransaction As Boolean
      Get
        Return Not Saved AndAlso Status = SalesQuoteStatus.Accepted AndAlso DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(CustomerId).Active
      End Get
    End Property

    ''' <summary>
    ''' Kept only for the currency format lookup; no property exposes it.
    ''' </summary>
    Private _CurrencyId As Integer

#End Region

#Region " Factory Methods "

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Reads only the reader's current row; the caller advances the reader and calls this once per
    ''' record.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, saved As Boolean) As SalesQuoteProcessingInfo
      Return DataPortal.FetchChild(Of SalesQuoteProcessingInfo)(dr, saved)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal saved As Boolean)
      With edr
        _Saved = saved
        ' Column names must match the result set exactly; the customer code and name come from the
        ' OrderCustomer columns.
        _Id = .GetInteger("SalesQuoteId")
        _QuoteNumber = .GetString("SalesQuoteNumber")
        _QuoteReference = .GetString("Reference")
        _TransactionDate = .GetDateTime("TransactionDate")
        _DeliveryDate = .GetDateTime("DeliveryDate")
        _CustomerId = .GetInteger("CustomerId")
        _Instructions = .GetString("DeliveryInstructions")
        _Notes = .GetString("Notes")
        _BaseTotal = .GetDecimal("Total")
        _Total = .GetDecimal("ForeignTotal")
        _CustomerCode = .GetString("OrderCustomerCode")
        _CustomerName = .GetString("OrderCustomerName")
        _AnalysisCodeCode = .GetString("AnalysisCodeCode")
        _AnalysisCodeDescription = .GetString("AnalysisCodeDescription")
        _SalesRepresentativeCode = .GetString("SalesRepresentativeCode")
        _SalesRepresentativeName = .GetString("SalesRepresentativeName")
        _ProjectCode = .GetString("ProjectCode")
        _ProjectDescription = .GetString("ProjectDescription")
        _CurrencyId = .GetInteger("CurrencyId")
        _CurrencyCode = .GetString("CurrencyCode")
        _CurrencyDescription = .GetString("CurrencyDescription")
        ' The status id column becomes a SalesQuoteStatus value, which drives StatusName and the
        ' Accepted check in CanCreateTransaction.
        _Status = .GetEnum(Of SalesQuoteStatus)("SalesQuoteStatusId")
      End With
    End Sub

#End Region

  End Class
End Namespace
