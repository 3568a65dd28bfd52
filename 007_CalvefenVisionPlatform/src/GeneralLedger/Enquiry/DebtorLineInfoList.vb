' Loads a read-only list of debtor history lines for one project between two dates. GetList wraps
' the project id and dates in a criteria object and passes it to the data portal, which calls
' DataPortal_Fetch. That method runs a stored procedure and turns each returned row into a
' DebtorLineInfo through the generic ProjectTransactionLineInfo factory.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Enquiry

  <Serializable()> _
  Public Class DebtorLineInfoList
    Inherits CalvefenReadOnlyListBase(Of DebtorLineInfoList, DebtorLineInfo)

#Region " Factory Methods"

    Private Sub New()
      'Prevent Direct Creation
    End Sub

    Friend Shared Function GetList(ProjectId As Integer, StartDate As Date, EndDate As Date) As DebtorLineInfoList
      Return DataPortal.Fetch(Of DebtorLineInfoList)(New ProjectTransactionViewCriteria(StartDate, EndDate, ProjectId))
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The list is unlocked and its change events are muted only while rows are added, then locked
    ''' and re-enabled, so callers see only a finished read-only list.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProjectTransactionViewCriteria)
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False
      Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm As SqlCommand = mgr.Connection.CreateCommand()
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[gl].[getProjectDebtorHistoryLines]"

          With cm
            .Parameters.AddWithValue("@ProjectId", criteria.ProjectId)
            .Parameters.AddWithValue("@StartDate", criteria.StartDate)
            .Parameters.AddWithValue("@EndDate", criteria.EndDate)
          End With

          Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
            While dr.Read
              ' The factory reads the row the reader is on now, so it must be called inside the
              ' loop before the next Read moves the reader.
              Me.Add(ProjectTransactionLineInfo(Of DebtorLineInfo).GetObject(dr))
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
