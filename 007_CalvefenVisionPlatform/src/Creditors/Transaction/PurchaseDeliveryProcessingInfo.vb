' Loads a read-only list of purchase deliveries awaiting processing from the
' `[cr].[getPurchaseDeliveriesForProcessing]` stored procedure. The list's fetch first flushes the
' shared detail cache and unlocks itself. It then reads the result set row by row and hands each
' positioned reader to the item factory, whose data-portal child fetch copies that row's columns
' into fields. Each item exposes those fields unchanged. Its currency format and invoicing flag
' are not stored on the item but looked up in the detail cache by stored ids each time they are
' read.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Utilities

Namespace Creditors.Transaction

    ''' <summary>
    ''' One delivery row, whose fields are set only by Child_Fetch and exposed through read-only
    ''' properties.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class PurchaseDeliveryProcessingInfo
        Inherits CalvefenReadOnlyBase(Of PurchaseDeliveryProcessingInfo)

#Region " Fields"

        Private _Id As Integer
        Private _DeliveryNumber As String
        Private _OrderNumber As String
        Private _OrderReference As String
        Private _TransactionDate As Date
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
        Private _Notes As String
        Private _CurrencyCode As String
        Private _CurrencyDescription As String
        ''' <summary>
        ''' Filled from the "Total" column, while _Total below comes from "ForeignTotal".
        ''' </summary>
        Private _BaseTotal As Decimal
        Private _Total As Decimal
        ''' <summary>
        ''' Has no public property; it serves only as the key for the currency lookup in
        ''' CurrencyDisplayFormat.
        ''' </summary>
        Private _CurrencyId As Integer

#End Region

#Region " Properties & Methods"

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property DeliveryNumber As String
            Get
                Return _DeliveryNumber
            End Get
        End Property

        Public ReadOnly Property OrderNumber As String
            Get
                Return _OrderNumber
            End Get
        End Property

        Public ReadOnly Property OrderReference As String
            Get
                Return _OrderReference
            End Get
        End Property

        Public ReadOnly Property TransactionDate As Date
            Get
                Return _TransactionDate
            End Get
        End Property

        Public ReadOnly Property OrderSupplierId As Integer
            Get
                Return _OrderSupplierId
            End Get
        End Property

        Public ReadOnly Property OrderSupplierCode As String
            Get
                Return _OrderSupplierCode
            End Get
        End Property

        Public ReadOnly Property OrderSupplierName As String
            Get
                Return _OrderSupplierName
            End Get
        End Property
        Public ReadOnly Property InvoiceSupplierId As Integer
            Get
                Return _InvoiceSupplierId
            End Get
        End Property

        Public ReadOnly Property InvoiceSupplierCode As String
            Get
                Return _InvoiceSupplierCode
            End Get
        End Property

        Public ReadOnly Property InvoiceSupplierName As String
            Get
                Return _InvoiceSupplierName
            End Get
        End Property
        Public ReadOnly Property AnalysisCodeCode As String
            Get
                Return _AnalysisCodeCode
            End Get
        End Property

        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return _AnalysisCodeDescription
            End Get
        End Property
        Public ReadOnly Property ProjectCode As String
            Get
                Return _ProjectCode
            End Get
        End Property

        Public ReadOnly Property ProjectDescription As String
            Get
                Return _ProjectDescription
            End Get
        End Property

        Public ReadOnly Property Notes As String
            Get
                Return _Notes
            End Get
        End Property

        Public ReadOnly Property CurrencyCode As String
            Get
                Return _CurrencyCode
            End Get
        End Property

        Public ReadOnly Property CurrencyDescription As String
            Get
                Return _CurrencyDescription
            End Get
        End Property

        Public ReadOnly Property BaseTotal As Decimal
            Get
                Return _BaseTotal
            End Get
        End Property

        Public ReadOnly Property Total As Decimal
            Get
                Return _Total
            End Get
        End Property

        ''' <summary>
        ''' Return the display format associated with this delivery's Currency
        ''' </summary>
        ''' <remarks>Cannot be set</remarks>
        Public ReadOnly Property CurrencyDisplayFormat As System.Globalization.NumberFormatInfo
            Get

                ' Fetches the CurrencyDetailInfo for _CurrencyId from the shared cache on every
                ' read rather than keeping a copy, so the format follows whatever the cache holds
                ' at that moment.
                Return DetailInfoCache.GetCache().GetObject(Of CurrencyDetailInfo)(Me._CurrencyId).NumberFormat

            End Get
        End Property
        ''' <summary>
        ''' The result comes from the cached SupplierDetailInfo of the invoice supplier, not the
        ''' order supplier. A delivery whose invoice supplier is inactive reports False even when
        ''' its order supplier is active.
        ''' </summary>
        Public ReadOnly Property CanInvoice As Boolean
            Get
                Return DetailInfoCache.GetCache().GetObject(Of SupplierDetailInfo)(Me.InvoiceSupplierId).Active
            End Get

        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so items can only be built through GetObject and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Friend so the list in this assembly can call it. The reader must already sit on a row.
        ''' FetchChild creates the item and runs Child_Fetch with this same reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As PurchaseDeliveryProcessingInfo
            Return Csla.DataPortal.FetchChild(Of PurchaseDeliveryProcessingInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the current row by column name and does not advance the reader. Advancing the
        ''' reader stays the list's job.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                Me._Id = .GetInteger("PurchaseDeliveryId")
                Me._DeliveryNumber = .GetString("PurchaseDeliveryNumber")
                Me._OrderNumber = .GetString("PurchaseOrderNumber")
                Me._OrderReference = .GetString("Reference")
                Me._TransactionDate = .GetDateTime("TransactionDate")
                Me._OrderSupplierId = .GetInteger("OrderSupplierId")
                Me._InvoiceSupplierId = .GetInteger("InvoiceSupplierId")
                Me._Notes = .GetString("Notes")
                ' The base-currency total is read from "Total" and the transaction-currency total
                ' from "ForeignTotal". The property names differ from the column names, so keep
                ' this pairing when adding columns.
                Me._BaseTotal = .GetDecimal("Total")
                Me._Total = .GetDecimal("ForeignTotal")
                Me._OrderSupplierCode = .GetString("OrderSupplierCode")
                Me._OrderSupplierName = .GetString("OrderSupplierName")
                Me._InvoiceSupplierCode = .GetString("InvoiceSupplierCode")
                Me._InvoiceSupplierName = .GetString("InvoiceSupplierName")
                Me._AnalysisCodeCode = .GetString("AnalysisCodeCode")
                Me._AnalysisCodeDescription = .GetString("AnalysisCodeDescription")
                Me._ProjectCode = .GetString("ProjectCode")
                Me._ProjectDescription = .GetString("ProjectDescription")
                Me._CurrencyId = .GetInteger("CurrencyId")
                Me._CurrencyCode = .GetString("CurrencyCode")
                Me._CurrencyDescription = .GetString("CurrencyDescription")

            End With

        End Sub


#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class PurchaseDeliveryProcessingInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseDeliveryProcessingInfoList, PurchaseDeliveryProcessingInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' Runs through the data portal to fill the list from the stored procedure.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            ' Clears the shared detail cache before loading, so later currency and supplier
            ' lookups by the new items do not reuse entries cached before this fetch.
            DetailInfoCache.GetCache.Flush()

            ' The list must be writable for Add to succeed. Change notifications are turned off so
            ' that adding many rows does not raise one ListChanged event per item.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cnn = Core.Data.ConnectionManager.GetCompanyManager( _
              Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = cnn.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getPurchaseDeliveriesForProcessing]"
                    ' Uses the extended timeout, because this procedure may take longer than an
                    ' ordinary command.
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Read returns False once the rows run out. An empty result set therefore
                        ' leaves the list empty but still valid.
                        Do While edr.Read

                            ' Each pass builds one item from the current row before Read moves to
                            ' the next one.
                            Me.Add(PurchaseDeliveryProcessingInfo.GetObject(edr))

                        Loop

                    End Using

                End Using

            End Using

            ' Locks the list again so callers cannot change it, and restores change notifications
            ' once loading is complete.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
