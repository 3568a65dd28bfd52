Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Debtors

    ''' <summary>
    ''' Read-only list of SpecialPriceInfo items that is filled only through the data portal. An
    ''' optional date criterion narrows the load to rows changed since that date; without it the
    ''' whole table is read.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SpecialPriceInfoList
        Inherits CalvefenReadOnlyListBase(Of SpecialPriceInfoList, SpecialPriceInfo)

#Region " Business Methods "

        Private Sub New()
            ' require use of the DataPortal
        End Sub


        ''' <summary>
        ''' Starts an asynchronous fetch with no criteria, so the data portal runs the parameterless
        ''' DataPortal_Fetch and the full table is loaded. The callback receives either the filled
        ''' list or the error.
        ''' </summary>
        Public Shared Sub GetListAsync(ByVal callback As EventHandler(Of DataPortalResult(Of SpecialPriceInfoList)))
            DataPortal.BeginFetch(Of SpecialPriceInfoList)(callback)
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Passes a null date, which makes the overload below leave out the WHERE clause and read
        ''' every row.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of SpecialPriceInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SpecialPriceInfoList, Nullable(Of DateTime)))
            ' The base list is read-only, so it is opened for the Add calls during the load.
            ' List-changed notifications are muted to avoid one event per row, and both settings
            ' are restored at the end.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT {0},{1},{2},{3},{4},{5},{6} FROM {7} ", _
                                                        "SpecialPriceId", "Title", "Description", "IsActive", "SpecialPriceTypeId", "StartDate", "EndDate", _
                                                        "[dr].[SpecialPrice]")
                    ' With a date, only rows whose LastModifiedOn is on or after it come back. For
                    ' example, 1 March 09:00 returns rows modified at or after that moment.
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader())
                        While dr.Read()
                            ' Each row is turned into an item by SpecialPriceInfo.GetObject while
                            ' the reader is positioned on that row.
                            Add(SpecialPriceInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            ' Reached only when the load completes; if the query or a row throws, these lines are
            ' skipped.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
