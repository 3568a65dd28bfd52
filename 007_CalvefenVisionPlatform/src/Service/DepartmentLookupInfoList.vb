' Loads DepartmentLookupInfo items from [sv].[Department] into a read-only list, taking every row
' or only those modified at or after a given time. It repeats DepartmentInfoList's query and
' differs only in the item type it builds.
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Service
    <Serializable()>
    Public NotInheritable Class DepartmentLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of DepartmentLookupInfoList, DepartmentLookupInfo)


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

            ' With Nothing as the date, criteria.Value.HasValue is False, so no WHERE clause is
            ' added and every row is returned.
            DataPortal_Fetch(New SingleCriteria(Of DepartmentLookupInfoList, Nullable(Of DateTime))(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DepartmentLookupInfoList, Nullable(Of DateTime)))

            ' Adding items needs the list unlocked and notifications off, and both are restored
            ' once the reader is done.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", _
                                                     "[sv].[Department]"
                                                    )
                    ' Because the test is >=, a row stamped exactly at the given time is included.
                    ' The time is passed as a parameter.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate",
                                                     "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' Each row is turned into a lookup item from the reader's current
                            ' position.
                            Me.Add(DepartmentLookupInfo.GetObject(dr))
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
