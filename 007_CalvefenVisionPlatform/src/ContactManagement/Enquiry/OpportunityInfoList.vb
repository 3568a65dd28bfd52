' Builds a read-only list of opportunity records for one id, filled from the
' crm.getOpportunityHistory stored procedure through the CSLA data portal. Callers go through
' GetList, as the constructor is private; the fetch unlocks the list, adds one OpportunityInfo per
' result row and locks it again.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports Calvefen.Vision.Platform.Core.Common

Namespace ContactManagement.Enquiry

  <Serializable()> _
  Public NotInheritable Class OpportunityInfoList
    Inherits CalvefenReadOnlyListBase(Of OpportunityInfoList, OpportunityInfo)

    Private Sub New()
      MyBase.New()
    End Sub

#Region "Shared Methods"

    Friend Shared Function GetList(ByVal CustomerId As Integer) As OpportunityInfoList
      Return DataPortal.Fetch(Of OpportunityInfoList)(New SingleCriteria(Of OpportunityInfoList, Integer)(CustomerId))
    End Function

#End Region

#Region "Data Access"

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of OpportunityInfoList, Integer))
      ' A read-only list refuses Add, so the lock is lifted while loading, and change events are
      ' muted so bound views are not notified per row; both are restored after the readers close.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False

      'Sql Command
      Using cm = Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[getOpportunityHistory]"

          ' The criteria value, given to GetList as CustomerId, is sent as the procedure's
          ' @CampaignId parameter.
          cmd.Parameters.AddWithValue("@CampaignId", criteria.Value)

          Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader())

            ' Read all opportunities
            While dr.Read
              Me.Add(OpportunityInfo.GetObject(dr))
            End While

          End Using
        End Using
      End Using

      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class


End Namespace
