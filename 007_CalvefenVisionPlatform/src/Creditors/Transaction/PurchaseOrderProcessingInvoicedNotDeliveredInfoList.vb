' Lists purchase orders that are invoiced but not delivered, fetching through the shared base with
' Saved off.
Namespace Creditors.Transaction

<Serializable()> _
Public NotInheritable Class PurchaseOrderProcessingInvoicedNotDeliveredInfoList
Inherits PurchaseOrderProcessingInfoListBase(Of PurchaseOrderProcessingInvoicedNotDeliveredInfoList)

    Private Sub New()

    End Sub

    Private Sub DataPortal_Fetch()

        Call Me.Fetch(True, False, False)

    End Sub

End Class

End Namespace
