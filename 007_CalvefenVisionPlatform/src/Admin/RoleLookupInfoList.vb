' Read-only list of role ids and titles, tied to a cache repository named "Role". A fetch with no
' argument loads every role; a fetch with a date loads only rows modified at or after it. The list
' is unlocked while it fills and locked again afterwards.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla


Namespace Admin

    <Serializable()> _
    Public NotInheritable Class RoleLookupInfoList

        Inherits CalvefenReadOnlyListBase(Of RoleLookupInfoList, RoleLookupInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Created in the constructor, so every instance has its own repository and the
        ''' CacheProperities override returns it.
        ''' </summary>
        Private _CacheProperties As Cache.CacheRepository
        Friend Overrides ReadOnly Property CacheProperities() As Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        Private Sub New()
            _CacheProperties = New Cache.CacheRepository("Role", Nothing)
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()

            ' Nothing as the date means no WHERE clause, so all roles are loaded.
            DataPortal_Fetch(New SingleCriteria(Of RoleLookupInfoList, Date?)(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RoleLookupInfoList, Date?))

            ' The list is unlocked so that Add can append rows; it is locked again once the reader
            ' is done.
            IsReadOnly = False

            RaiseListChangedEvents = False

            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = System.Data.CommandType.Text

                    ' Selects id, title and the system flag from the role table.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2} FROM {3}", "RoleId", "Title", "IsSystemRole", "[admin].[Role]", "LastModifiedOn")

                    If criteria.Value.HasValue Then
                        ' When a date is given, LastModifiedOn >= @LastRetrievalDate is appended,
                        ' so a row modified at exactly that instant is still included.
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read

                            Me.Add(RoleLookupInfo.GetObject(dr))

                        End While

                    End Using

                End Using

            End Using

            ' Locks the list again and restores change notifications once all rows are added.
            IsReadOnly = True

            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
