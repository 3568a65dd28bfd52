' Loads tax codes into a read-only list that always begins with one "(None)" placeholder entry.
' The list is unlocked, filled from a plain text query against [cm].[TaxCode], then locked again.
' TaxCodeLookupInfo.GetObject turns each row into an item. An optional date narrows the query to
' rows changed on or after it.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Namespace Core

    <System.Serializable()> _
    Public NotInheritable Class TaxCodeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of TaxCodeLookupInfoList, TaxCodeLookupInfo)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The parameterless fetch passes a Nothing date, so no WHERE clause is added and every row
        ''' is returned.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of TaxCodeLookupInfoList, DateTime?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TaxCodeLookupInfoList, DateTime?))

            ' The base list is read-only, so it must be unlocked before Add and relocked at the
            ' end.
            Me.IsReadOnly = False
            ' The placeholder is added before the query runs, so it stays first even when the
            ' query returns no rows.
            Me.Add(TaxCodeLookupInfo.NewObject())

            Using imanager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = imanager.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} " & _
                                                        " FROM {4}", "TaxCodeId", _
                                                                    "Code", _
                                                                    "Description", _
                                                                    "IsActive", _
                                                                    "[cm].[TaxCode]")

                    ' With a date given, only rows whose LastModifiedOn is at or after that moment
                    ' come back. The date is sent as a parameter rather than spliced into the
                    ' text.
                    If criteria.Value IsNot Nothing Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    ' Each Read positions the reader on the next row before GetObject copies it.
                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader())
                        While dr.Read
                            Me.Add(TaxCodeLookupInfo.GetObject(dr))
                        End While

                    End Using

                End Using

            End Using
            Me.IsReadOnly = True

        End Sub


    End Class

End Namespace
