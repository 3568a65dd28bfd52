' Fetches price scales from [ic].[PriceScale] into a read-only list of PriceScaleLookupInfo items,
' either all of them or only those modified on or after a given date. The parameterless fetch
' delegates to the criteria fetch with a null date. That fetch unlocks the list, builds the SELECT
' and adds the LastModifiedOn filter only for a non-null date. It then creates one child per row
' and locks the list again.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla


Namespace Reporting.Inventory
    <Serializable()> _
    Public NotInheritable Class PriceScaleLookupInfoList
        Inherits Platform.Core.CalvefenReadOnlyListBase(Of PriceScaleLookupInfoList, PriceScaleLookupInfo)

#Region " Constructors "

        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Load the list with data
        ''' </summary>
        Private Sub DataPortal_Fetch()

            ' A Nothing date yields a criteria whose Value has no value, so the query below gets
            ' no WHERE clause and loads every row.
            DataPortal_Fetch(New SingleCriteria(Of PriceScaleLookupInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Load the list with data filtered by last retrieval date
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PriceScaleLookupInfoList, Date?))

            ' note that when loading a list or an editable child list,
            ' the IsReadOnly property must be set to False
            IsReadOnly = False

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Fixed column and table names are formatted into the text; only the date is
                    ' sent as a parameter.
                    cmd.CommandText = String.Format("SELECT {0}," & vbNewLine & _
                                                     "                                     {1}," & vbNewLine & _
                                                     "                                     {2}," & vbNewLine & _
                                                     "                                     {3}" & vbNewLine & _
                                                     "                                FROM {4}", _
                                                        "PriceScaleId", _
                                                        "Code", _
                                                        "Description", _
                                                        "IsActive", _
                                                        "[ic].[PriceScale]")

                    If criteria.Value.HasValue Then
                        ' The filter is appended after the FROM clause, giving "... FROM
                        ' [ic].[PriceScale] WHERE LastModifiedOn >= @LastRetrievalDate" with the
                        ' criteria date as the parameter value.
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' Rows are added in whatever order the server returns them, since the
                            ' query has no ORDER BY.
                            Add(PriceScaleLookupInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using
            IsReadOnly = True

        End Sub

#End Region

    End Class

End Namespace
