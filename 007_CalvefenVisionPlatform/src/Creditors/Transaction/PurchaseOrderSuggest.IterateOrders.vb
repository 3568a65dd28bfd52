' Lazily yields one purchase order for each suggested order header that has selected lines, after
' checking that orders may be generated.
Imports Calvefen.Vision.Platform.Core
Namespace Creditors.Transaction

  Partial Public NotInheritable Class PurchaseOrderSuggest
    Inherits CalvefenGeneralBusinessBase(Of PurchaseOrderSuggest)

#Region "Enumeration"

    Public Iterator Function IterateOrders() As IEnumerable(Of PurchaseOrder)
      ' As an iterator, this check runs only when enumeration starts, not when IterateOrders is
      ' called.
      If Me.CanGenerateOrders() = False Then
        Throw New InvalidOperationException("Unable to generate orders due to security access, broken rules or no lines selected")
      End If

      For Each suggested As PurchaseOrderHeaderSuggest In Me.SuggestedOrders
        ' Headers with no selected lines yield nothing, so there can be fewer orders than
        ' suggested headers.
        If suggested.HasSelectedLines() = False Then Continue For
        Yield suggested.OnGenerateOrderReadyToProcess()
      Next
    End Function

#End Region


  End Class

End Namespace
