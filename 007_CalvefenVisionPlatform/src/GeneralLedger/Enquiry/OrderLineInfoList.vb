' Builds a read-only list of the posted sales order and purchase order lines charged to one
' account between two dates. GetList wraps its arguments in a private criteria object and passes
' it to the data portal, which calls DataPortal_Fetch. That method runs two queries, one after the
' other, on a single company platform connection and command. Each query joins line rows to their
' order headers and filters them by account, by transaction date (inclusive at both ends) and by
' IsPosted = 1. Each row becomes an OrderLineInfo tagged with its transaction type, and the list
' is unlocked only while it loads.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger.Enquiry

    <Serializable()> _
    Public Class OrderLineInfoList
        Inherits CalvefenReadOnlyListBase(Of OrderLineInfoList, OrderLineInfo)

#Region " Shared Members "
        ''' <summary>
        ''' Because the method is Friend, only code in this assembly can request the list. The
        ''' arguments arrive as (account, start, end) and are reordered to match the criteria
        ''' constructor's (start, end, account).
        ''' </summary>
        Friend Shared Function GetList(ByVal AccountId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As OrderLineInfoList
            Return DataPortal.Fetch(Of OrderLineInfoList)(New AccountTransactionViewCriteria(StartDate, EndDate, AccountId))
        End Function
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Being private, the constructor leaves GetList as the only way to obtain an instance; the
        ''' data portal still creates the object itself before calling DataPortal_Fetch.
        ''' </summary>
        Private Sub New()
            ' force use of factory.
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' The data portal picks this overload by the criteria type, so the parameter type must
        ''' stay AccountTransactionViewCriteria.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As AccountTransactionViewCriteria)
            ' The read-only base rejects Add while IsReadOnly is True, so the list is unlocked for
            ' loading and locked again once both queries finish.
            IsReadOnly = False
            ' This stops a ListChanged notification from being raised for every row added during
            ' the load.
            RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' One command object serves both queries, so the three parameters added below stay
                ' attached when the second query runs.
                Using command As SqlCommand = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text

                    'String.Format() has been added to try and cater for an upgrade
                    'when there is a micro upgrade and the database hasn't been upgraded yet.
                    'This allows the view to display without reporting an error prior to the
                    'database being upgraded.
                    command.CommandText = String.Format( _
                               "SELECT SOLE.*, 
                                    SOE.{0},
                                    SOE.{1},
                                    SOE.{2},
                                    SOE.{3},
                                    SOE.{4},
                                    SOE.{5},
                                    SOE.{6},
                                    SOE.{7},
                                    SOE.{8},
                                    SOE.{9},
                                    SOE.{10},
                                    SOE.{11}
                               FROM {12} SOLE
                              INNER JOIN {13} SOE
                                 ON SOLE.{14} = SOE.{15}
                              WHERE SOLE.{16} = @AccountId
                                AND SOE.{17} >= @StartDate
                                AND SOE.{18} <= @EndDate
                                AND SOE.{19} = 1", _
                                "SalesOrderNumber", _
                                "CreatedOn", _
                                "CreatedBy", _
                                "LastModifiedOn", _
                                "LastModifiedBy", _
                                "Reference", _
                                "TransactionDate", _
                                "OrderCustomerId", _
                                "OrderCustomerCode", _
                                "OrderCustomerName", _
                                "OrderStatus", _
                                "HasDocument", _
                                "[dr].[SalesOrderLineExpanded]", _
                                "[dr].[SalesOrderExpanded]", _
                                "SalesOrderId", _
                                "SalesOrderId", _
                                "AccountId", _
                                "TransactionDate", _
                                "TransactionDate", _
                                "IsPosted")
                    ' These parameter names are shared by both SQL texts. The date filter keeps a
                    ' row when StartDate <= TransactionDate <= EndDate, so rows dated on either
                    ' boundary day are included.
                    command.Parameters.AddWithValue("@AccountId", criteria.AccountId)
                    command.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    command.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    ' The Using block closes this reader before the command is run again.
                    ' SqlClient will not run a second command on a connection that still has an
                    ' open reader, unless multiple active result sets are enabled.
                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            ' Sales rows are added first, so every sales line comes before any
                            ' purchase line. With no ORDER BY, the order within each group is
                            ' whatever the database returns.
                            Me.Add(OrderLineInfo.GetObject(dr, Core.Enumerations.TransactionType.SalesOrder))
                        End While
                    End Using

                    ' This mirrors the sales query but reads the purchase order views. It joins on
                    ' PurchaseOrderId and takes supplier columns where the sales query took order
                    ' customer columns. It relies on the same @AccountId, @StartDate and @EndDate
                    ' parameters, which are already on the command.
                    command.CommandText = String.Format(
                               "SELECT POLE.*, 
                                    POE.{0},
                                    POE.{1},
                                    POE.{2},
                                    POE.{3},
                                    POE.{4},
                                    POE.{5},
                                    POE.{6},
                                    POE.{7},
                                    POE.{8},
                                    POE.{9},
                                    POE.{10},
                                    POE.{11}
                               FROM {12} POLE
                              INNER JOIN {13} POE
                                 ON POLE.{14} = POE.{15}
                              WHERE POLE.{16} = @AccountId
                                AND POE.{17} >= @StartDate
                                AND POE.{18} <= @EndDate
                                AND POE.{19} = 1",
                                "PurchaseOrderNumber", _
                                "CreatedOn", _
                                "CreatedBy", _
                                "LastModifiedOn", _
                                "LastModifiedBy", _
                                "Reference", _
                                "TransactionDate", _
                                "SupplierId", _
                                "SupplierCode", _
                                "SupplierName", _
                                "OrderStatus", _
                                "HasDocument", _
                                "[cr].[PurchaseOrderLineExpanded]", _
                                "[cr].[PurchaseOrderExpanded]", _
                                "PurchaseOrderId", _
                                "PurchaseOrderId", _
                                "AccountId", _
                                "TransactionDate", _
                                "TransactionDate", _
                                "IsPosted")

                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            ' Tagging the row as PurchaseOrder lets OrderLineInfo tell these rows
                            ' apart from the sales rows loaded into the same list.
                            Me.Add(OrderLineInfo.GetObject(dr, Core.Enumerations.TransactionType.PurchaseOrder))
                        End While
                    End Using

                End Using
            End Using
            ' The lock and notifications are restored only after both readers have been consumed.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Child Class Definitions "

        ''' <summary>
        ''' The criteria class is Serializable so that it can travel through the data portal. Its
        ''' values are set once in the constructor and cannot change afterwards.
        ''' </summary>
        <Serializable()> _
        Private Class AccountTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As Date
            Public ReadOnly Property StartDate() As Date
                Get
                    Return _startDate
                End Get
            End Property

            Private _endDate As Date
            Public ReadOnly Property EndDate() As Date
                Get
                    Return _endDate
                End Get
            End Property

            Private _accountId As Integer
            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property

            ''' <summary>
            ''' The dates are not checked here. For example, a start of 10 March and an end of 1
            ''' March match no row, because no date is both &gt;= 10 March and &lt;= 1 March, so the
            ''' list comes back empty.
            ''' </summary>
            Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
            End Sub
        End Class

#End Region

    End Class

End Namespace
