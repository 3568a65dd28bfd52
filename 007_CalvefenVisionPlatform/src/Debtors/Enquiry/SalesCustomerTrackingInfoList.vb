' Loads two read-only lists through stored procedures: a customer's periodic bill lines and the
' tracking lines of one sales order line. Each fetch opens a company connection of the Platform
' type and runs its procedure. It wraps the reader in an ExtendedSafeDataReader and adds one child
' per row. While the rows are added, the list is made writable and its change notifications are
' turned off; both are restored at the end. SalesOrderTrackingInfo maps a single tracking row into
' its properties, and SalesOrderTrackingInfoList builds its children from those rows.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Viewer.Enquiry

Namespace Debtors.Enquiry

    <Serializable()> _
    Public Class PeriodicBillsLineInfoList
        Inherits CalvefenReadOnlyListBase(Of PeriodicBillsLineInfoList, PeriodicBillsLineInfo)

        ''' <summary>
        ''' The constructor is private, so a list comes only from GetList through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        Friend Shared Function GetList(CustomerId As Integer) As PeriodicBillsLineInfoList

            ' Wrapping the customer id in a SingleCriteria of this list type sends the data portal
            ' to the DataPortal_Fetch overload that takes that criteria.
            Return DataPortal.Fetch(Of PeriodicBillsLineInfoList)(New SingleCriteria(Of PeriodicBillsLineInfoList, Integer)(CustomerId))

        End Function

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of PeriodicBillsLineInfoList, Integer))

            ' A read-only list rejects Add, so the flag is lifted while rows are loaded; with
            ' events off, no ListChanged is raised for each added row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getCustomerPeriodicBillLines]"

                    cmd.Parameters.AddWithValue("@CustomerId", criteria.Value)

                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(PeriodicBillsLineInfo.GetObject(dr))
                        End While
                    End Using

                End Using
            End Using

            ' These lines run only when the read completes, because any exception leaves the
            ' method before reaching them.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

    End Class

    <Serializable()> _
    Public NotInheritable Class SalesOrderTrackingInfo
        Inherits OrderTrackingLineInfo(Of SalesOrderTrackingInfo)

        Private Sub New()

        End Sub

        Protected Friend Overrides Sub OnFetch(edr As Core.Data.ExtendedSafeDataReader)

            With edr

                ' The Id is filled from the LineNo column, the same value as LineNo, so the line
                ' number serves as each row's identity.
                Me.LoadProperty(_IdProperty, .GetInteger("LineNo"))
                Me.LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
                Me.LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))
                Me.LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                Me.LoadProperty(_TransactionTypeIdProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                Me.LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                Me.LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                ' The column is read with GetInteger, so the property receives the raw integer
                ' rather than a Boolean.
                Me.LoadProperty(_IsLineOutstandingProperty, .GetInteger("IsLineOutstanding"))
                Me.LoadProperty(_LedgerCodeProperty, .GetString("LedgerCode"))

            End With

        End Sub

    End Class

    Public NotInheritable Class SalesOrderTrackingInfoList
        Inherits OrderTrackingLineInfoList(Of SalesOrderTrackingInfoList, SalesOrderTrackingInfo)

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Both ids go straight to the procedure as parameters; the rows it returns are mapped one
        ''' by one into SalesOrderTrackingInfo children.
        ''' </summary>
        Protected Friend Overrides Sub OnFetch(OrderId As Integer, OrderLineId As Integer)

            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getSalesOrderTracking]"

                    cmd.Parameters.AddWithValue("@SalesOrderId", OrderId)
                    cmd.Parameters.AddWithValue("@SalesOrderLineId", OrderLineId)

                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(SalesOrderTrackingInfo.GetObject(dr))
                        End While
                    End Using

                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

    End Class

End Namespace
