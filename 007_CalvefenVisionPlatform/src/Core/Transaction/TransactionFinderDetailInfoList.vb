' Loads the lines of one transaction of a given type into a read-only list of finder detail items.
' GetList sends the transaction id and type through the CSLA data portal inside a SourceCriteria,
' whose constructor maps the type to a line table and the names of its id, parent, quantity and
' charge columns. DataPortal_Fetch builds a SELECT from those names, filters on the parent id as a
' parameter, orders by LineNo and adds one TransactionFinderDetailInfo per row. The list accepts
' additions only during the fetch and is read-only again once it ends.
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Core.Transaction

    ''' <summary>
    ''' Read-only collection of TransactionFinderDetailInfo items, one per line of a single
    ''' transaction, in LineNo order.
    ''' </summary>
    <Serializable()> Public Class TransactionFinderDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of TransactionFinderDetailInfoList, TransactionFinderDetailInfo)

#Region " Constructor "

        ''' <summary>
        ''' Private so instances come only from GetList through the data portal, which calls
        ''' DataPortal_Fetch to fill them.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Factory "

        ''' <summary>
        ''' Wraps the id and type in a SourceCriteria, so an unsupported type fails in its
        ''' constructor before any query runs. The data portal then routes the fetch to the
        ''' DataPortal_Fetch overload that takes SourceCriteria.
        ''' </summary>
        Friend Shared Function GetList(ByVal transactionId As Integer, ByVal transType As Enumerations.TransactionType) As TransactionFinderDetailInfoList
            Return Csla.DataPortal.Fetch(Of TransactionFinderDetailInfoList)(New SourceCriteria(transactionId, transType))
        End Function

#End Region

#Region " Server DataPortal Hooks "

        ''' <summary>
        ''' Serializable because the data portal may carry the criteria to another tier. It holds
        ''' the parent id plus the SQL table and column names that are pasted into the query text.
        ''' </summary>
        <Serializable()>
        Private Class SourceCriteria
            Public Property Id As Integer
            Public Property TableName As String
            Public Property FieldParentId As String
            Public Property FieldId As String
            Public Property FieldQuantity As String
            Public Property FieldCharge As String
            ''' <summary>
            ''' Each case in the constructor keeps this default, so every mapped table is read with
            ''' a Description column.
            ''' </summary>
            Public Property FieldDescription As String = "Description"

            ''' <summary>
            ''' Maps each transaction type to its line table and columns. A column left unset stays
            ''' Nothing, and DataPortal_Fetch replaces it with a constant in the SELECT.
            ''' </summary>
            Public Sub New(ByVal Id As Integer, ByVal transType As Enumerations.TransactionType)
                Me.Id = Id
                Select Case transType

                    Case Enumerations.TransactionType.SalesQuote
                        TableName = "[dr].[SalesQuoteLine]"
                        FieldParentId = "SalesQuoteId"
                        FieldId = "SalesQuoteLineId"
                        FieldQuantity = "Quantity"
                        FieldCharge = "Charge"

                    Case Enumerations.TransactionType.SalesOrder
                        TableName = "[dr].[SalesOrderLine]"
                        FieldParentId = "SalesOrderId"
                        FieldId = "SalesOrderLineId"
                        FieldQuantity = "QuantityOrdered"
                        FieldCharge = "Charge"

                    Case Enumerations.TransactionType.SalesDelivery
                        TableName = "[dr].[SalesDeliveryLine]"
                        FieldParentId = "SalesDeliveryId"
                        FieldId = "SalesDeliveryLineId"
                        FieldQuantity = "QuantityDeliver"
                        FieldCharge = "Charge"

                    Case Enumerations.TransactionType.SalesInvoice
                        TableName = "[dr].[SalesInvoiceLine]"
                        FieldParentId = "SalesInvoiceId"
                        FieldId = "SalesInvoiceLineId"
                        FieldQuantity = "QuantityInvoice"
                        FieldCharge = "Charge"

                    Case Enumerations.TransactionType.SalesReturn
                        TableName = "[dr].[SalesReturnLine]"
                        FieldParentId = "SalesReturnId"
                        FieldId = "SalesReturnLineId"
                        FieldQuantity = "QuantityReturn"
                        FieldCharge = "Charge"

                    Case Enumerations.TransactionType.SalesCredit
                        TableName = "[dr].[SalesCreditLine]"
                        FieldParentId = "SalesCreditId"
                        FieldId = "SalesCreditLineId"
                        FieldQuantity = "QuantityCredit"
                        FieldCharge = "Charge"

                    ' Purchase, manufacture and job costed types read their charge from a unit
                    ' cost or unit charge column, while the sales types use Charge.
                    Case Enumerations.TransactionType.PurchaseRequisition
                        TableName = "[cr].[PurchaseRequisitionLine]"
                        FieldParentId = "PurchaseRequisitionId"
                        FieldId = "PurchaseRequisitionLineId"
                        FieldQuantity = "Quantity"
                        FieldCharge = "UnitCost"

                    Case Enumerations.TransactionType.PurchaseOrder
                        TableName = "[cr].[PurchaseOrderLine]"
                        FieldParentId = "PurchaseOrderId"
                        FieldId = "PurchaseOrderLineId"
                        FieldQuantity = "QuantityOrdered"
                        FieldCharge = "UnitCost"

                    Case Enumerations.TransactionType.PurchaseDelivery
                        TableName = "[cr].[PurchaseDeliveryLine]"
                        FieldParentId = "PurchaseDeliveryId"
                        FieldId = "PurchaseDeliveryLineId"
                        FieldQuantity = "QuantityDeliver"
                        FieldCharge = "UnitCost"

                    Case Enumerations.TransactionType.PurchaseInvoice
                        TableName = "[cr].[PurchaseInvoiceLine]"
                        FieldParentId = "PurchaseInvoiceId"
                        FieldId = "PurchaseInvoiceLineId"
                        FieldQuantity = "QuantityInvoice"
                        FieldCharge = "UnitCost"

                    Case Enumerations.TransactionType.PurchaseReturn
                        TableName = "[cr].[PurchaseReturnLine]"
                        FieldParentId = "PurchaseReturnId"
                        FieldId = "PurchaseReturnLineId"
                        FieldQuantity = "QuantityReturn"
                        FieldCharge = "UnitCost"

                    Case Enumerations.TransactionType.PurchaseCredit
                        TableName = "[cr].[PurchaseCreditLine]"
                        FieldParentId = "PurchaseCreditId"
                        FieldId = "PurchaseCreditLineId"
                        FieldQuantity = "QuantityCredit"
                        FieldCharge = "UnitCost"

                    Case Enumerations.TransactionType.ManufactureOrder
                        TableName = "[ic].[ManufactureOrderLine]"
                        FieldParentId = "ManufactureOrderId"
                        FieldId = "ManufactureOrderLineId"
                        FieldQuantity = "QuantityOrdered"
                        FieldCharge = "UnitCost"

                    Case Enumerations.TransactionType.ManufactureIssue
                        TableName = "[ic].[ManufactureIssueLine]"
                        FieldParentId = "ManufactureIssueId"
                        FieldId = "ManufactureIssueLineId"
                        FieldQuantity = "Quantity"
                        FieldCharge = "UnitCost"

                    Case Enumerations.TransactionType.ManufactureReturn
                        TableName = "[ic].[ManufactureReturnLine]"
                        FieldParentId = "ManufactureReturnId"
                        FieldId = "ManufactureReturnLineId"
                        FieldQuantity = "Quantity"
                        FieldCharge = "UnitCost"

                    Case Enumerations.TransactionType.JobCostedInvoice
                        TableName = "[jc].[CostedInvoiceLine]"
                        FieldParentId = "CostedInvoiceId"
                        FieldId = "CostedInvoiceLineId"
                        FieldQuantity = "Quantity"
                        FieldCharge = "UnitCharge"

                    ' No quantity column is set here or for JobCredit, so the query reports CAST(1
                    ' AS MONEY), a quantity of 1 on every line.
                    Case Enumerations.TransactionType.JobPreInvoice
                        TableName = "[jc].[PreInvoiceLine]"
                        FieldParentId = "PreInvoiceId"
                        FieldId = "PreInvoiceLineId"
                        FieldCharge = "Charge"

                    Case Enumerations.TransactionType.JobCredit
                        TableName = "[jc].[JobCreditLine]"
                        FieldParentId = "JobCreditId"
                        FieldId = "JobCreditLineId"
                        FieldCharge = "Charge"

                    Case Enumerations.TransactionType.ServiceQuote
                        TableName = "[sv].[ServiceQuoteLine]"
                        FieldParentId = "ServiceQuoteId"
                        FieldId = "ServiceQuoteLineId"
                        FieldQuantity = "Quantity"
                        FieldCharge = "Charge"

                    ' Reads from the expanded pick line table and sets no charge column, so each
                    ' row's Charge comes back as NULL.
                    Case Enumerations.TransactionType.SalesPick
                        TableName = "[dr].[SalesPickLineExpanded]"
                        FieldParentId = "SalesPickId"
                        FieldId = "SalesPickLineId"
                        FieldQuantity = "QuantityPick"

                    ' Any type not listed above stops here, naming the enum value, so a new
                    ' transaction type needs its own case before GetList can serve it.
                    Case Else
                        Throw New NotImplementedException(String.Format("TransactionFinderDetailInfoList has no entry for {0} in constructor", [Enum].GetName(GetType(Enumerations.TransactionType), transType)))

                End Select
            End Sub
        End Class

        ''' <summary>
        ''' Shadows the base fetch with a version typed to SourceCriteria. It runs one query and
        ''' fills the list row by row.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch(ByVal criteria As SourceCriteria)
            ' The base list rejects additions while read-only, so writing is allowed for the fetch
            ' and blocked again at the end.
            MyBase.IsReadOnly = False
            ' Stops a list-changed notification being raised for each added row while the list is
            ' being filled.
            RaiseListChangedEvents = False
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' Table and column names cannot be SQL parameters, so they come from the
                    ' SourceCriteria strings. For SalesOrder the text becomes SELECT
                    ' SalesOrderLineId AS Id, QuantityOrdered AS Quantity, Charge AS Charge,
                    ' Description AS Description FROM [dr].[SalesOrderLine] WHERE SalesOrderId =
                    ' @ParentId ORDER BY [LineNo]. Every mapped table must therefore have a LineNo
                    ' column.
                    cm.CommandText = String.Format("SELECT {0} AS Id, 
                                     {1} AS Quantity,
                                     {2} AS Charge,
                                     {3} AS Description
                                FROM {4} 
                               WHERE {5} = @ParentId
                               ORDER BY [LineNo]",
                                                                criteria.FieldId,
                                                                If(String.IsNullOrEmpty(criteria.FieldQuantity), "CAST(1 AS MONEY)", criteria.FieldQuantity),
                                                                If(String.IsNullOrEmpty(criteria.FieldCharge), "NULL", criteria.FieldCharge),
                                                                If(String.IsNullOrEmpty(criteria.FieldDescription), "NULL", criteria.FieldDescription),
                                                                criteria.TableName,
                                                                criteria.FieldParentId)
                    ' Only the parent id is a parameter. It matches every line whose parent column
                    ' equals the requested transaction id.
                    cm.Parameters.AddWithValue("@ParentId", criteria.Id)
                    ' Rows are read through ExtendedSafeDataReader, which wraps the raw
                    ' SqlDataReader, and GetObject reads each row from it.
                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            ' Builds one item per row from the Id, Quantity, Charge and
                            ' Description aliases. Items are added in LineNo order, and a
                            ' transaction with no lines gives an empty list.
                            Me.Add(TransactionFinderDetailInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Makes the list read-only again and turns change notifications back on now that
            ' loading is done.
            MyBase.IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
