' Loads every row of the [fa].[Location] table, or only rows modified since a given moment, into a
' read-only list of LocationInfo items, one item per reader row. The parameterless fetch delegates
' to the criteria fetch with an empty date, and the list is unlocked only while the load runs.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

#Region " LocationInfoList "

    <Serializable()> _
    Public NotInheritable Class LocationInfoList
        Inherits CalvefenReadOnlyListBase(Of LocationInfoList, LocationInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a LocationInfoList collection.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' A criteria holding Nothing has no value, so the query below gets no WHERE clause and
            ' the whole table is read.
            Me.DataPortal_Fetch(New SingleCriteria(Of LocationInfoList, Nullable(Of Date))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LocationInfoList, Date?))
            ' Adding is only possible while the list is not read-only, and change events are muted
            ' so consumers do not get one notification per row; both flags are restored once the
            ' reader is done.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT *
                              FROM {0}", "[fa].[Location]")

                    ' With a date, the text becomes SELECT * FROM [fa].[Location] WHERE
                    ' LastModifiedOn >= @LastRetrievalDate, so only rows changed at or after that
                    ' moment come back.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While sdr.Read()
                            Me.Add(LocationInfo.GetObject(sdr))
                        End While
                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

End Namespace
