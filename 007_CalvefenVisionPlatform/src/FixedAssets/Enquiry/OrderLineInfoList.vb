' Fetches the purchase order lines of one fixed asset within a date range. GetList sends a
' criteria object through the data portal to DataPortal_Fetch. That method calls the
' getFixedAssetOrderLines stored procedure and adds one OrderLineInfo for each returned row.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Common.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace FixedAssets.Enquiry

  <Serializable()> _
  Public Class OrderLineInfoList
    Inherits CalvefenReadOnlyListBase(Of OrderLineInfoList, OrderLineInfo)

#Region " Constructor "

    Private Sub New()
      'Prevent direct creation
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetList(startDate As Date, endDate As Date, fixedAssetId As Integer) As OrderLineInfoList
      Return DataPortal.Fetch(Of OrderLineInfoList)(New FixedAssetTransactionViewCriteria(startDate, endDate, fixedAssetId))
    End Function

#End Region

#Region " Data Access "

#Region " Retrieval "

    ''' <summary>
    ''' The list is made writable and change events are suppressed while rows are added. Both are
    ''' restored afterwards, so consumers receive a read-only list and no per-row events.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As FixedAssetTransactionViewCriteria)
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[fa].[getFixedAssetOrderLines]"

          cmd.Parameters.AddWithValue("@FixedAssetId", criteria.FixedAssetId)
          cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

          ' Each loop pass advances the reader one row before GetObject consumes it, so every
          ' returned row becomes exactly one list item.
          Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
            While edr.Read
              Me.Add(OrderLineInfo.GetObject(edr, TransactionType.PurchaseDelivery))
            End While
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

#End Region

  End Class

End Namespace
