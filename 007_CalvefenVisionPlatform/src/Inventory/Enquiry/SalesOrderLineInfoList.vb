' Loads a read-only list of posted order lines for one id over a date range, combining rows from
' the sales order tables and then from the purchase order tables into a single list. GetList packs
' its arguments into a private criteria object and hands it to the CSLA data portal, which calls
' DataPortal_Fetch with it. The fetch runs two queries on one command. A single flag picks either
' a plain or a structured form for both queries. Each row is wrapped as an OrderLineInfo tagged
' with the transaction type of its source.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry

    ''' <summary>
    ''' Items are OrderLineInfo objects, and the list stays locked except while DataPortal_Fetch is
    ''' filling it.
    ''' </summary>
    <Serializable()>
    Public Class SalesOrderLineInfoList : Inherits CalvefenReadOnlyListBase(Of SalesOrderLineInfoList, OrderLineInfo)

#Region " Constructors "
        ''' <summary>
        ''' Private so that instances come only through GetList and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Retrieves a list of Order Lines for an Account
        ''' </summary>
        ''' <param name="StructuredProduct">Indicates that the load is for a parent product with children which influences the query</param> 
        Friend Shared Function GetList(ByVal accountId As Integer, startDate As Date, endDate As Date, Optional StructuredProduct As Boolean = False) As SalesOrderLineInfoList
            ' Only these four values reach the fetch. StructuredProduct defaults to False, which
            ' selects the queries that match the id directly on the line rather than through the
            ' product table.
            Return DataPortal.Fetch(Of SalesOrderLineInfoList)(New ProductTransactionViewCriteria(startDate, endDate, accountId, StructuredProduct))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Serializable so it can cross the data portal. Its values are fixed at construction and
        ''' passed unchanged to DataPortal_Fetch.
        ''' </summary>
        <Serializable()>
        Private Class ProductTransactionViewCriteria
            Inherits Csla.CriteriaBase

            Public ReadOnly Property StartDate() As Date
            Public ReadOnly Property EndDate() As Date
            Public ReadOnly Property AccountId() As Integer
            ''' <summary>
            ''' Indicates that the load is for a parent product with children which influences the query
            ''' </summary>
            Public ReadOnly Property StructuredProduct() As Boolean

            ''' <summary>
            ''' Arguments come dates first and id third, unlike GetList, which passes them in this
            ''' order. In VB, Me.StartDate names the property and startDate the parameter.
            ''' </summary>
            Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer, Optional StructuredProduct As Boolean = False)
                Me.StartDate = startDate
                Me.EndDate = endDate
                Me.AccountId = accountId
                Me.StructuredProduct = StructuredProduct
            End Sub

        End Class

        ''' <summary>
        ''' Retrieves the list of history records (Sales Orders)
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As ProductTransactionViewCriteria)

            ' The base list is read-only outside this method, so Add would fail unless it is
            ' unlocked first. List-change events are muted so that loading many rows does not
            ' notify bound listeners once per row.
            IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' One connection and one command serve both queries. The three parameters added below
            ' stay bound when the second query replaces only CommandText.
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' The structured form joins the product table and matches its
                    ' StructuredProductId. It therefore returns lines for every product linked to
                    ' the id, rather than lines carrying the id itself.
                    If criteria.StructuredProduct Then
                        cm.CommandText = String.Format("SELECT L.*, H.* 
                              FROM {0} L 
                              INNER JOIN {1} H 
                              ON L.{2} = H.{3} 
                              INNER JOIN {4} P 
                                ON P.{5} = L.{6} 
                              WHERE P.{7} = @ProductId 
                                AND H.{8} >= @StartDate 
                                AND H.{9} <= @EndDate 
                                AND H.{10} = 1",
                                        "[dr].[SalesOrderLineExpanded]",
                                        "[dr].[SalesOrderExpanded]",
                                        "SalesOrderId",
                                        "SalesOrderId",
                                        "[ic].[Product]",
                                        "ProductId",
                                        "ProductId",
                                        "StructuredProductId",
                                        "TransactionDate",
                                        "TransactionDate",
                                        "IsPosted")
                    Else
                        ' The plain form matches the line's own ProductId. In both forms only
                        ' posted headers count, and the date test is inclusive at both ends, so a
                        ' TransactionDate equal to EndDate is kept. Table and column names are
                        ' fixed literals formatted into the text, while values go in as
                        ' parameters.
                        cm.CommandText = String.Format("SELECT L.*, H.* 
                               FROM {0} L 
                               INNER JOIN {1} H 
                                ON L.{2} = H.{3} 
                               WHERE L.{4} = @ProductId 
                                AND H.{5} >= @StartDate 
                                AND H.{6} <= @EndDate 
                                AND H.{7} = 1",
                               "[dr].[SalesOrderLineExpanded]",
                               "[dr].[SalesOrderExpanded]",
                               "SalesOrderId",
                               "SalesOrderId",
                               "ProductId",
                               "TransactionDate",
                               "TransactionDate",
                               "IsPosted")
                    End If
                    ' The value matched as @ProductId is the criteria's AccountId.
                    cm.Parameters.AddWithValue("@ProductId", criteria.AccountId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)


                    ' Sales order rows are added first, each tagged TransactionType.SalesOrder.
                    ' The Using closes this reader before the same command is executed again on
                    ' the connection.
                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Add(OrderLineInfo.GetObject(dr, TransactionType.SalesOrder))
                        End While
                    End Using

                    ' These are the same two query shapes as above, run against the purchase order
                    ' tables with PurchaseOrderId as the join key.
                    If criteria.StructuredProduct Then
                        cm.CommandText = String.Format("SELECT L.*, H.* 
                               FROM {0} L 
                               INNER JOIN {1} H 
                                 ON L.{2} = H.{3} 
                               INNER JOIN {4} P 
                                ON P.{5} = L.{6} 
                               WHERE P.{7} = @ProductId 
                               AND H.{8} >= @StartDate 
                               AND H.{9} <= @EndDate 
                               AND H.{10} = 1",
                                       "[cr].[PurchaseOrderLineExpanded]",
                                       "[cr].[PurchaseOrderExpanded]",
                                       "PurchaseOrderId",
                                       "PurchaseOrderId",
                                        "[ic].[Product]",
                                        "ProductId",
                                        "ProductId",
                                        "StructuredProductId",
                                       "TransactionDate",
                                       "TransactionDate",
                                       "IsPosted")
                    Else
                        cm.CommandText = String.Format("SELECT L.*, H.* 
                                FROM {0} L 
                                INNER JOIN {1} H 
                                  ON L.{2} = H.{3} 
                                WHERE L.{4} = @ProductId 
                                AND H.{5} >= @StartDate 
                                AND H.{6} <= @EndDate 
                                AND H.{7} = 1",
                                "[cr].[PurchaseOrderLineExpanded]",
                                "[cr].[PurchaseOrderExpanded]",
                                "PurchaseOrderId",
                                "PurchaseOrderId",
                                 "ProductId",
                                "TransactionDate",
                                "TransactionDate",
                                "IsPosted")
                    End If


                    ' Purchase rows are appended after all sales rows and tagged
                    ' TransactionType.PurchaseOrder, so consumers tell the two apart by that tag.
                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Add(OrderLineInfo.GetObject(dr, TransactionType.PurchaseOrder))
                        End While
                    End Using

                End Using

            End Using

            ' The list is relocked and notifications resume only after both readers finish, so
            ' callers see the full combined set.
            IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
