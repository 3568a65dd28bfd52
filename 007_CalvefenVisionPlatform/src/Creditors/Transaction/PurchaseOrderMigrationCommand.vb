Imports Calvefen.Vision.Platform.Core.Transaction
Imports Csla.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' Provides for the migration of order lines from existing 
    ''' orders to a new order or quote
    ''' </summary>
    <Serializable()> _
    Partial Public Class PurchaseOrderMigrationCommand
        Inherits Csla.CommandBase

        ''' <summary>
        ''' These are the orders whose lines are moved off onto the new order.
        ''' </summary>
        Private _sourceOrders As List(Of TransactionFinderInfo)

        ''' <summary>
        ''' The order or quote the lines are moved onto; it is handed back unsaved.
        ''' </summary>
        Private _newOrder As PurchaseOrder

        ''' <summary>
        ''' Each source order's outstanding quantities move onto new lines of the new order; the
        ''' source lines keep only what was already delivered or invoiced, and each source order is
        ''' processed again with its reduced quantities.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            For Each source As TransactionFinderInfo In _sourceOrders
                Dim order As PurchaseOrder = PurchaseOrder.GetObject(_newOrder, source.Id)
                If PurchaseOrder.MoveOutstandingLines(order, _newOrder) Then order.Process()
            Next
        End Sub

        Private Sub New()
            'Constructor restrictions
        End Sub

        ''' <summary>
        ''' Migrates the lines from the list of orders to the new order
        ''' </summary>
        ''' <param name="orders">Orders the lines will be removed from</param>
        ''' <param name="newOrder">Order or quote the lines will be added to</param>
        Public Shared Function Execute(orders As List(Of TransactionFinderInfo), newOrder As PurchaseOrder) As PurchaseOrder
            'Check that there are no lines on the new order
            If newOrder.Lines.Any() Then
                ' Lines are moved onto an empty order only, so existing lines are never mixed in.
                Throw New ArgumentException("The new order cannot already contain transaction lines")
            End If
            'If the supplier isn't set, don't move across the lines
            If newOrder.BrokenRulesCollection.Any(Function(obj) obj.Severity = RuleSeverity.Error AndAlso obj.Property = "Supplier") Then
                Throw New ArgumentException("The new order must have a valid supplier")
            End If
            'Create the command, set the properties and execute
            Dim cmd As New PurchaseOrderMigrationCommand With {._newOrder = newOrder, ._sourceOrders = orders}
            cmd = Csla.DataPortal.Execute(cmd)
            Return cmd._newOrder
        End Function


    End Class

End Namespace
