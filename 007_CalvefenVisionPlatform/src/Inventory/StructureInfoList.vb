' Builds a read-only list of StructureInfo items from a single query that joins structures to
' their types. The factory methods choose a DataPortal_Fetch overload through the generic type of
' the criteria: Integer? filters by structure type, Integer filters by product, Date? returns rows
' changed since a date, and no criteria returns every row. Each overload calls Fetch. Fetch
' unlocks the list, appends one StructureInfo per row read, then locks the list again. A cache
' repository built in the constructor is returned to the base class through CacheProperities.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
    ''' <summary>
    ''' Provides a read-only list of StructureInfo details.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StructureInfoList
        Inherits CalvefenReadOnlyListBase(Of StructureInfoList, StructureInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Created once per instance in the constructor and only exposed through the
        ''' CacheProperities override; what it caches is decided by CacheRepository.
        ''' </summary>
        Private _CacheProperties As Cache.CacheRepository

        Friend Overrides ReadOnly Property CacheProperities As Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method to return a list of details.
        ''' </summary>
        ''' <returns>A list of structures</returns>
        Friend Shared Function GetList(StructureTypeId As Integer) As StructureInfoList
            ' The nullable Integer? criteria type is what sends this call to the structure-type
            ' overload; a plain Integer here would be handled as a product id instead.
            Return DataPortal.Fetch(Of StructureInfoList)(New SingleCriteria(Of StructureInfoList, Integer?)(StructureTypeId))
        End Function

        ''' <summary>
        ''' Factory method used to return the product structure based on <paramref name="ProductId"/>.
        ''' </summary>
        ''' <param name="ProductId">Gets the product to query</param>
        Friend Shared Function GetProductStructureList(ProductId As Integer) As StructureInfoList
            ' The non-nullable Integer criteria selects the product overload, so this call and
            ' GetList differ only by that type argument.
            Return DataPortal.Fetch(Of StructureInfoList)(New SingleCriteria(Of StructureInfoList, Integer)(ProductId))
        End Function

        ''' <summary>
        ''' Prevent direct creation of list
        ''' </summary>
        Private Sub New()
            ' Names the repository "Structure" and gives it a list containing "StructureType", the
            ' joined table whose text each item carries.
            _CacheProperties = New Cache.CacheRepository("Structure", New List(Of String) From {"StructureType"})
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' With no criteria Fetch adds no WHERE clause, so every structure row is returned.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch()
            Fetch()
        End Sub

        ''' <summary>
        ''' Incremental load: passes only FetchDate, so the date filter is applied.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructureInfoList, Date?))
            Fetch(FetchDate:=criteria.Value)
        End Sub

        Private Shadows Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructureInfoList, Integer?))
            Fetch(StructureType:=criteria.Value)
        End Sub

        Private Shadows Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructureInfoList, Integer))
            Fetch(ProductId:=criteria.Value)
        End Sub

        ''' <summary>
        ''' At most one filter applies, checked in order FetchDate, StructureType, ProductId; any
        ''' later argument that also has a value is ignored, and with none set the query is
        ''' unfiltered.
        ''' </summary>
        Private Overloads Sub Fetch(Optional FetchDate As Date? = Nothing, Optional StructureType As Integer? = Nothing, Optional ProductId As Integer? = Nothing)
            ' The list must be writable for Add to work, and change events are suppressed so the
            ' bulk load does not raise one event per row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    ' Argument {1} is used twice: once as a selected column and once as the join
                    ' column S.StructureTypeId. The type columns are aliased to StructureTypeCode
                    ' and StructureTypeDescription because StructureInfo.Child_Fetch reads those
                    ' names.
                    command.CommandText = String.Format("SELECT S.{0},S.{1},S.{2},S.{3},S.{4},S.{5},ST.{6} AS StructureTypeCode,ST.{7} AS StructureTypeDescription FROM {8} S INNER JOIN {9} ST ON S.{1} = ST.{10}", _
                                                        "StructureId", _
                                                        "StructureTypeId", _
                                                        "Code", _
                                                        "Description", _
                                                        "ExtendedDescription", _
                                                        "IsActive", _
                                                        "Code", _
                                                        "Description", _
                                                        "[ic].[Structure]", _
                                                        "[ic].[StructureType]", _
                                                        "StructureTypeId")

                    If FetchDate.HasValue Then
                        ' Also matches structures whose type row changed since the date, because
                        ' each item's StructureType text comes from the type row. The condition
                        ' S.StructureTypeId = ST.StructureTypeId repeats the join condition.
                        command.CommandText &= String.Format(" WHERE S.{0} >= @LastRetrievalDate OR (ST.{1} >= @LastRetrievalDate AND S.{2} = ST.{3})", _
                                                              "LastModifiedOn", "LastModifiedOn", "StructureTypeId", "StructureTypeId")

                        command.Parameters.AddWithValue("@LastRetrievalDate", FetchDate.Value)

                    ElseIf StructureType.HasValue Then
                        command.CommandText &= String.Format(" WHERE S.{0} = @StructureTypeId", _
                                                             "StructureTypeId")

                        command.Parameters.AddWithValue("@StructureTypeId", StructureType.Value)

                    ElseIf ProductId.HasValue Then
                        ' Selects only the structures listed for the product in the
                        ' ProductStructuredStockStructure link table.
                        command.CommandText &= String.Format(" WHERE S.{0} IN (SELECT {1} FROM {2} WHERE {3} = @ProductId)", _
                                                             "StructureId", _
                                                             "StructureId", _
                                                             "[ic].[ProductStructuredStockStructure]", _
                                                             "ProductId")

                        command.Parameters.AddWithValue("@ProductId", ProductId.Value)
                    End If

                    ' Each Read moves to the next row, and StructureInfo.GetObject copies that
                    ' current row into a new item.
                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        Do While dr.Read
                            Add(StructureInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using

            ' Locks the list and re-enables change events before callers get it back.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
