' Builds a read-only list of posted invoice and credit lines for one product over a date range. It
' draws on four pairs of line and header views: sales invoices, sales credits, purchase invoices
' and purchase credits. GetList hands a ProductTransactionViewCriteria to the CSLA data portal,
' which calls DataPortal_Fetch with it. The fetch runs one query per document kind on a single
' command and connection, tags each row with its TransactionType and appends it, so sales invoice
' rows come first and purchase credit rows last. The StructuredProduct flag switches every query
' from matching the line's own product to matching products that belong to a structured product.
Option Strict On
Option Explicit On
Option Infer Off

Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Enquiry

  ''' <summary>
  ''' Serializable so the data portal can carry the filled list back to the caller.
  ''' </summary>
  <Serializable()> _
Public Class InvoiceLineInfoList
  Inherits CalvefenReadOnlyListBase(Of InvoiceLineInfoList, InvoiceLineInfo)

#Region " Business Methods "

#End Region

#Region " Authorisation Rules "


#End Region

#Region " Factory Methods "

    Friend Shared Function GetList(ByVal accountId As Integer, _
      ByVal startDate As Date, ByVal endDate As Date, Optional ByVal StructuredProduct As Boolean = False) As InvoiceLineInfoList

        Return DataPortal.Fetch(Of InvoiceLineInfoList)( _
          New ProductTransactionViewCriteria(startDate, endDate, accountId, StructuredProduct))
    End Function

    ''' <summary>
    ''' Private so instances come only through GetList and the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " DataPortal Hooks "

    ''' <summary>
    ''' Fills the list with four queries run in a fixed order on one command: sales invoice lines,
    ''' sales credit lines, purchase invoice lines, then purchase credit lines. Each query joins a
    ''' line view to its header view on the document id. It keeps only rows whose header is posted
    ''' and whose TransactionDate lies within the criteria's dates, both ends included. Nothing is
    ''' de-duplicated, so the list is simply the four result sets one after another.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)

        ' The list is read-only to callers, so it is unlocked for Add and list-change events are
        ' muted while rows load; both are restored at the end.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        ' One platform connection and one command serve all four queries; both are disposed when
        ' the fetch ends, including when an exception is thrown.
        Using cn As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand

                cmd.CommandType = CommandType.Text

                ' Sales Transactions
                If (criteria.StructuredProduct) Then
                    ' Structured-product form: a third join to [ic].[Product] on ProductId lets
                    ' the filter test the product's StructuredProductId. Every line whose product
                    ' belongs to that structured product is returned. For example, with a value of
                    ' 42, lines for any product row whose StructuredProductId is 42 qualify, and
                    ' only L and H columns are selected.
                    cmd.CommandText = String.Format("SELECT L.*, H.* " & _
                      "  FROM {0} L " & _
                      " INNER JOIN {1} H " & _
                      "    ON L.{2} = H.{3} " & _
                      " INNER JOIN {7} P " & _
                      "    ON P.{8} = L.{9} " & _
                      " WHERE P.{4} = @ProductId " & _
                      "   AND H.{5} >= @StartDate " & _
                      "   AND H.{5} <= @EndDate " & _
                      "   AND H.{6} = 1", _
                        "[dr].[SalesInvoiceLineExpanded]", _
                        "[dr].[SalesInvoiceExpanded]", _
                        "SalesInvoiceId", _
                        "SalesInvoiceId", _
                        "StructuredProductId", _
                        "TransactionDate", _
                        "IsPosted", _
                        "[ic].[Product]", _
                        "ProductId", _
                        "ProductId")
                Else
                    ' Plain form: lines are matched directly on their own ProductId, and
                    ' H.IsPosted = 1 drops unposted documents.
                    cmd.CommandText = String.Format("SELECT L.*, H.* " & _
                      "  FROM {0} L " & _
                      " INNER JOIN {1} H " & _
                      "    ON L.{2} = H.{3} " & _
                      " WHERE L.{4} = @ProductId " & _
                      "   AND H.{5} >= @StartDate " & _
                      "   AND H.{5} <= @EndDate " & _
                      "   AND H.{6} = 1", _
                        "[dr].[SalesInvoiceLineExpanded]", _
                        "[dr].[SalesInvoiceExpanded]", _
                        "SalesInvoiceId", _
                        "SalesInvoiceId", _
                        "ProductId", _
                        "TransactionDate", _
                        "IsPosted")
                End If

                ' Parameters are added once and stay on the command for all four queries, since
                ' later steps only replace CommandText. The criteria's AccountId is the value
                ' bound to @ProductId.
                cmd.Parameters.AddWithValue("@ProductId", criteria.AccountId)
                cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                ' Each reader is disposed before the next ExecuteReader, because a SqlConnection
                ' allows only one open reader at a time unless multiple active result sets are
                ' enabled. Every row here becomes an InvoiceLineInfo tagged SalesInvoice.
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                    While dr.Read
                        ' Get records
                        Me.Add(InvoiceLineInfo.GetObject(dr, TransactionType.SalesInvoice))
                    End While
                End Using

                ' Same shape as the sales invoice pair, pointed at the sales credit line and
                ' header views joined on SalesCreditId.
                If (criteria.StructuredProduct) Then
                    cmd.CommandText = String.Format("SELECT L.*, H.* " & _
                      "  FROM {0} L " & _
                      " INNER JOIN {1} H " & _
                      "    ON L.{2} = H.{3} " & _
                      " INNER JOIN {7} P " & _
                      "    ON P.{8} = L.{9} " & _
                      " WHERE P.{4} = @ProductId " & _
                      "   AND H.{5} >= @StartDate " & _
                      "   AND H.{5} <= @EndDate " & _
                      "   AND H.{6} = 1", _
                        "[dr].[SalesCreditLineExpanded]", _
                        "[dr].[SalesCreditExpanded]", _
                        "SalesCreditId", _
                        "SalesCreditId", _
                        "StructuredProductId", _
                        "TransactionDate", _
                        "IsPosted", _
                        "[ic].[Product]", _
                        "ProductId", _
                        "ProductId")
                Else
                    cmd.CommandText = String.Format("SELECT L.*, H.* " & _
                      "  FROM {0} L " & _
                      " INNER JOIN {1} H " & _
                      "    ON L.{2} = H.{3} " & _
                      " WHERE L.{4} = @ProductId " & _
                      "   AND H.{5} >= @StartDate " & _
                      "   AND H.{5} <= @EndDate " & _
                      "   AND H.{6} = 1", _
                        "[dr].[SalesCreditLineExpanded]", _
                        "[dr].[SalesCreditExpanded]", _
                        "SalesCreditId", _
                        "SalesCreditId", _
                        "ProductId", _
                        "TransactionDate", _
                        "IsPosted")
                End If
                
                ' Rows from this query are tagged SalesCredit, so callers can tell credits from
                ' invoices in the combined list.
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                    While dr.Read
                        ' Get records
                        Me.Add(InvoiceLineInfo.GetObject(dr, TransactionType.SalesCredit))
                    End While
                End Using

              ' The purchase side uses the [cr] views joined on PurchaseInvoiceId; its filters
              ' match the sales queries.
              If (criteria.StructuredProduct) Then
                cmd.CommandText = String.Format("SELECT L.*, H.* " &
                      "  FROM {0} L " &
                      " INNER JOIN {1} H " &
                      "    ON L.{2} = H.{3} " &
                      " INNER JOIN {7} P " & _
                      "    ON P.{8} = L.{9} " & _
                      " WHERE P.{4} = @ProductId " &
                      "   AND H.{5} >= @StartDate " &
                      "   AND H.{5} <= @EndDate " &
                      "   AND H.{6} = 1",
                        "[cr].[PurchaseInvoiceLineExpanded]",
                        "[cr].[PurchaseInvoiceExpanded]",
                        "PurchaseInvoiceId",
                        "PurchaseInvoiceId",
                        "StructuredProductId",
                        "TransactionDate",
                        "IsPosted",
                        "[ic].[Product]",
                        "ProductId",
                        "ProductId")
              Else
                cmd.CommandText = String.Format("SELECT L.*, H.* " &
                      "  FROM {0} L " &
                      " INNER JOIN {1} H " &
                      "    ON L.{2} = H.{3} " &
                      " WHERE L.{4} = @ProductId " &
                      "   AND H.{5} >= @StartDate " &
                      "   AND H.{5} <= @EndDate " &
                      "   AND H.{6} = 1",
                        "[cr].[PurchaseInvoiceLineExpanded]",
                        "[cr].[PurchaseInvoiceExpanded]",
                        "PurchaseInvoiceId",
                        "PurchaseInvoiceId",
                        "ProductId",
                        "TransactionDate",
                        "IsPosted")
              End If

              ' Rows tagged PurchaseInvoice follow all sales rows in the list.
              Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                While dr.Read
                  ' Get records
                  Me.Add(InvoiceLineInfo.GetObject(dr, TransactionType.PurchaseInvoice))
                End While
              End Using

              ' The last pair targets the purchase credit views joined on PurchaseCreditId.
              If (criteria.StructuredProduct) Then
                cmd.CommandText = String.Format("SELECT L.*, H.* " &
                      "  FROM {0} L " &
                      " INNER JOIN {1} H " &
                      "    ON L.{2} = H.{3} " &
                      " INNER JOIN {7} P " & _
                      "    ON P.{8} = L.{9} " & _
                      " WHERE P.{4} = @ProductId " &
                      "   AND H.{5} >= @StartDate " &
                      "   AND H.{5} <= @EndDate " &
                      "   AND H.{6} = 1",
                        "[cr].[PurchaseCreditLineExpanded]",
                        "[cr].[PurchaseCreditExpanded]",
                        "PurchaseCreditId",
                        "PurchaseCreditId",
                        "StructuredProductId",
                        "TransactionDate",
                        "IsPosted",
                        "[ic].[Product]",
                        "ProductId",
                        "ProductId")
              Else
                cmd.CommandText = String.Format("SELECT L.*, H.* " &
                      "  FROM {0} L " &
                      " INNER JOIN {1} H " &
                      "    ON L.{2} = H.{3} " &
                      " WHERE L.{4} = @ProductId " &
                      "   AND H.{5} >= @StartDate " &
                      "   AND H.{5} <= @EndDate " &
                      "   AND H.{6} = 1",
                        "[cr].[PurchaseCreditLineExpanded]",
                        "[cr].[PurchaseCreditExpanded]",
                        "PurchaseCreditId",
                        "PurchaseCreditId",
                        "ProductId",
                        "TransactionDate",
                        "IsPosted")
              End If
              
              ' Purchase credit rows are appended last; when all four queries return nothing, the
              ' list stays empty.
              Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                While dr.Read
                  ' Get records
                  Me.Add(InvoiceLineInfo.GetObject(dr, TransactionType.PurchaseCredit))
                End While
              End Using

            End Using
        End Using

        ' Locks the list again and resumes change notifications; this is reached only if every
        ' query succeeded.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

#Region " Other Methods "


#End Region

#Region " Nested Class "
    ''' <summary>
    ''' Serializable criteria carried through the data portal; its type is what selects the
    ''' DataPortal_Fetch overload. Values are fixed at construction and exposed only through
    ''' read-only properties.
    ''' </summary>
    <Serializable()> _
    Private Class ProductTransactionViewCriteria
        Inherits CriteriaBase
        ' Define the values that will define the criteria.
        Private _startDate As Date
        Private _endDate As Date
        Private _accountId As Integer
        Private _StructuredProduct As Boolean

        ' Define the properties to get the values.
        Public ReadOnly Property StartDate() As Date
            Get
                Return _startDate
            End Get
        End Property
        Public ReadOnly Property EndDate() As Date
            Get
                Return _endDate
            End Get
        End Property
        Public ReadOnly Property AccountId() As Integer
            Get
                Return _accountId
            End Get
        End Property
        Public ReadOnly Property StructuredProduct() As Boolean
            Get
                Return _StructuredProduct
            End Get
        End Property


        ''' <summary>
        ''' StructuredProduct defaults to False, which selects the plain ProductId match in every
        ''' query.
        ''' </summary>
        Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer, Optional ByVal StructuredProduct As Boolean = False)
            ' When creating the criteria, populate it with the arguments.
            _startDate = startDate
            _endDate = endDate
            _accountId = accountId
            _StructuredProduct = StructuredProduct
        End Sub
    End Class
#End Region

End Class
End Namespace
