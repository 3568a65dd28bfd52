Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction
  ''' <summary>
  '''   Represents a readonly list of saved sales quotes
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class SalesQuoteProcessingAllSavedNotProcessedInfoList
    Inherits SalesQuoteProcessingInfoListBase(Of SalesQuoteProcessingAllSavedNotProcessedInfoList)

#Region " Factory Methods "

    ''' <summary>
    '''   Resolution of a SalesQuoteProcessingAllSavedNotProcessedInfoList success
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    '''   Retrieves a SalesQuoteProcessingAllSavedNotProcessedInfoList object
    ''' </summary>
    Private Sub DataPortal_Fetch()
      ' Load our list
      Fetch(Saved:=True)
    End Sub

#End Region

  End Class
End Namespace
