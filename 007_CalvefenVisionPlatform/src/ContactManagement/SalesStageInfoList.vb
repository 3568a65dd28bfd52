' Fills a read-only list of SalesStageInfo from the getSalesStageInfo stored procedure, optionally
' passing a last-retrieval date. The list is unlocked with change events off while rows are
' appended, then locked again with events back on.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace ContactManagement

  <Serializable()>
  Public NotInheritable Class SalesStageInfoList

    Inherits CalvefenReadOnlyListBase(Of SalesStageInfoList, SalesStageInfo)

#Region " Factory Methods "

    Private Sub New()
      ' forcing use of factory methods
    End Sub


    ''' <summary>
    ''' The parameterless fetch passes a Nothing date, so the procedure is called without a date
    ''' parameter.
    ''' </summary>
    Private Sub DataPortal_Fetch()
      DataPortal_Fetch(New SingleCriteria(Of SalesStageInfoList, Date?)(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesStageInfoList, Date?))

      MyBase.IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = cm.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[getSalesStageInfo]"

          If criteria.Value.HasValue Then
            cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
          End If

          Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)

            ' Adds one SalesStageInfo per row, so an empty result leaves an empty list.
            While edr.Read

              Me.Add(SalesStageInfo.GetObject(edr))

            End While

          End Using
        End Using
      End Using

      MyBase.IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
