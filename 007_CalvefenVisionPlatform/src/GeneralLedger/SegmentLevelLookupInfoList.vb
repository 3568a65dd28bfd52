' Builds a read-only collection of segment levels from [gl].[SegmentLevel], optionally limited to
' rows modified on or after a given date. The parameterless fetch passes a null date, which loads
' the whole table. Rows whose mask is empty are skipped, and each kept row becomes a child item
' created from the same open reader.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger
<Serializable()> _
Public NotInheritable Class SegmentLevelLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of SegmentLevelLookupInfoList, SegmentLevelLookupInfo)

#Region " Business Methods "
#End Region

#Region " Data Access "
    Private Sub New()

    End Sub

    Private Overloads Sub DataPortal_Fetch()
        ' A Nothing criteria value makes HasValue False, so no WHERE clause is added.
        DataPortal_Fetch(New SingleCriteria(Of SegmentLevelLookupInfoList, Date?)(Nothing))
    End Sub
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SegmentLevelLookupInfoList, Date?))

        ' CSLA read-only lists refuse Add while IsReadOnly is True, so the flag must be lifted
        ' before filling.
        Me.IsReadOnly = False 'Lifted READ ONLY until the list is filled

        ' Suppresses a ListChanged event for every added item during the bulk load.
        Me.RaiseListChangedEvents = False
        Using cm = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

            Using cmd = cm.Connection.CreateCommand()

                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} ", _
                "[gl].[SegmentLevel]")

                If criteria.Value.HasValue Then
                    ' With a date, the query becomes SELECT * FROM [gl].[SegmentLevel] WHERE
                    ' LastModifiedOn >= @LastRetrievalDate, so rows modified exactly at that date
                    ' are included.
                    cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", _
                                                            "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If


                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read

                        ' Segment levels with an empty mask are left out of the lookup list.
                        If dr.GetString("SegmentMask").Length > 0 Then
                            Me.Add(SegmentLevelLookupInfo.GetObject(dr))
                        End If


                    End While
                End Using

            End Using

        End Using

        ' Locks the list again and re-enables change notifications once every row has been read.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class

End Namespace
