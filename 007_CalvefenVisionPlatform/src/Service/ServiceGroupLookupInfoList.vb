' Loads service group rows into a read-only list of ServiceGroupLookupInfo for lookup combos. The
' parameterless fetch forwards a null date, which loads every row, while a date keeps only rows
' whose LastModifiedOn is at or after it. While rows are added, the list is made writable and
' list-change events are muted, then both are restored once the connection is released. Each
' reader row becomes one item through ServiceGroupLookupInfo.GetObject.
Imports Csla
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Data


Namespace Service


  <Serializable()> _
  Public NotInheritable Class ServiceGroupLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceGroupLookupInfoList, ServiceGroupLookupInfo)


#Region " Factory Methods "

    ''' <summary>
    ''' Standard use for lookup combos.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region " Data Access "


    Private Overloads Sub DataPortal_Fetch()

      ' A null date leaves the WHERE clause off, so this returns the full table.
      DataPortal_Fetch(New SingleCriteria(Of ServiceGroupLookupInfoList, Date?)(Nothing))

    End Sub
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceGroupLookupInfoList, Date?))
      ' Add needs the list writable, and muting events stops bound controls refreshing once per
      ' added row.
      Me.IsReadOnly = False
      MyBase.RaiseListChangedEvents = False

      Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4}", "ServiceGroupId", _
                                          "Code", "Description", _
                                          "IsActive", "[sv].[ServiceGroup]")


          ' With a date, the filter is inclusive: a row modified exactly at that moment is
          ' returned.
          If criteria.Value.HasValue Then
            cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            Do While dr.Read
              Me.Add(ServiceGroupLookupInfo.GetObject(dr))
            Loop

          End Using
        End Using
      End Using

      ' Runs after every Using block has closed, so the list is locked and events resume only
      ' after all rows are in.
      Me.IsReadOnly = True
      MyBase.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class


End Namespace
