Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports System.Data.SqlClient

Namespace Debtors.Transaction
  ''' <summary>
  ''' Shared loader for the quote processing lists. The outstanding list fetches with Saved False,
  ''' the saved list with True. Each fetch first flushes DetailInfoCache, so customer activity and
  ''' currency formats are re-read.
  ''' </summary>
  <Serializable()>
  Public MustInherit Class SalesQuoteProcessingInfoListBase(Of L As SalesQuoteProcessingInfoListBase(Of L))
    Inherits CalvefenReadOnlyListBase(Of L, SalesQuoteProcessingInfo)

#Region " Factory Methods "

    ''' <summary>
    '''   Loads the list
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    '''   Retrieves a list of sales quotes for processing
    ''' </summary>
    Protected Sub Fetch(ByVal Saved As Boolean)
      ' Flush Cache
      DetailInfoCache.GetCache.Flush()

      ' Set object to allow fetch again
      Me.IsReadOnly = False

      ' Set list to not raise change events
      Me.RaiseListChangedEvents = False

      ' Fetch
      ' using our database manager
      Using cmm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' and a database command
        Using cmd As SqlCommand = cmm.Connection.CreateCommand
          ' to mark this as a stored procedure
          cmd.CommandType = CommandType.StoredProcedure
          ' specify what procedure to run
          cmd.CommandText = "[dr].[getSalesQuotesForProcessing]"
          ' set our timeout ( clearly this could take a while )
          cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
          ' set our argument(s)
          cmd.Parameters.AddWithValue("@Saved", Saved)
          ' Now execute our command
          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            ' And turn each record into a data object
            While edr.Read
              ' Saved is passed to every row. All rows of the saved list report CanOrder,
              ' CanDeliver and CanInvoice as False.
              Me.Add(SalesQuoteProcessingInfo.GetObject(edr, Saved))
            End While
          End Using
        End Using
      End Using

      ' Flag the object as ready only
      Me.IsReadOnly = True

      ' Set list to raise change events
      Me.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class
End Namespace
