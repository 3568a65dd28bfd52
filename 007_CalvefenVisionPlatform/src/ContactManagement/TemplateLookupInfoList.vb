' Loads template rows from [crm].[ContactManagementTemplate] into a read-only list of
' TemplateLookupInfo items. It loads either every row or only the rows modified on or after a
' given date. The parameterless fetch delegates with an empty date, so the whole table is read.
' While rows are added, the list is unlocked and its change events are muted; afterwards it is
' locked again and events are restored.
Imports System
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace ContactManagement

<Serializable()>
Public NotInheritable Class TemplateLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of TemplateLookupInfoList, TemplateLookupInfo)

#Region " Shared Methods "

    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Load the template look up list from the datasource.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()
        ' A criteria value of Nothing makes HasValue false below, so no WHERE clause is appended
        ' and every row is returned.
        DataPortal_Fetch(New SingleCriteria(Of TemplateLookupInfoList, Nullable(Of DateTime))(Nothing))
    End Sub

    ''' <summary>
    ''' Load the template look up list from the datasource.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TemplateLookupInfoList, Nullable(Of DateTime)))

        ' Add would be refused on a read-only list, so the list is unlocked first. Muting events
        ' avoids one list-changed notification per added row.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                   Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                Dim sqlCommand As String = "SELECT * FROM {0}"
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format(sqlCommand, _
                                                "[crm].[ContactManagementTemplate]")

                ' With a date supplied, the text becomes SELECT * FROM
                ' [crm].[ContactManagementTemplate] WHERE LastModifiedOn >= @LastRetrievalDate.
                ' The date travels as a parameter rather than being spliced into the SQL.
                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", _
                                                     "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(TemplateLookupInfo.GetObject(edr))
                    End While
                End Using

            End Using

        End Using

        ' Reached only after the reader, command and connection have been disposed.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class

End Namespace
