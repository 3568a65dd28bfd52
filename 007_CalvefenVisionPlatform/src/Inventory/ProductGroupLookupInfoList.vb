' Builds the read-only list of ProductGroupLookupInfo entries used for lookups, reading id, code,
' description and active flag from [ic].[ProductGroup]. The parameterless fetch delegates to the
' dated overload with no date, so every row is read; with a date, only rows changed on or after it
' are read. The list also supplies a CacheRepository keyed "ProductGroup" through its
' CacheProperities override.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class ProductGrouplookupInfoList : Inherits CalvefenReadOnlyListBase(Of ProductGrouplookupInfoList, ProductGroupLookupInfo)

#Region " Constructors "
        ''' <summary>
        ''' Created once per list instance with the key "ProductGroup" and exposed through the
        ''' overriding property below.
        ''' </summary>
        Private _cacheProperties As New Cache.CacheRepository("ProductGroup", Nothing)
        Friend Overrides ReadOnly Property CacheProperities As Cache.CacheRepository
            Get
                Return _cacheProperties
            End Get
        End Property

        Private Sub New()

        End Sub
#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Retrieves all <see cref="ProductGroupLookupInfo">ProductGroupLookupInfo</see>
        ''' objects from the database.
        ''' </summary>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch()

            Me.DataPortal_Fetch(New SingleCriteria(Of ProductGrouplookupInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Retrieves all <see cref="ProductGroupLookupInfo">ProductGroupLookupInfo</see>
        ''' objects from the database.
        ''' </summary>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductGrouplookupInfoList, Date?))

            ' The list is opened for writing and its notifications are suspended during the load;
            ' it is locked again and notifications are restored once the reader has been closed.
            Me.IsReadOnly = False

            Me.RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} ", "ProductGroupId", "Code", "Description", "IsActive", "[ic].[ProductGroup]")
                    If criteria.Value.HasValue Then
                        ' Appending the filter only when a date is given means a fetch with no
                        ' date returns every product group.
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' Each row becomes a child through ProductGroupLookupInfo.GetObject,
                            ' which reads the reader's current row.
                            Me.Add(ProductGroupLookupInfo.GetObject(dr))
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
