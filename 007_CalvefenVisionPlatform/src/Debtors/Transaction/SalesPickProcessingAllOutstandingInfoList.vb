' Lists pick-processing rows for every picker, fetched with both the picker filter and the saved
' flag cleared.
Namespace Debtors.Transaction
  <Serializable>
Public NotInheritable Class SalesPickProcessingAllOutstandingInfoList
    Inherits SalesPickProcessingInfoListBase(Of SalesPickProcessingAllOutstandingInfoList)

    Private Sub New()
    End Sub

    Private Overloads Sub DataPortal_Fetch()
        Fetch(False, False)
        End Sub

    End Class

End Namespace
