' Loads the insurance type lookup list from [fa].[InsuranceType], creating one
' InsuranceTypeLookupInfo per row. Called without arguments, the fetch hands an empty date
' criterion to the overload, so every insurance type is returned. A date criterion limits the read
' to rows whose LastModifiedOn is on or after that date. The list accepts additions only between
' the two IsReadOnly assignments.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Database

Namespace Reporting.FixedAssets
''' <summary>
''' Contains a collection of <see cref="InsuranceTypeLookupInfo">InsuranceTypeLookupInfo</see> objects.
''' </summary>
<Serializable()> _
Public NotInheritable Class InsuranceTypeLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of InsuranceTypeLookupInfoList, InsuranceTypeLookupInfo)

#Region "Factory Methods"
    Private Sub New()
        ' force use of factory methods
    End Sub
#End Region

#Region "Data Access"
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of InsuranceTypeLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of InsuranceTypeLookupInfoList, Date?))

        IsReadOnly = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' The line breaks inside this multi-line literal are ordinary whitespace in
                    ' the query. InsuranceTypeId, Code, Description and IsActive must match the
                    ' names InsuranceTypeLookupInfo.Child_Fetch reads.
                    .CommandText = String.Format("SELECT {0},
                                                       {1},
                                                       {2},
                                                       {3}
                                                FROM {4}", _
                                                "InsuranceTypeId", _
                                                "Code", _
                                                "Description", _
                                                "IsActive", _
                                                "[fa].[InsuranceType]")

                    If criteria.Value.HasValue Then
                        ' The clause starts with a space so it joins cleanly after the table name.
                        ' Its parameter receives the nullable date itself; for example, a date D
                        ' returns only types modified on or after D.
                        .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If


                    Using sdr = New ExtendedSafeDataReader(.ExecuteReader)
                        While sdr.Read
                            Me.Add(InsuranceTypeLookupInfo.GetObject(sdr))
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
