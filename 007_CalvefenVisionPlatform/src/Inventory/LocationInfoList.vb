' Builds a read-only list of LocationInfo items for every location not flagged as virtual,
' optionally limited to rows changed since a given date. The parameterless fetch delegates to the
' criteria fetch with an empty date, so both share one query that the date criteria extends. Each
' reader row becomes one child through LocationInfo.GetObject.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class LocationInfoList
        Inherits CalvefenReadOnlyListBase(Of LocationInfoList, LocationInfo)

#Region "   Constructor"
        Private Sub New()
            ' require use of factory methods
        End Sub
#End Region

#Region "   Data Access..."

#Region "   Root Methods"

        ''' <summary>
        ''' Passing Nothing as the date means no LastModifiedOn filter is added, so all non-virtual
        ''' locations are returned.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            Call DataPortal_Fetch(New SingleCriteria(Of LocationInfoList, Nullable(Of Date))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LocationInfoList, Nullable(Of Date)))

            ' The list must be writable while items are added, and change events are held back so
            ' bound clients see no event per item; both flags are restored after the load.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cn As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} WHERE {5} = @FalseValue",
                                                   "LocationId",
                                                   "Code",
                                                   "Description",
                                                   "IsActive",
                                                   "[ic].[Location]",
                                                   "IsVirtual")
                    ' Comparing IsVirtual with a False parameter leaves virtual locations out of
                    ' the list.
                    cm.Parameters.AddWithValue("@FalseValue", False)


                    If criteria.Value.HasValue Then
                        ' The filter is inclusive: a location changed exactly at the given time is
                        ' returned again.
                        cm.CommandText &= String.Format(" AND {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While dr.Read
                            Me.Add(LocationInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class
End Namespace
