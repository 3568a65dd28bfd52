' Loads every sales stage, together with its settings for one sales process, as a read-only list.
' GetList hands the process id to Child_Fetch through CSLA's FetchChild. Child_Fetch runs one
' query and turns each row into a SalesStageDetailInfo. The list is opened for writing only while
' rows are added and is locked again afterwards.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace ContactManagement

  <Serializable()>
  Public NotInheritable Class SalesStageDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesStageDetailInfoList, SalesStageDetailInfo)

#Region " Factory "

    ' <summary>
    ' Returns a Read-Only list of <see cref="SalesStageDetailInfo"/> for a specified Sales Process.
    ' </summary>
    Friend Shared Function GetList(ByVal SalesProcessId As Integer) As SalesStageDetailInfoList

      Return DataPortal.FetchChild(Of SalesStageDetailInfoList)(SalesProcessId)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal SalesProcessId As Integer)

      ' Add works only while IsReadOnly is False, so the flag is lifted for the load and restored
      ' at the end.
      IsReadOnly = False

      RaiseListChangedEvents = False

      Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = cm.Connection.CreateCommand()

          cmd.CommandType = CommandType.Text

          ' The process filter sits in the LEFT JOIN's ON clause rather than in a WHERE clause, so
          ' every row of SalesStage is returned. Stages outside the process come back with null
          ' process columns and a StageTypeId of 1 from the IIF. Example: with stages A and B and
          ' only A in process 5, GetList(5) returns both, and B's SalesProcessId, Processable,
          ' SortOrder and Probability are null. Placeholder {6} is reused in the ON clause for
          ' SalesProcessId.
          cmd.CommandText = String.Format("SELECT SS.{0}," & vbCrLf &
                                          "                                     SS.{1}," & vbCrLf &
                                          "                                     SS.{2}," & vbCrLf &
                                          "                                     SS.{3}," & vbCrLf &
                                          "                                     IIF(SPS.{4} IS NULL, 1, SPS.{5}) AS StageTypeId," & vbCrLf &
                                          "                                     SPS.{6}," & vbCrLf &
                                          "                                     SPS.{7}," & vbCrLf &
                                          "                                     SPS.{8}," & vbCrLf &
                                          "                                     SPS.{9}" & vbCrLf &
                                          "                                FROM {10} SS" & vbCrLf &
                                          "                                LEFT OUTER JOIN {11} SPS" & vbCrLf &
                                          "                                  ON SS.{12} = SPS.{13}" & vbCrLf &
                                          "                                 AND SPS.{6} = @SalesProcessId", _
                                          "SalesStageId", _
                                          "Code", _
                                          "Description", _
                                          "IsActive", _
                                          "StageTypeId", _
                                          "StageTypeId", _
                                          "SalesProcessId", _
                                          "Processable", _
                                          "SortOrder", _
                                          "Probability", _
                                          "[crm].[SalesStage]", _
                                          "[crm].[SalesProcessStage]", _
                                          "SalesStageId", _
                                          "SalesStageId")

          ' @SalesProcessId is used only in the join condition.
          cmd.Parameters.AddWithValue("@SalesProcessId", SalesProcessId)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
            While edr.Read()
              Me.Add(SalesStageDetailInfo.GetObject(edr))
            End While
          End Using

        End Using
      End Using

      ' Locks the list again. RaiseListChangedEvents is restored after this, so the load itself
      ' raises no change events.
      IsReadOnly = True

      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
