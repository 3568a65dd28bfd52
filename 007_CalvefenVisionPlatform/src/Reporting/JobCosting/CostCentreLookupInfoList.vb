' Builds the read-only cost centre lookup list: a (None) placeholder first, then one
' CostCentreLookupInfo per row of [jc].[CostCentre]. The parameterless fetch reads every row. The
' dated fetch keeps only rows whose LastModifiedOn is at or after the given time. Change
' notifications are off while loading and are turned back on, together with the read-only flag, at
' the end.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Reporting.JobCosting

    <Serializable>
    Public NotInheritable Class CostCentreLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of CostCentreLookupInfoList, CostCentreLookupInfo)

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of CostCentreLookupInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of CostCentreLookupInfoList, Date?))
            Me.IsReadOnly = False
            ' Keeps bound controls from being notified once for every item added during the load.
            MyBase.RaiseListChangedEvents = False

            ' Added before the query runs, so the placeholder always sits at index 0. With three
            ' matching rows, for example, the list holds four items.
            Add(CostCentreLookupInfo.NewObject())

            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format(
                        "SELECT {0},{1},{2},{3} FROM {4}",
                         "CostCentreId",
                         "Code",
                         "Description",
                         "IsActive",
                         "[jc].[CostCentre]")

                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Add(CostCentreLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            MyBase.RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
