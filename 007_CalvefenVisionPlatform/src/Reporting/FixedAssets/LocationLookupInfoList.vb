' Loads the location lookup list from [fa].[Location], with one LocationLookupInfo built from each
' row. The parameterless fetch delegates with an empty date criterion, which reads every location.
' When a date is given, only rows whose LastModifiedOn is on or after it are returned. The list is
' made writable for the load and set back to read-only once the reader is exhausted.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Database

Namespace Reporting.FixedAssets
''' <summary>
''' Contains a collection of <see cref="LocationLookupInfo">LocationLookupInfo</see> objects.
''' </summary>
<Serializable()> _
Public NotInheritable Class LocationLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of LocationLookupInfoList, LocationLookupInfo)

#Region "Factory Methods"
    Private Sub New()
        ' force use of factory methods
    End Sub

#End Region

#Region "Data Access"
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of LocationLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LocationLookupInfoList, Date?))

        IsReadOnly = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' The literal covers several source lines, so the SQL carries line breaks and
                    ' spaces that the server ignores. LocationId, Code, Description and IsActive
                    ' must stay in step with LocationLookupInfo.Child_Fetch.
                    .CommandText = String.Format("SELECT {0},
                                                         {1}, 
                                                         {2}, 
                                                         {3} 
                                                    FROM {4}", _
                                                    "LocationId", _
                                                    "Code", _
                                                    "Description", _
                                                    "IsActive", _
                                                    "[fa].[Location]")

                    ' An empty criterion reads the whole table. A date D appends the filter and
                    ' the @LastRetrievalDate parameter, so only locations changed on or after D
                    ' come back.
                    If criteria.Value.HasValue Then
                        .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using sdr = New ExtendedSafeDataReader(.ExecuteReader)
                        While sdr.Read
                            Me.Add(LocationLookupInfo.GetObject(sdr))
                        End While
                    End Using
                End With
            End Using
        End Using
        IsReadOnly = True

    End Sub

#End Region

End Class
End Namespace
