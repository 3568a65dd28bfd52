Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Creditors.Transaction

    ''' <summary>
    ''' Serializable so the list can be passed through the Csla data portal.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class PurchaseOrderProcessingAllSavedNotProcessedInfoList
        Inherits PurchaseOrderProcessingInfoListBase(Of PurchaseOrderProcessingAllSavedNotProcessedInfoList)

#Region " Constructors "

        Private Sub New()
            'prevent instantiation
        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()
            ' Only the flag pattern passed to the shared base Fetch distinguishes this list; here
            ' only the third flag is set.
            Fetch(False, False, True)
        End Sub

#End Region

    End Class

End Namespace
