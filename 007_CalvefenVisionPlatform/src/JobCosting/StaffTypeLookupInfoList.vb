' Fills a read-only list of StaffTypeLookupInfo entries from [cm].[StaffType] through the data
' portal. The parameterless fetch forwards an empty date so every staff type is loaded. A supplied
' date keeps only rows modified on or after it. Each row is converted by
' StaffTypeLookupInfo.GetObject while the reader is positioned on it.
Imports Csla
Imports Csla.Data

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class StaffTypeLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of StaffTypeLookupInfoList, StaffTypeLookupInfo)

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of StaffTypeLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StaffTypeLookupInfoList, Date?))

            ' The list has to be writable to accept Add. Change events stay off so consumers are
            ' not notified row by row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = _
                  Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.Text

                    command.CommandText = _
                        String.Format("SELECT * FROM {0}", _
                                      "[cm].[StaffType]")

                    ' The parameter name is written straight into the SQL text here, so it must
                    ' match the name passed to AddWithValue.
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastModifiedOn", _
                                                             "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)
                    End If

                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(StaffTypeLookupInfo.GetObject(dr))
                        End While
                    End Using

                End Using

            End Using

            ' Once loading has finished, the list is locked again and events are turned back on
            ' before it is returned.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
