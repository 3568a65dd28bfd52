' Loads cost categories into a read-only list of CostCategoryInfo items. The list holds either all
' rows or only the rows modified on or after a given time. Both fetch paths end in the criteria
' overload, which builds the query, walks the reader and adds one child per row. The list is
' unlocked only while that load runs.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.Data.SqlClient
Imports System
Imports System.Collections.Generic

Namespace JobCosting

  <Serializable()> _
  Public NotInheritable Class CostCategoryInfoList

    Inherits CalvefenReadOnlyListBase(Of CostCategoryInfoList, CostCategoryInfo)

#Region "Business Methods"

    Private Sub New()
      ' prevent direct create
    End Sub

#End Region

#Region "Data Access"
    'Load the list of cost category info objects. (Not the derived field)
    Private Overloads Sub DataPortal_Fetch()

      ' Forwards a Nothing date, so the criteria overload adds no WHERE clause and every row is
      ' returned.
      Me.DataPortal_Fetch(New SingleCriteria(Of CostCategoryInfoList, DateTime?)(Nothing))

    End Sub
    'Returns all modified cost categories since this time
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of CostCategoryInfoList, DateTime?))

      ' Opens the list for Add and silences list-changed events, so loading does not raise one
      ' event per row.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cn = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} ", "[jc].[CostCategory]")
          If criteria.Value.HasValue Then
            ' With a date given, for example, only rows whose LastModifiedOn equals or follows it
            ' are returned.
            cmd.CommandText += String.Format(" WHERE {0} >= {1}", "LastModifiedOn", "@LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)
          End If
          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              ' The same reader goes to each child, which copies the current row without advancing
              ' it.
              Me.Add(CostCategoryInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using

      ' Locks the list again and restores events once all rows are added.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
