Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Globalization.CultureInfo
Imports Calvefen.Vision.Platform.Core

Namespace Debtors

    ''' <summary>
    ''' A backing list for a combobox for territories, contains a list of TerritoryInfo objects.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class TerritoryInfoList
        Inherits CalvefenReadOnlyListBase(Of TerritoryInfoList, TerritoryInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Instances are created through the DataPortal
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' require use of the DataPortal
        End Sub

#End Region


#Region " Data Access "

        ''' <summary>
        ''' Supports DataPortal
        ''' </summary>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch()
            ' Passes a null date, so the overload below reads every territory.
            DataPortal_Fetch(New SingleCriteria(Of TerritoryInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        ''' <summary>
        ''' Dataportal needed to implement a cache.
        ''' </summary>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TerritoryInfoList, Nullable(Of DateTime)))
            ' The list is opened for Add and notifications are muted during the load. The closing
            ' lines restore both, but only if the load completes.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    ' Selects only the four columns TerritoryInfo.Child_Fetch reads. The literal
                    ' spans two lines, so the command text contains a line break, which SQL treats
                    ' as whitespace.
                    command.CommandText = String.Format("SELECT {0}, {1}, {2}, 
                                     {3}  FROM {4}", "TerritoryId", "Code", "Description", "IsActive", "[dr].[Territory]")
                    ' The WHERE clause is appended after FROM. For example, a date of yesterday
                    ' 14:00 returns only territories modified at or after that time, not the full
                    ' set.
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value.Value)
                    End If

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader())
                        While dr.Read()
                            ' One TerritoryInfo per row, in whatever order the server returns,
                            ' because the query has no ORDER BY.
                            Add(TerritoryInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            ' Locks the list again and re-enables change notifications once every row has been
            ' added.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
