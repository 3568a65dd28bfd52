Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry

  ''' <summary>
  ''' Read-only list of posted stock movements for one product. It combines sales deliveries, sales
  ''' returns, purchase deliveries and purchase returns. Rows are appended query by query, so the
  ''' list holds all deliveries first, then sales returns, purchase deliveries and purchase returns.
  ''' Each group keeps whatever order the database returns, and each row carries its TransactionType
  ''' to tell the groups apart.
  ''' </summary>
  <Serializable()> _
  Public Class SalesDeliveryLineInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of SalesDeliveryLineInfoList, SalesDeliveryLineInfo)

#Region " Criteria "

    ''' <summary>
    ''' Passed through the data portal to select the matching DataPortal_Fetch overload, so it must
    ''' stay serializable.
    ''' </summary>
    <Serializable()> _
    Private Class ProductTransactionViewCriteria
      Inherits CriteriaBase

      ''' <summary>
      ''' The four fields are assigned only by the constructor and exposed through read-only
      ''' properties, so a criteria object cannot change once it has been handed to the data portal.
      ''' </summary>
      Private _startDate As Date
      Private _EndDate As Date
      Private _accountId As Integer
      Private _StructuredProduct As Boolean
      Public ReadOnly Property StartDate() As Date
        Get
          Return _startDate
        End Get
      End Property

      Public ReadOnly Property EndDate() As Date
        Get
          Return _EndDate
        End Get
      End Property

      Public ReadOnly Property AccountId() As Integer
        Get
          Return _accountId
        End Get
      End Property

      ''' <summary>
      ''' Read separately before each of the four query texts is built, so all four groups always
      ''' use the same mode.
      ''' </summary>
      Public ReadOnly Property StructuredProduct() As Boolean
        Get
          Return _StructuredProduct
        End Get
      End Property

      ''' <summary>
      ''' StructuredProduct defaults to False, which matches on the line's own ProductId.
      ''' </summary>
      Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer, Optional ByVal StructuredProduct As Boolean = False)
        ' The constructor takes startDate, endDate, accountId, while GetList takes accountId,
        ' startDate, endDate. Callers must keep the positions straight, because both dates are
        ' Date and a swap would still compile.
        _startDate = startDate
        _EndDate = endDate
        _accountId = accountId
        _StructuredProduct = StructuredProduct
      End Sub
    End Class

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Friend, so only code in this assembly can build the list. GetList(42, #1/1/2024#,
    ''' #1/31/2024#) fetches posted lines for id 42 whose header dates fall from 1 to 31 January
    ''' inclusive, in plain mode unless True is passed last.
    ''' </summary>
    Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As Date, ByVal endDate As Date, Optional ByVal StructuredProduct As Boolean = False) As SalesDeliveryLineInfoList
      ' The arguments are reordered here to match the constructor's startDate, endDate, accountId
      ' order.
      Dim criteria As New ProductTransactionViewCriteria(startDate, endDate, accountId, StructuredProduct)

      ' The CSLA data portal creates an instance and calls the DataPortal_Fetch overload whose
      ' parameter type matches the criteria. The filled list, or the failure, comes back from this
      ' call.
      Return Csla.DataPortal.Fetch(Of SalesDeliveryLineInfoList)(criteria)

    End Function

    ''' <summary>
    ''' Private, so callers cannot create an empty list directly and must go through GetList. The
    ''' data portal can still reach a non-public parameterless constructor when it creates the
    ''' instance.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Runs four queries on one command and one connection. If any query throws, the exception
    ''' leaves this method and the data portal reports the failure instead of returning a list.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)
      ' The list must be writable for Add and is locked again at the end. List-changed events are
      ' off while loading so bound views are not notified once per row.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False


      ' The manager is disposed only when the outer Using ends, after all four readers are closed,
      ' so every query runs on this one connection.
      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

        ' One command serves all four queries. Only CommandText changes between them, while
        ' CommandType and the three parameters set below carry over.
        Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand

          ' Text mode is needed because each query is built as ad hoc SQL rather than naming a
          ' stored procedure.
          command.CommandType = CommandType.Text

          ' Structured mode joins [ic].[Product] and matches P.StructuredProductId rather than the
          ' line's ProductId. It returns lines of every product whose StructuredProductId equals
          ' the id. A product's own lines appear only if its StructuredProductId equals its own
          ' id.
          If criteria.StructuredProduct = True Then
            ' "{7,0}" has an alignment of zero, which adds no padding, so it formats exactly like
            ' "{7}". Only fixed schema names are formatted into the text; the id and the dates are
            ' sent as parameters.
            command.CommandText = String.Format("SELECT L.*, H.* " & vbCrLf & _
                                                "                                  FROM {0} L " & vbCrLf & _
                                                "                                 INNER JOIN {1} H " & vbCrLf & _
                                                "                                    ON L.{2} = H.{3} " & vbCrLf & _
                                                "                                 INNER JOIN {4} P " & vbCrLf & _
                                                "                                    ON P.{5} = L.{6} " & vbCrLf & _
                                                "                                 WHERE P.{7,0} = @ProductId " & vbCrLf & _
                                                "                                   AND H.{8} >= @StartDate" & vbCrLf & _
                                                "                                   AND H.{9} <= @EndDate" & vbCrLf & _
                                                "                                   AND H.{10} = 1", _
                                                        "[dr].[SalesDeliveryLineExpanded]", _
                                                        "[dr].[SalesDeliveryExpanded]", _
                                                        "SalesDeliveryId", "SalesDeliveryId", _
                                                        "[ic].[Product]", "ProductId", "ProductId", "StructuredProductId", _
                                                        "TransactionDate", "TransactionDate", _
                                                        "IsPosted")
          Else
            ' Both date bounds are inclusive and compared with the header TransactionDate, not a
            ' line date. Only headers with IsPosted = 1 are returned.
            command.CommandText = String.Format("SELECT L.*, H.* " & vbCrLf & _
                                                "                                  FROM {0} L " & vbCrLf & _
                                                "                                 INNER JOIN {1} H " & vbCrLf & _
                                                "                                    ON L.{2} = H.{3} " & vbCrLf & _
                                                "                                 WHERE L.{4} = @ProductId " & vbCrLf & _
                                                "                                   AND H.{5} >= @StartDate " & vbCrLf & _
                                                "                                   AND H.{6} <= @EndDate" & vbCrLf & _
                                                "                                   AND H.{7} = 1", _
                                                        "[dr].[SalesDeliveryLineExpanded]", _
                                                        "[dr].[SalesDeliveryExpanded]", _
                                                        "SalesDeliveryId", "SalesDeliveryId", _
                                                        "ProductId", _
                                                        "TransactionDate", "TransactionDate", _
                                                        "IsPosted")
          End If

          ' Parameters are added once and stay on the command for all four queries, so every query
          ' text must use these same three names.
          command.Parameters.AddWithValue("@ProductId", criteria.AccountId)
          ' AddWithValue infers the parameter type from the .NET Date value, so the bound is sent
          ' as a date-and-time value that includes any time part the caller supplied.
          command.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          ' An EndDate earlier than StartDate raises no error here. No header can satisfy both
          ' bounds, so every query returns zero rows and the list comes back empty.
          command.Parameters.AddWithValue("@EndDate", criteria.EndDate)
          ' Each reader is disposed before the next ExecuteReader, because SqlClient allows only
          ' one open reader per connection unless multiple active result sets are enabled.
          Using reader As New ExtendedSafeDataReader(command.ExecuteReader)
            ' Each row read becomes one list item. A query with no matching rows adds nothing and
            ' does not fail, so any of the four groups may be empty.
            While reader.Read
              ' All four queries produce items of the same class. The TransactionType passed here
              ' is the only thing that records which pair of tables a row came from.
              Me.Add(SalesDeliveryLineInfo.GetObject(reader, Enumerations.TransactionType.SalesDelivery))
            End While
          End Using

          ' Same filters as the delivery query, against the sales return tables.
          If criteria.StructuredProduct = True Then
            ' The inner join to [ic].[Product] means a line whose ProductId has no Product row is
            ' dropped in structured mode but kept in plain mode. A product whose
            ' StructuredProductId is NULL never matches the parameter.
            command.CommandText = String.Format("SELECT L.*, H.* " & vbCrLf & _
                                                "                                  FROM {0} L " & vbCrLf & _
                                                "                                 INNER JOIN {1} H " & vbCrLf & _
                                                "                                    ON L.{2} = H.{3} " & vbCrLf & _
                                                "                                 INNER JOIN {4} P " & vbCrLf & _
                                                "                                    ON P.{5} = L.{6} " & vbCrLf & _
                                                "                                 WHERE P.{7,0} = @ProductId " & vbCrLf & _
                                                "                                   AND H.{8} >= @StartDate" & vbCrLf & _
                                                "                                   AND H.{9} <= @EndDate" & vbCrLf & _
                                                "                                   AND H.{10} = 1", _
                                                        "[dr].[SalesReturnLineExpanded]", _
                                                        "[dr].[SalesReturnExpanded]", _
                                                        "SalesReturnId", "SalesReturnId", _
                                                        "[ic].[Product]", "ProductId", "ProductId", "StructuredProductId", _
                                                        "TransactionDate", "TransactionDate", _
                                                        "IsPosted")
          Else
            ' This text differs from the delivery query only in the line view, header view and key
            ' column names, so the filters are identical for both sales groups.
            command.CommandText = String.Format("SELECT L.*, H.* " & vbCrLf & _
                                                "                                  FROM {0} L " & vbCrLf & _
                                                "                                 INNER JOIN {1} H " & vbCrLf & _
                                                "                                    ON L.{2} = H.{3} " & vbCrLf & _
                                                "                                 WHERE L.{4} = @ProductId " & vbCrLf & _
                                                "                                   AND H.{5} >= @StartDate " & vbCrLf & _
                                                "                                   AND H.{6} <= @EndDate" & vbCrLf & _
                                                "                                   AND H.{7} = 1", _
                                                        "[dr].[SalesReturnLineExpanded]", _
                                                        "[dr].[SalesReturnExpanded]", _
                                                        "SalesReturnId", "SalesReturnId", _
                                                        "ProductId", _
                                                        "TransactionDate", "TransactionDate", _
                                                        "IsPosted")

          End If

          ' The previous reader has already been disposed by its Using block, so this
          ' ExecuteReader can run on the same connection.
          Using reader As New ExtendedSafeDataReader(command.ExecuteReader)
            ' Rows from this query are appended after all delivery rows. No sorting is applied, so
            ' returns never mix in among the deliveries.
            While reader.Read
              ' Tagged as SalesReturn so consumers can distinguish these rows from deliveries,
              ' which come from the same item class.
              Me.Add(SalesDeliveryLineInfo.GetObject(reader, Enumerations.TransactionType.SalesReturn))
            End While
          End Using

          ' The purchase side reads the [cr] schema with the same filters as the sales queries.
          If criteria.StructuredProduct = True Then
            ' Uses "{7}" without the ",0" alignment that the sales queries use. Both produce the
            ' same column name, so the structured filter is the same on the purchase side.
            command.CommandText = String.Format("SELECT L.*, H.* " & vbCrLf & _
                                                "                                  FROM {0} L " & vbCrLf & _
                                                "                                 INNER JOIN {1} H " & vbCrLf & _
                                                "                                    ON L.{2} = H.{3} " & vbCrLf & _
                                                "                                 INNER JOIN {4} P " & vbCrLf & _
                                                "                                    ON P.{5} = L.{6} " & vbCrLf & _
                                                "                                 WHERE P.{7} = @ProductId " & vbCrLf & _
                                                "                                   AND H.{8} >= @StartDate " & vbCrLf & _
                                                "                                   AND H.{9} <= @EndDate " & vbCrLf & _
                                                "                                   AND H.{10} = 1", _
                                                        "[cr].[PurchaseDeliveryLineExpanded]", _
                                                        "[cr].[PurchaseDeliveryExpanded]", _
                                                        "PurchaseDeliveryId", "PurchaseDeliveryId", _
                                                        "[ic].[Product]", "ProductId", "ProductId", "StructuredProductId", _
                                                        "TransactionDate", "TransactionDate", _
                                                        "IsPosted")
          Else
            ' Both purchase views come from the [cr] schema, joined on PurchaseDeliveryId, with
            ' the same inclusive date bounds and posted-only filter.
            command.CommandText = String.Format("SELECT L.*, H.* " & vbCrLf & _
                                                "                                  FROM {0} L " & vbCrLf & _
                                                "                                 INNER JOIN {1} H " & vbCrLf & _
                                                "                                    ON L.{2} = H.{3} " & vbCrLf & _
                                                "                                 WHERE L.{4} = @ProductId " & vbCrLf & _
                                                "                                   AND H.{5} >= @StartDate " & vbCrLf & _
                                                "                                   AND H.{6} <= @EndDate " & vbCrLf & _
                                                "                                   AND H.{7} = 1", _
                                                        "[cr].[PurchaseDeliveryLineExpanded]", _
                                                        "[cr].[PurchaseDeliveryExpanded]", _
                                                        "PurchaseDeliveryId", "PurchaseDeliveryId", _
                                                        "ProductId", _
                                                        "TransactionDate", "TransactionDate", _
                                                        "IsPosted")
          End If
          ' Runs the purchase delivery text set just above. The @ProductId, @StartDate and
          ' @EndDate values added before the first query are still bound.
          Using reader As New ExtendedSafeDataReader(command.ExecuteReader)
            While reader.Read
              ' Tagged as PurchaseDelivery. These rows follow every sales delivery and sales
              ' return already in the list.
              Me.Add(SalesDeliveryLineInfo.GetObject(reader, Enumerations.TransactionType.PurchaseDelivery))
            End While
          End Using

          ' The last of the four queries. Structured mode again joins [ic].[Product] and filters
          ' on StructuredProductId.
          If criteria.StructuredProduct = True Then
            ' Joins the purchase return line and header views on PurchaseReturnId and filters
            ' through the product's StructuredProductId.
            command.CommandText = String.Format("SELECT L.*, H.* " & vbCrLf & _
                                                "                                  FROM {0} L " & vbCrLf & _
                                                "                                 INNER JOIN {1} H " & vbCrLf & _
                                                "                                    ON L.{2} = H.{3} " & vbCrLf & _
                                                "                                 INNER JOIN {4} P " & vbCrLf & _
                                                "                                    ON P.{5} = L.{6} " & vbCrLf & _
                                                "                                 WHERE P.{7} = @ProductId" & vbCrLf & _
                                                "                                   AND H.{8} >= @StartDate " & vbCrLf & _
                                                "                                   AND H.{9} <= @EndDate " & vbCrLf & _
                                                "                                   AND H.{10} = 1", _
                                                        "[cr].[PurchaseReturnLineExpanded]", _
                                                        "[cr].[PurchaseReturnExpanded]", _
                                                        "PurchaseReturnId", "PurchaseReturnId", _
                                                        "[ic].[Product]", "ProductId", "ProductId", "StructuredProductId", _
                                                        "TransactionDate", "TransactionDate", _
                                                        "IsPosted")

          Else
            ' Plain mode matches the return line's own ProductId, like the other three plain
            ' queries.
            command.CommandText = String.Format("SELECT L.*, H.* " & vbCrLf & _
                                                "                                  FROM {0} L " & vbCrLf & _
                                                "                                 INNER JOIN {1} H " & vbCrLf & _
                                                "                                    ON L.{2} = H.{3} " & vbCrLf & _
                                                "                                 WHERE L.{4} = @ProductId " & vbCrLf & _
                                                "                                   AND H.{5} >= @StartDate " & vbCrLf & _
                                                "                                   AND H.{6} <= @EndDate " & vbCrLf & _
                                                "                                   AND H.{7} = 1", _
                                                        "[cr].[PurchaseReturnLineExpanded]", _
                                                        "[cr].[PurchaseReturnExpanded]", _
                                                        "PurchaseReturnId", "PurchaseReturnId", _
                                                        "ProductId", _
                                                        "TransactionDate", "TransactionDate", _
                                                        "IsPosted")
          End If
          ' Once this reader closes, the command and connection can be disposed, because no
          ' further queries follow.
          Using reader As New ExtendedSafeDataReader(command.ExecuteReader)
            While reader.Read
              ' Tagged as PurchaseReturn. These rows end the list, so the final order is sales
              ' deliveries, sales returns, purchase deliveries, then purchase returns.
              Me.Add(SalesDeliveryLineInfo.GetObject(reader, Enumerations.TransactionType.PurchaseReturn))
            End While
          End Using

        End Using

      End Using
      ' Restores the read-only state and event raising that were switched off at the start.
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
