' Builds the list of segment levels whose SegmentMask is not empty. Rows come back in descending
' SegmentLevelId order. The first row read is passed to AccountZoomLookupInfo as the last segment,
' so the highest configured level always appears first and carries Id 5. The parameterless fetch
' delegates with an empty date, which skips the modification-date filter.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

    <Serializable()> _
    Public NotInheritable Class AccountZoomLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of AccountZoomLookupInfoList, AccountZoomLookupInfo)


#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of AccountZoomLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AccountZoomLookupInfoList, Date?))

            IsReadOnly = False
            ' Change notifications are switched off while items are added and switched back on at
            ' the end, so bound controls are not told about each single Add.
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0}, {1} FROM {2} WHERE {3} <> '' ",
                                                        "SegmentLevelId",
                                                        "SegmentName",
                                                        "[gl].[SegmentLevel]",
                                                        "SegmentMask")

                    ' Rows are limited to those modified on or after the date only when a date is
                    ' supplied; the date goes in as a parameter, not as text in the query.
                    If (criteria.Value.HasValue) Then
                        cmd.CommandText &= String.Format(" AND {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    cmd.CommandText &= String.Format(" ORDER BY {0} DESC ",
                                                          "SegmentLevelId")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Example: levels 4, 2 and 1 are read in that order and yield Ids 5, 2 and
                        ' 1. An empty result skips both branches and leaves the list empty.
                        If dr.Read Then
                            Add(AccountZoomLookupInfo.GetObject(dr, True))
                            Do While dr.Read
                                Add(AccountZoomLookupInfo.GetObject(dr, False))
                            Loop
                        End If
                    End Using

                End Using

            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class
End Namespace
