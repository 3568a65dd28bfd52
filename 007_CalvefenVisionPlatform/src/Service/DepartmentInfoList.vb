' Loads DepartmentInfo items from [sv].[Department] into a read-only list, taking either every row
' or only those modified at or after a given time. The parameterless fetch delegates with a null
' date, which means no filter.
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Service
    <Serializable()>
    Public NotInheritable Class DepartmentInfoList
        Inherits CalvefenReadOnlyListBase(Of DepartmentInfoList, DepartmentInfo)


#Region " Business Methods "


#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Database Interaction "

#Region " Data-Access Methods "

        'fetch all
        Private Overloads Sub DataPortal_Fetch()

            ' An empty nullable makes criteria.Value.HasValue False, so the overload below adds no
            ' WHERE clause and returns all rows.
            DataPortal_Fetch(New SingleCriteria(Of DepartmentInfoList, Nullable(Of DateTime))(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DepartmentInfoList, Nullable(Of DateTime)))

            ' The list is unlocked and list-changed events are muted while items are added, then
            ' both are restored after the reader closes.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", _
                                                     "[sv].[Department]"
                                                    )
                    ' The test is >=, so a row whose LastModifiedOn equals the given time is
                    ' included. The date travels as a parameter, not as text in the SQL.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate",
                                                     "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' Each row becomes an item through DepartmentInfo's child factory,
                            ' which reads from the reader's current position.
                            Me.Add(DepartmentInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

#End Region

    End Class
End Namespace
