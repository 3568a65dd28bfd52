' Loads a read-only list of unit-of-measure rows, either all of them or only those modified on or
' after a given date.
Imports Csla

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class UnitOfMeasureInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of UnitOfMeasureInfoList, UnitOfMeasureInfo)

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passes a null date to the criteria overload, which loads every row.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of UnitOfMeasureInfoList, Nullable(Of Date))(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of UnitOfMeasureInfoList, Nullable(Of Date)))
            ' Unlocks the list and suspends change notifications while rows are added; both are
            ' restored after loading.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5} FROM {6}", "UnitOfMeasureId", "Code", "Description", "NumberOfUnits", "BaseUnitOfMeasureId", "IsActive", "[ic].[UnitOfMeasure]")

                    If criteria.Value.HasValue Then
                        ' Adds a filter only when a date is given, so passing a date returns only
                        ' rows whose LastModifiedOn is equal to or later than it.
                        cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                    End If

                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            ' Builds each element from the current reader row through
                            ' UnitOfMeasureInfo.GetObject.
                            Me.Add(Inventory.UnitOfMeasureInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class


End Namespace
