Namespace Creditors.Transaction

    <Serializable()>
    Public NotInheritable Class PurchaseOrderProcessingDeliveredNotInvoicedInfoList
        Inherits PurchaseOrderProcessingInfoListBase(Of PurchaseOrderProcessingDeliveredNotInvoicedInfoList)

#Region " Constructors "

        ''' <summary>
        ''' The private constructor means instances can only come through the data portal fetch
        ''' below.
        ''' </summary>
        Private Sub New()
            'prevent instantiation
        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()
            ' This list differs from its siblings only in the flags passed to the base Fetch; here
            ' only the second flag is set.
            Fetch(False, True, False)
        End Sub

#End Region

    End Class

End Namespace
