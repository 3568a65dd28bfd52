' Loads the segments of one SegmentPriorityLevel into a lookup list headed by a "None"
' placeholder. GetList wraps the level in a SingleCriteria and asks the data portal to fetch.
' DataPortal_Fetch then queries the segment table for rows whose SegmentLevelId equals that level
' and builds one item per row.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger.Segment

Namespace Reporting.GeneralLedger

    <Serializable()> _
    Public NotInheritable Class SegmentLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of SegmentLookupInfoList, SegmentLookupInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Every call runs a new query; nothing is cached, unlike the account type list.
        ''' </summary>
        Public Shared Function GetList(ByVal level As SegmentPriorityLevel) As SegmentLookupInfoList
            Return DataPortal.Fetch(Of SegmentLookupInfoList)(New SingleCriteria(Of SegmentLookupInfoList, SegmentPriorityLevel)(level))
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SegmentLookupInfoList, SegmentPriorityLevel))
            IsReadOnly = False

            ' Added before reading, so the placeholder stays first even when the level has no
            ' segments.
            Add(SegmentLookupInfo.NewObject())

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2} " &
                                                    "FROM {3} WHERE {4} = @SegmentLevel",
                                                    "SegmentId",
                                                    "SegmentCode",
                                                    "SegmentDescription",
                                                    "[gl].[Segment]",
                                                    "SegmentLevelId")

                    ' The enum is converted to its integer value for the comparison with
                    ' SegmentLevelId. For example, a level whose underlying value is 2 matches
                    ' rows with SegmentLevelId 2.
                    cmd.Parameters.AddWithValue("@SegmentLevel", Convert.ToInt32(criteria.Value))

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Add(SegmentLookupInfo.GetObject(dr))
                        Loop
                    End Using

                End Using
            End Using
            IsReadOnly = True

        End Sub

#End Region

    End Class
End Namespace
