' Loads the fixed asset group lookup list from [fa].[FixedAssetGroup], adding one
' FixedAssetGroupLookupInfo per row read. Calling the fetch without arguments forwards an empty
' date criterion, so the whole table is returned. Supplying a date restricts the rows to those
' whose LastModifiedOn is on or after it. IsReadOnly is lowered for the duration of the load and
' raised again at the end.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Database

Namespace Reporting.FixedAssets
''' <summary>
''' Contains a collection of <see cref="FixedAssetGroupLookupInfo">FixedAssetGroupLookupInfo</see> objects.
''' </summary>
<Serializable()> _
Public NotInheritable Class FixedAssetGroupLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of FixedAssetGroupLookupInfoList, FixedAssetGroupLookupInfo)

#Region "Factory Methods"
    Private Sub New()
        ' force use of factory method
    End Sub

#End Region

#Region "Data Access"
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of FixedAssetGroupLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAssetGroupLookupInfoList, Date?))

        ' Add is rejected while the list is read-only, so the flag must be lowered before any row
        ' is appended.
        IsReadOnly = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' The selected names must stay the ones FixedAssetGroupLookupInfo.Child_Fetch
                    ' reads: FixedAssetGroupId, Code, Description and IsActive.
                    .CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4}", _
                                "FixedAssetGroupId", "Code", "Description", "IsActive", "[fa].[FixedAssetGroup]")

                    If criteria.Value.HasValue Then
                        .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If


                    Using sdr = New ExtendedSafeDataReader(.ExecuteReader)
                        While sdr.Read
                            Me.Add(FixedAssetGroupLookupInfo.GetObject(sdr))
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
