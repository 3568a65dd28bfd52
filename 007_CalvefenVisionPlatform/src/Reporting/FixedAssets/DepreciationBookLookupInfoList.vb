' Loads the depreciation book lookup list from [fa].[DepreciationBook], creating one
' DepreciationBookLookupInfo per row. The parameterless fetch passes an empty date criterion, so
' every row is read. A fetch with a date keeps only rows whose LastModifiedOn is on or after that
' date. The list is opened for writing only while rows are added and is read-only once loading
' ends.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Database

Namespace Reporting.FixedAssets
''' <summary>
''' Contains a collection of <see cref="DepreciationBookLookupInfo">DepreciationBookLookupInfo</see> objects.
''' </summary>
<Serializable()> _
Public NotInheritable Class DepreciationBookLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of DepreciationBookLookupInfoList, DepreciationBookLookupInfo)

#Region "Factory Methods"

    Private Sub New()
        ' force use of factory methods
    End Sub

#End Region

#Region "Data Access"
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of DepreciationBookLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DepreciationBookLookupInfoList, Date?))

        IsReadOnly = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' These column names must match the names
                    ' DepreciationBookLookupInfo.Child_Fetch reads: DepreciationBookId, Code,
                    ' Description and IsActive.
                    .CommandText = String.Format("SELECT {0},{1}, {2}, {3} FROM {4}", _
                                "DepreciationBookId", "Code", "Description", "IsActive", "[fa].[DepreciationBook]")

                    ' A criterion built from Nothing has HasValue False, so both the WHERE clause
                    ' and its parameter are left out.
                    If criteria.Value.HasValue Then
                        .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If


                    Using sdr = New ExtendedSafeDataReader(.ExecuteReader)
                        While sdr.Read
                            Me.Add(DepreciationBookLookupInfo.GetObject(sdr))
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
