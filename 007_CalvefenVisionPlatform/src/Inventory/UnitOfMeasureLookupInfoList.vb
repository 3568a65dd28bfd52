' Builds the lookup list of units of measure, with each base unit resolved by a database function,
' loading either all rows or only those changed since a given date. The constructor attaches a
' cache repository keyed "UnitOfMeasure", which the overridden CacheProperities returns. Rows are
' turned into UnitOfMeasureLookupInfo entries while the list is unlocked and its events are
' suspended.
Imports Csla

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class UnitOfMeasureLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of UnitOfMeasureLookupInfoList, UnitOfMeasureLookupInfo)

#Region " Properties "

        Private _cacheProperties As Core.Cache.CacheRepository

        Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
            Get
                Return _cacheProperties
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Creates a cache repository for each instance, with "UnitOfMeasure" and Nothing as
            ' its arguments.
            Me._cacheProperties = New Core.Cache.CacheRepository("UnitOfMeasure", Nothing)
        End Sub

        Private Sub DataPortal_Fetch()
            ' Passes a null date to the criteria overload, which loads every unit of measure.
            DataPortal_Fetch(New SingleCriteria(Of UnitOfMeasureLookupInfoList, Nullable(Of Date))(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of UnitOfMeasureLookupInfoList, Nullable(Of Date)))
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Computes the base unit for each row by calling
                    ' [ic].[getProductUnitOfMeasureBaseUnitId] on that row's UnitOfMeasureId,
                    ' aliased as BaseUnitOfMeasureId, the column that
                    ' UnitOfMeasureLookupInfo.Child_Fetch reads.
                    cmd.CommandText = String.Format("SELECT {0},
                              {1},
                              {2},
                              {3},
                              {4}({5}) AS {6}
                              FROM {7} UOM", "UnitOfMeasureId", "Code", "Description", "IsActive", "[ic].[getProductUnitOfMeasureBaseUnitId]", "UnitOfMeasureId", "BaseUnitOfMeasureId", "[ic].[UnitOfMeasure]")

                    If criteria.Value.HasValue Then
                        ' Appends the filter after the table alias only when a date is given,
                        ' keeping rows whose LastModifiedOn is on or after that date.
                        cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Add(Inventory.UnitOfMeasureLookupInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using

            ' Locks the list again and restores change notifications once every row has been
            ' added.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
