' Fetches the read-only drill-down history lines for one audit number. GetList wraps the number in
' a SingleCriteria and calls the root Fetch, which runs DataPortal_Fetch. Each matching row
' becomes a DrillDownHistoryLineInfo through its GetObject.
Imports Calvefen.Vision.Platform.Core

Namespace Viewer.Enquiry
  <Serializable()> _
  Public Class DrillDownHistoryLineInfoList
    Inherits CalvefenReadOnlyListBase(Of DrillDownHistoryLineInfoList, DrillDownHistoryLineInfo)

#Region " Constructors "

    Private Sub New()
      ' prevent direct creation
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function GetList(ByVal auditNo As String) As DrillDownHistoryLineInfoList
      Return Csla.DataPortal.Fetch(Of DrillDownHistoryLineInfoList)(New Csla.SingleCriteria(Of DrillDownHistoryLineInfo, String)(auditNo))
    End Function

    Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of DrillDownHistoryLineInfo, String))
      ' The list is unlocked for Add and events are muted during the load.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' Only the fixed table and column names are formatted into the SQL. The audit number
          ' stays a bound parameter.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @AuditNo", "[cm].[TransactionDrillDownList]", "AuditNo")

          cmd.Parameters.AddWithValue("@AuditNo", criteria.Value)

          Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            Do While dr.Read
              Me.Add(DrillDownHistoryLineInfo.GetObject(dr))
            Loop
          End Using

        End Using
      End Using

      ' Relocks the list and turns notifications back on once all rows are added.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
