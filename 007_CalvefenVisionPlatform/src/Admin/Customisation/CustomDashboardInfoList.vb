Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Admin.Customisation

  ''' <summary>
  ''' A list of lookups to be used as a menu.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class CustomDashboardInfoList
    Inherits CalvefenReadOnlyListBase(Of CustomDashboardInfoList, CustomDashboardInfo)

#Region " Business Methods "

#End Region

#Region " Authorisation Rules "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private constructor, so the list is only built through the data portal, which fills it in
    ''' DataPortal_Fetch.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Retrieves the list from the database
    ''' </summary>
    Private Sub DataPortal_Fetch()

      ' Read-only lists reject Add, so the flag is lifted only while the rows are loaded and is
      ' set again once the reader is closed.
      Me.IsReadOnly = False
      ' Turning off ListChanged keeps bound controls from refreshing once per row while the list
      ' fills.
      Me.RaiseListChangedEvents = False
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm As SqlCommand = cn.Connection.CreateCommand
          cm.CommandType = CommandType.Text
          ' String.Format only splices in fixed column and table names; rows come back ordered by
          ' SortOrder, so list order is display order, and rows sharing a SortOrder keep whatever
          ' order the server returns.
          cm.CommandText = String.Format("SELECT {0}, 
                                     {1}, 
                                     {2}, 
                                     {3}, 
                                     {4}, 
                                     {5}, 
                                     {6}, 
                                     {7} 
                              FROM {8}
                             ORDER BY {9}",
                                         "CustomDashboardId",
                                         "Title",
                                         "Caption",
                                         "IsActive",
                                         "RibbonPageId",
                                         "Tooltip",
                                         "SortOrder",
                                         "Icon",
                                         "[admin].[CustomDashboard]",
                                         "SortOrder")

          Using dr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
            With dr
              While .Read
                ' Each row becomes one CustomDashboardInfo, built from the reader at its current
                ' position.
                Me.Add(CustomDashboardInfo.GetObject(dr))
              End While
            End With
          End Using
        End Using
      End Using
      Me.IsReadOnly = True
      ' Events come back on only after the last row is added, so bound consumers see the finished
      ' list.
      Me.RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
