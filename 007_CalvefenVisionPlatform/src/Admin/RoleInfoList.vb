Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Admin

    ''' <summary>
    ''' Cached read-only list of roles for display.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class RoleInfoList

        Inherits CalvefenReadOnlyListBase(Of RoleInfoList, RoleInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' CSLA's data portal calls this overload when a fetch is made without criteria; it loads
        ''' every role row except RoleId 1.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

            ' The list is unlocked while loading, because Add is refused on a read-only list. It
            ' is locked again at the end.
            IsReadOnly = False

            ' Turned off so that each Add in the loop raises no ListChanged event; it is turned
            ' back on only after loading finishes.
            RaiseListChangedEvents = False

            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text

                    ' Expands to "WHERE RoleId <> 1", so the role whose RoleId is 1 never appears
                    ' in this list.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} WHERE {0} <> 1", "RoleId", "Title", "Description", "IsSystemRole", "[admin].[Role]")

                    ' Each row is read in turn, and RoleInfo.GetObject builds one child from the
                    ' reader's current row. With no ORDER BY, the list order is whatever the
                    ' database returns.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read

                            Me.Add(RoleInfo.GetObject(dr))

                        End While

                    End Using

                End Using

            End Using

            ' Relocking here means callers receive a list that refuses Add, the same as before
            ' loading began.
            IsReadOnly = True

            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' The data portal picks this overload for a DateTime criteria. It adds only roles changed
        ''' on or after that moment; for example, a value of midnight today skips a row last
        ''' modified yesterday.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RoleInfoList, DateTime))

            IsReadOnly = False

            RaiseListChangedEvents = False

            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text

                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} WHERE {0} <> 1 AND {5} >= @LastModifiedOn", "RoleId", "Title", "Description", "IsSystemRole", "[admin].[Role]", "LastModifiedOn")

                    ' The date goes in as a parameter, not as text formatted into the SQL string.
                    cmd.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read

                            Me.Add(RoleInfo.GetObject(dr))

                        End While

                    End Using

                End Using

            End Using

            IsReadOnly = True

            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' The cache key "Role" is the same one RoleLookupInfoList uses.
        ''' </summary>
        Private _CacheProperties As Cache.CacheRepository
        ''' <summary>
        ''' Gives back the repository made in the constructor, so it is set for every instance.
        ''' </summary>
        Friend Overrides ReadOnly Property CacheProperities() As Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        ''' <summary>
        ''' Being private, the constructor cannot be called from outside the class, so other code
        ''' cannot create a list with New.
        ''' </summary>
        Private Sub New()

            _CacheProperties = New Cache.CacheRepository("Role", Nothing)

        End Sub

#End Region

    End Class

End Namespace
