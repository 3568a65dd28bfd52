' Lists pick-processing rows for every picker with the saved flag set, fetched through the shared
' base Fetch.
Namespace Debtors.Transaction
  <Serializable>
Public NotInheritable Class SalesPickProcessingAllSavedNotProcessedInfoList
    Inherits SalesPickProcessingInfoListBase(Of SalesPickProcessingAllSavedNotProcessedInfoList)

    Private Sub New()
    End Sub

    Private Overloads Sub DataPortal_Fetch()
        Fetch(False, True)
    End Sub

    End Class

End Namespace
