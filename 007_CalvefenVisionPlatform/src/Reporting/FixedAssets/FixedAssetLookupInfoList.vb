' Loads the fixed asset lookup list from [fa].[FixedAsset], turning each row into a
' FixedAssetLookupInfo through its GetObject factory. The parameterless fetch delegates with an
' empty date criterion, so all assets are read. The criteria overload adds a LastModifiedOn filter
' when a date is present, giving an incremental read of recently changed rows. IsReadOnly brackets
' the load so rows can only be appended during the fetch.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Database

Namespace Reporting.FixedAssets
''' <summary>
''' Contains a collection of <see cref="FixedAssetLookupInfo">FixedAssetLookupInfo</see> objects.
''' </summary>
<Serializable()> _
Public NotInheritable Class FixedAssetLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of FixedAssetLookupInfoList, FixedAssetLookupInfo)

#Region "Business Methods"

#Region "Factory Methods"
    ''' <summary>
    ''' The data portal can still create the list through this non-public constructor before it
    ''' calls DataPortal_Fetch.
    ''' </summary>
    Private Sub New()
        ' force use of factory method
    End Sub

#End Region

#Region "Data Access"
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of FixedAssetLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAssetLookupInfoList, Date?))

        IsReadOnly = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' The literal spans several lines, so its line breaks and indentation become
                    ' part of the SQL text, which the server treats only as whitespace. The
                    ' columns must keep the names FixedAssetLookupInfo.Child_Fetch reads.
                    .CommandText = String.Format("SELECT {0},
                                                         {1}, 
                                                         {2}, 
                                                         {3} 
                                                FROM {4}", _
                                                    "FixedAssetId", _
                                                    "Code", _
                                                    "Description", _
                                                    "IsActive", _
                                                    "[fa].[FixedAsset]")

                    ' For a date D, the appended clause returns only assets changed on or after D.
                    ' Without a date, no clause is appended and no parameter is added.
                    If criteria.Value.HasValue Then
                        .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If


                    Using sdr = New ExtendedSafeDataReader(.ExecuteReader)
                        While sdr.Read
                            Me.Add(FixedAssetLookupInfo.GetObject(sdr))
                        End While
                    End Using
                End With
            End Using
        End Using
        IsReadOnly = True

    End Sub

#End Region

#End Region

End Class
End Namespace
