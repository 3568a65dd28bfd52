' Fills a read-only list of StaffLookupInfo entries from [cm].[Staff] through the data portal. The
' parameterless fetch forwards with an empty date, which returns every row. A date narrows the
' result to rows modified on or after it. Each row is turned into an entry by
' StaffLookupInfo.GetObject while the reader sits on it.
Imports Csla
Imports Csla.Data

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class StaffLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of StaffLookupInfoList, StaffLookupInfo)

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of StaffLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StaffLookupInfoList, Date?))

            ' Add is only allowed while IsReadOnly is False. Suppressing change events keeps bound
            ' controls from reacting to each row as it is loaded.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = _
                  Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.Text

                    command.CommandText = _
                        String.Format("SELECT * FROM {0}", _
                                      "[cm].[Staff]")

                    ' The WHERE clause and its parameter are added together. The placeholder
                    ' written into the SQL must match the parameter name exactly.
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastModifiedOn", _
                                                             "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)
                    End If

                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(StaffLookupInfo.GetObject(dr))
                        End While
                    End Using

                End Using

            End Using

            ' Both flags are restored only after the reader and connection are closed, so callers
            ' receive a locked list with events on.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region


    End Class

End Namespace
