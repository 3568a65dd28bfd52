' Builds the read-only list of stock transaction rows for one product over a date range. It runs
' the ic.getTransactionHistory stored procedure and keeps running quantity, stock value and value
' totals in reader order. Each row is created through TransactionLineInfo.GetObject with the
' totals as they stand after that row. Rows whose TransactionType is "Closing Balance" do not add
' to the totals, so they carry the balance of the rows read before them.
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Commands

Namespace Inventory.Enquiry
    <Serializable()> Public Class TransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of TransactionLineInfoList, TransactionLineInfo)


#Region " Constructors "

        Private Sub New()
            'preventing any direct creation
        End Sub


#End Region

#Region "Factory Chain"

        ''' <summary>
        ''' Passes StartDate, EndDate and AccountId to the criteria constructor in that order;
        ''' DataPortal_Fetch then reads the product id from criteria.ProductId.
        ''' </summary>
        Friend Shared Function GetList(ByVal AccountId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As TransactionLineInfoList

            Return DataPortal.Fetch(Of TransactionLineInfoList)(New InventoryTransactionViewCriteria(StartDate, EndDate, AccountId))

        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As InventoryTransactionViewCriteria)
            ' The list is unlocked so that Add can run during loading, and change events are
            ' suppressed until all rows are in. Both settings are restored once the reader is
            ' done.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            'We need to fetch the transactions.
            'For the init we will just start with Stock movements
            Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using objCommand As SqlClient.SqlCommand = mgr.Connection.CreateCommand
                    objCommand.CommandType = CommandType.StoredProcedure
                    objCommand.CommandText = "[ic].[getTransactionHistory]"
                    objCommand.Parameters.AddWithValue("@ProductId", criteria.ProductId)
                    objCommand.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    objCommand.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Dim runningQty As Decimal = 0
                    Dim runningStockValue As Decimal = 0
                    Dim runningValue As Decimal = 0

                    Using edr As New ExtendedSafeDataReader(objCommand.ExecuteReader)
                        While edr.Read

                            ' The totals are updated before the row is built, so each row's
                            ' running figures include its own movement. The trimmed type text is
                            ' compared to "Closing Balance" exactly.
                            If edr.GetString("TransactionType").Trim <> "Closing Balance" Then
                                runningQty += edr.GetDecimal("Quantity")
                                runningStockValue += edr.GetDecimal("StockCost")
                                runningValue += edr.GetDecimal("Cost")
                            End If

                            Me.Add(TransactionLineInfo.GetObject(edr, runningQty, runningStockValue, runningValue))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region


    End Class

End Namespace
