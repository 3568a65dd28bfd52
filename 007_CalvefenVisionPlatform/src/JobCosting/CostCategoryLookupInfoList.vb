' Loads cost categories into a read-only list of CostCategoryLookupInfo items, which can feed
' lookups through ILookupInfo. The list holds either every row or only the rows modified on or
' after a given time. Both fetch paths end in the criteria overload, which queries
' [jc].[CostCategory] and adds one child per reader row while the list is briefly unlocked.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.Data.SqlClient
Imports System
Imports System.Collections.Generic

Namespace JobCosting

  <Serializable()> _
  Public NotInheritable Class CostCategoryLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of CostCategoryLookupInfoList, CostCategoryLookupInfo)

#Region "Business Methods"

    Private Sub New()
      ' prevent direct create
    End Sub

#End Region

#Region "Data Access"
    'Load the list of cost category info objects. (Not the derived field)
    Private Overloads Sub DataPortal_Fetch()

      ' A Nothing date makes the criteria overload skip the WHERE clause, so every row is loaded.
      Me.DataPortal_Fetch(New SingleCriteria(Of CostCategoryLookupInfoList, DateTime?)(Nothing))

    End Sub


    'Returns all modified cost categories since this time
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of CostCategoryLookupInfoList, DateTime?))

      ' Unlocks Add and mutes list-changed events for the duration of the load.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cn = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} ", "[jc].[CostCategory]")
          If criteria.Value.HasValue Then
            ' For example, a given date returns only rows whose LastModifiedOn is that time or
            ' later.
            cmd.CommandText += String.Format(" WHERE {0} >= {1}", "LastModifiedOn", "@LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)
          End If
          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              ' Each child reads the reader's current row, so the loop alone advances it.
              Me.Add(CostCategoryLookupInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using

      ' Locks the list again and turns events back on after the last row.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
