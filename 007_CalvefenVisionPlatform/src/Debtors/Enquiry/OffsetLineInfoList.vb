' Loads a read-only list of offset lines for one transaction id through the CSLA data portal.
' GetList passes the id as criteria, and DataPortal_Fetch runs the dr.getOffsetLines stored
' procedure and adds one child object per reader row.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Debtors.Enquiry
<Serializable()> _
Public Class OffsetLineInfoList
  Inherits CalvefenReadOnlyListBase(Of OffsetLineInfoList, OffsetLineInfo)

  Private Sub New()
    'prevent direct creation
  End Sub

  Friend Shared Function GetList(Id As Integer) As OffsetLineInfoList
    Return DataPortal.Fetch(Of OffsetLineInfoList)(New SingleCriteria(Of OffsetLineInfoList, Integer)(Id))
  End Function

  Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of OffsetLineInfoList, Integer))
    ' While rows are added, the list is unlocked and change notifications are muted. Both are
    ' restored at the end, so callers receive a locked list.
    Me.IsReadOnly = False
    Me.RaiseListChangedEvents = False
    Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Using cm = cn.Connection.CreateCommand()
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "[dr].[getOffsetLines]"
        cm.Parameters.AddWithValue("@TransactionId", criteria.Value)

        Using sdr = New ExtendedSafeDataReader(cm.ExecuteReader)
          While sdr.Read
            Me.Add(OffsetLineInfo.GetObject(sdr))
          End While
        End Using
      End Using
    End Using
    Me.IsReadOnly = True
    Me.RaiseListChangedEvents = True
  End Sub
End Class
End Namespace
