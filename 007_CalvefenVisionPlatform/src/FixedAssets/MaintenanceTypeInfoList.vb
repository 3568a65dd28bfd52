' Builds the read-only list of all maintenance types, or only those modified since a given date,
' with one MaintenanceTypeInfo per row of [fa].[MaintenanceType]. The parameterless fetch forwards
' an empty date to the criteria fetch, which runs the query and hands each reader row to
' MaintenanceTypeInfo.GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
    ''' <summary>
    ''' Containes all MaintenanceTypeInfo objects
    ''' LookupInfoList object to support child-parent relationships.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MaintenanceTypeInfoList
        Inherits CalvefenReadOnlyListBase(Of MaintenanceTypeInfoList, MaintenanceTypeInfo)

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a MaintenanceTypeInfoList collection.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' An empty Nullable(Of Date) means no date filter, so every row is returned.
            Me.DataPortal_Fetch(New SingleCriteria(Of MaintenanceTypeInfoList, Nullable(Of Date))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MaintenanceTypeInfoList, Nullable(Of Date)))
            ' The list is unlocked and its change events muted for the bulk load; both are
            ' restored at the end, so callers get back a read-only list.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT *
                              FROM {0}", "[fa].[MaintenanceType]")

                    ' With a date, only rows whose LastModifiedOn is on or after it are selected.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While sdr.Read()
                            Me.Add(MaintenanceTypeInfo.GetObject(sdr))
                        End While
                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
