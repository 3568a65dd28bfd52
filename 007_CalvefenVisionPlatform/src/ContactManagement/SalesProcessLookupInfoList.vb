' Loads a read-only list of SalesProcessLookupInfo entries from the [crm].[SalesProcess] table,
' either in full or only the rows modified on or after a given date. The parameterless fetch
' forwards an empty date to the criteria overload. That overload builds the query, reads each row
' into an item through SalesProcessLookupInfo.GetObject, and relocks the list when done.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data
Imports System.Data.SqlClient

Namespace ContactManagement

<Serializable()> _
Public NotInheritable Class SalesProcessLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesProcessLookupInfoList, SalesProcessLookupInfo)

#Region "Constructors"
    Private Sub New()
    End Sub
#End Region

#Region "Data access"

    Private Overloads Sub DataPortal_Fetch()

        DataPortal_Fetch(New SingleCriteria(Of SalesProcessLookupInfoList, Date?)(Nothing))

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesProcessLookupInfoList, Date?))

        ' Unlocking the list lets Add work, and silencing change events avoids one notification
        ' per row. Both settings are restored after loading.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

            Using cmd = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0}", "[crm].[SalesProcess]")

                ' No date means no filter. A date, for example, keeps only the rows whose
                ' LastModifiedOn is that moment or later.
                If criteria.Value.HasValue Then
                    cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using edr = New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(SalesProcessLookupInfo.GetObject(edr))
                    End While
                End Using
            End Using

        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class

End Namespace
