Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Transaction

    ''' <summary>
    ''' The processed purchase invoices a <see cref="BlockInvoice"/> batch can block (those not
    ''' blocked) or unblock (those blocked), optionally for one supplier.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class BlockInvoiceLineList
        Inherits CalvefenBusinessListBase(Of BlockInvoiceLineList, BlockInvoiceLine)

        ''' <summary>
        ''' Drops the lines whose flag was not switched, so only changed lines are saved.
        ''' </summary>
        Friend Sub RemoveUnchangedLines()
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                Me.Where(Function(obj) Not obj.IsChanged).ToList.ForEach(Sub(obj) Me.Items.Remove(obj))
            Finally
                RaiseListChangedEvents = raiseEvents
            End Try
        End Sub

        Private Sub New()
            ' require use of factory method
        End Sub

        Friend Shared Function GetList(ByVal unblockMode As Boolean, ByVal supplierId As Integer) As BlockInvoiceLineList
            Return DataPortal.FetchChild(Of BlockInvoiceLineList)(unblockMode, supplierId)
        End Function

        Private Sub Child_Fetch(ByVal unblockMode As Boolean, ByVal supplierId As Integer)
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' Unblock mode lists the blocked invoices, block mode the unblocked ones; a
                    ' supplier id of 0 means every supplier.
                    cmd.CommandText = "SELECT [PurchaseInvoiceId], [PurchaseInvoiceNumber], [InvoiceSupplierId], [Reference], [TransactionDate], [ForeignTotal], [BlockInvoicePayment] " &
                                      "FROM [cr].[PurchaseInvoice] WHERE [IsPosted] = 1 AND [BlockInvoicePayment] = @BlockInvoicePayment " &
                                      "AND (@SupplierId = 0 OR [InvoiceSupplierId] = @SupplierId) ORDER BY [TransactionDate], [PurchaseInvoiceNumber]"
                    cmd.Parameters.AddWithValue("@BlockInvoicePayment", unblockMode)
                    cmd.Parameters.AddWithValue("@SupplierId", supplierId)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(BlockInvoiceLine.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
