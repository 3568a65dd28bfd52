' Loads the property type lookup list from [fa].[PropertyType], turning each row into a
' PropertyTypeLookupInfo. The parameterless fetch passes an empty date criterion to the overload,
' so all property types are read. A supplied date narrows the result to rows whose LastModifiedOn
' is on or after that date. IsReadOnly is False only while rows are being added and True after the
' load.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Database

Namespace Reporting.FixedAssets
''' <summary>
''' Contains a collection of <see cref="PropertyTypeLookupInfo">PropertyTypeLookupInfo</see> objects.
''' </summary>
<Serializable()> _
Public NotInheritable Class PropertyTypeLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of PropertyTypeLookupInfoList, PropertyTypeLookupInfo)


#Region "Factory Methods"
    Private Sub New()
        ' force use of factory methods
    End Sub

#End Region

#Region "Data Access"
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of PropertyTypeLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PropertyTypeLookupInfoList, Date?))

        ' The list is read-only outside this fetch, so Add would be refused unless the flag is
        ' lowered first.
        IsReadOnly = False

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' The multi-line literal puts its line breaks into the SQL, where they are
                    ' harmless whitespace. The column names must match those
                    ' PropertyTypeLookupInfo.Child_Fetch reads: PropertyTypeId, Code, Description
                    ' and IsActive.
                    .CommandText = String.Format("SELECT {0},
                                                         {1}, 
                                                         {2}, 
                                                         {3} 
                                                    FROM {4}", _
                                                    "PropertyTypeId", _
                                                    "Code", _
                                                    "Description", _
                                                    "IsActive", _
                                                    "[fa].[PropertyType]")

                    ' With no date, every row is returned. With a date D, the appended clause and
                    ' parameter keep only property types changed on or after D.
                    If criteria.Value.HasValue Then
                        .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using sdr = New ExtendedSafeDataReader(.ExecuteReader)
                        While sdr.Read
                            Me.Add(PropertyTypeLookupInfo.GetObject(sdr))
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
