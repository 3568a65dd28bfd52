' Four sealed read-only lists of sales orders awaiting processing, which differ only in the flag
' combination they pass to the shared Fetch in SalesOrderProcessingInfoListBase. That Fetch runs
' one stored procedure and builds the items. Each list sets at most one flag, so each class maps
' to a single filter: all outstanding, invoiced not delivered, delivered not invoiced, or saved
' not processed.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Debtors.Transaction

#Region " Type-safe List Wrappers "

    <Serializable()> Public NotInheritable Class SalesOrderProcessingAllOutstandingInfoList : Inherits SalesOrderProcessingInfoListBase(Of SalesOrderProcessingAllOutstandingInfoList)
#Region " Factory Methods "
        Private Sub New()
        End Sub
#End Region

#Region " Data Access "
        Private Sub DataPortal_Fetch()
            ' With all three flags false, this list asks for the unfiltered outstanding view.
            MyBase.Fetch(InvoicedNotDelivered:=False, DeliveredNotInvoiced:=False, Saved:=False)
        End Sub
#End Region
    End Class

    <Serializable()> Public NotInheritable Class SalesOrderProcessingInvoicedNotDeliveredInfoList : Inherits SalesOrderProcessingInfoListBase(Of SalesOrderProcessingInvoicedNotDeliveredInfoList)
#Region " Factory Methods "
        Private Sub New()
        End Sub
#End Region

#Region " Data Access "
        Private Sub DataPortal_Fetch()
            MyBase.Fetch(InvoicedNotDelivered:=True, DeliveredNotInvoiced:=False, Saved:=False)
        End Sub
#End Region
    End Class

    <Serializable()> Public NotInheritable Class SalesOrderProcessingDeliveredNotInvoicedInfoList : Inherits SalesOrderProcessingInfoListBase(Of SalesOrderProcessingDeliveredNotInvoicedInfoList)
#Region " Factory Methods "
        Private Sub New()
        End Sub
#End Region

#Region " Data Access "
        Private Sub DataPortal_Fetch()
            MyBase.Fetch(InvoicedNotDelivered:=False, DeliveredNotInvoiced:=True, Saved:=False)
        End Sub
#End Region
    End Class

    <Serializable()> Public NotInheritable Class SalesOrderProcessingAllSavedNotProcessedInfoList : Inherits SalesOrderProcessingInfoListBase(Of SalesOrderProcessingAllSavedNotProcessedInfoList)
#Region " Factory Methods "
        Private Sub New()
        End Sub
#End Region

#Region " Data Access "
        Private Sub DataPortal_Fetch()
            ' Saved is also handed to each item's GetObject, so this is the only list whose items
            ' are built with Saved true.
            MyBase.Fetch(InvoicedNotDelivered:=False, DeliveredNotInvoiced:=False, Saved:=True)
        End Sub
#End Region
    End Class

#End Region

End Namespace
