' Loads the rows of [cm].[Staff] into a read-only list of StaffInfo children through the CSLA data
' portal, either all of them or only those changed since a cut-off date. The parameterless fetch
' forwards to the criteria fetch with an empty date. Each reader row becomes one child through
' StaffInfo.GetObject. The constructor also builds a cache repository, which the base list reads
' through its overridden property.
Imports Csla
Imports Csla.Data

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class StaffInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of StaffInfoList, StaffInfo)


#Region " Business Methods "

        ''' <summary>
        ''' Set once in the private constructor and never replaced, so CacheProperities returns the
        ''' same repository for the life of the list instance.
        ''' </summary>
        Private _CacheProperties As Core.Cache.CacheRepository

        Friend Overrides ReadOnly Property CacheProperities() As Core.Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
            MyBase.New()

            'Concurrency Caching properties for GetObject Work
            _CacheProperties = New Core.Cache.CacheRepository("Staff", _
                                                              New List(Of String) From { _
                                                              "StaffType"})
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A Nothing date leaves HasValue false in the other overload, so no WHERE clause is added
        ''' and every staff row is returned.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of StaffInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StaffInfoList, Date?))

            ' The base list rejects Add while read-only, so the flag is lifted for the load and
            ' set back at the end. Change events are held off so listeners are not notified once
            ' per row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = _
                  Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.Text

                    command.CommandText = _
                        String.Format("SELECT * FROM {0}", _
                                      "[cm].[Staff]")

                    ' With a cut-off, only rows whose LastModifiedOn is on or after it come back.
                    ' The date is sent as a parameter rather than being written into the SQL text.
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= {1}", _
                                                             "LastModifiedOn", _
                                                             "@LastModifiedOn")
                        command.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)
                    End If


                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(StaffInfo.GetObject(dr))
                        End While
                    End Using

                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
