Imports Csla
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Inventory.Transaction

  ''' <summary>
  ''' Used to combine manufacture orders into one.
  ''' </summary>
  <Serializable>
  Partial Public Class ManufactureOrderMigrationCommand
    Inherits CommandBase

    Private _sourceOrders As List(Of TransactionFinderInfo)
    Private _newOrder As ManufactureOrder

    Private Sub New()
      ' Prevent Direct Creation
    End Sub

    Public Shared Function Execute(ByVal orders As List(Of TransactionFinderInfo),
                               ByVal newOrder As ManufactureOrder) As ManufactureOrder

      ' Checked before the data portal call so a non-empty target fails early; a Nothing newOrder
      ' also fails here, on Lines.
      If newOrder.Lines.Any Then Throw New ArgumentException("The new order cannot already contain transaction lines")

      Dim cmd As New ManufactureOrderMigrationCommand With {._newOrder = newOrder,
                                                          ._sourceOrders = orders}
      ' Use the command Execute returns, since its _newOrder carries the merged result.
      cmd = DataPortal.Execute(Of ManufactureOrderMigrationCommand)(cmd)
      Return cmd._newOrder

    End Function

#Region " Server side processing "

    ''' <summary>
    ''' Each source order's outstanding quantities move onto new lines of the new order; the
    ''' source lines keep only what was already issued less returned, and each source order is
    ''' processed again with its reduced quantities.
    ''' </summary>
    Protected Overrides Sub DataPortal_Execute()
      For Each source As TransactionFinderInfo In _sourceOrders
        Dim order As ManufactureOrder = ManufactureOrder.GetObject(_newOrder, source.Id)
        If ManufactureOrder.MoveOutstandingLines(order, _newOrder) Then order.Process()
      Next
    End Sub

#End Region

  End Class

End Namespace
