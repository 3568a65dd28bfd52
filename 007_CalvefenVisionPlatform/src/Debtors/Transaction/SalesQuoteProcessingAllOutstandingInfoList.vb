Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction
  ''' <summary>
  '''   Represents a readonly list of outstanding sales quotes
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class SalesQuoteProcessingAllOutstandingInfoList
    Inherits SalesQuoteProcessingInfoListBase(Of SalesQuoteProcessingAllOutstandingInfoList)

#Region " Factory Methods "

    ''' <summary>
    '''   Resolution of a SalesQuoteProcessingAllOutstandingInfoList success
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    '''   Retrieves a SalesQuoteProcessingAllOutstandingInfoList object
    ''' </summary>
    Private Sub DataPortal_Fetch()
      ' Load our list
      Fetch(Saved:=False)
    End Sub

#End Region

  End Class
End Namespace
