' Lists pick-processing rows for the current user only, fetched with OnlyMine set and Saved
' cleared.
Namespace Debtors.Transaction
  <Serializable>
    Public NotInheritable Class SalesPickProcessingAllMyOutstandingInfoList
        Inherits SalesPickProcessingInfoListBase(Of SalesPickProcessingAllMyOutstandingInfoList)

        Private Sub New()
    End Sub

    Private Overloads Sub DataPortal_Fetch()
            Fetch(True, False)
        End Sub

    End Class

End Namespace
