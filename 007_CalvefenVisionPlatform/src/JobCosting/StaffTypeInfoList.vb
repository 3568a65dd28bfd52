' Fills a read-only list of StaffTypeInfo objects from [cm].[StaffType] through the data portal.
' The parameterless fetch forwards an empty date, which returns every staff type. A date restricts
' the result to rows whose LastModifiedOn is on or after it. Each row becomes a child through
' StaffTypeInfo.GetObject.
Imports Csla
Imports Csla.Data

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class StaffTypeInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of StaffTypeInfoList, StaffTypeInfo)

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of StaffTypeInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StaffTypeInfoList, Date?))

            ' Add is blocked while the list is read-only, so the lock is lifted for loading and
            ' set again at the end. Event suppression avoids one notification per added row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = _
                  Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.Text

                    command.CommandText = _
                        String.Format("SELECT * FROM {0}", _
                                      "[cm].[StaffType]")

                    ' Without a value, no filter is added. With one, the cut-off is passed as the
                    ' @LastModifiedOn parameter.
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= {1}", _
                                                             "LastModifiedOn", _
                                                             "@LastModifiedOn")
                        command.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)
                    End If

                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(StaffTypeInfo.GetObject(dr))
                        End While
                    End Using

                End Using
            End Using

            ' These flags are restored only after the connection is released.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region


    End Class

End Namespace
