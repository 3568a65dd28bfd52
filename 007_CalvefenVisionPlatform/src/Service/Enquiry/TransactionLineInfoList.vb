' Loads the transaction lines for one service item between two dates as a read-only list. GetList
' packs the item and dates into a private criteria object and passes it to the data portal. The
' data portal then calls DataPortal_Fetch, which runs a stored procedure and builds each line from
' a row along with running totals of charge, cost and cost offset. The list is unlocked only while
' it is being filled.
Imports System.Transactions
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service.Enquiry

    <Serializable>
    Public NotInheritable Class TransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of TransactionLineInfoList, TransactionLineInfo)

#Region " Business Methods "

#End Region

#Region " Criteria "
        ''' <summary>
        ''' Carries the fetch arguments through the data portal, so it must stay serializable.
        ''' </summary>
        <Serializable>
        Private Class ServiceItemCriteria
            Inherits CriteriaBase

#Region " State Fields "

            Private _ServiceItemId As Integer

            Private _StartDate As DateTime
            Private _EndDate As DateTime

#End Region

#Region " Properties "

            Public ReadOnly Property ServiceItemId() As Integer
                Get
                    Return _ServiceItemId
                End Get
            End Property

            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return _StartDate
                End Get
            End Property

            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return _EndDate
                End Get
            End Property

#End Region

#Region " Constructor "

            Public Sub New(serviceItemId As Integer, startDate As DateTime, endDate As DateTime)
                _StartDate = startDate
                _EndDate = endDate
                _ServiceItemId = serviceItemId
            End Sub

#End Region

        End Class

#End Region

#Region " Constructors "

        Private Sub New()
            ' force use of factory methods.
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so only code in this assembly can request a list.
        ''' </summary>
        Friend Shared Function GetList(ServiceItemId As Integer, StartDate As DateTime, EndDate As DateTime) As TransactionLineInfoList
            Return DataPortal.Fetch(Of TransactionLineInfoList)(New ServiceItemCriteria(ServiceItemId, StartDate, EndDate))
        End Function

#End Region

#Region " DataPortal "

#Region " FETCH "

        Private Sub DataPortal_Fetch(criteria As ServiceItemCriteria)
            ' A read-only list must be unlocked before Add can be used, and events are suppressed
            ' so bound views are not notified once per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getTransactionHistory]"
                    cmd.Parameters.AddWithValue("@ServiceItemId", criteria.ServiceItemId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Running totals accumulated in reader order, so each line's totals depend on
                    ' the row order returned by the procedure.
                    Dim totalCharge As Decimal = 0
                    Dim totalCost As Decimal = 0
                    Dim totalCostOffset As Decimal = 0

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read()
                            ' Closing Balance rows are still added, but their amounts are left out
                            ' of the totals. Charges of 10 and 5 followed by a closing balance of
                            ' 7 give running charge totals of 10, 15 and 15.
                            If dr.GetString("TransactionType").Trim <> "Closing Balance" Then 'hidden for now until rewrite
                                totalCharge += dr.GetDecimal("Charge")
                                totalCost += dr.GetDecimal("Cost")
                                totalCostOffset += dr.GetDecimal("CostOffset")
                            End If

                            ' Each line receives the totals including its own row.
                            Me.Add(TransactionLineInfo.GetObject(dr, totalCharge, totalCost, totalCostOffset))
                        End While
                    End Using

                End Using
            End Using
            ' Relocks the list and turns change events back on once loading is complete.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

#End Region

    End Class
End Namespace
