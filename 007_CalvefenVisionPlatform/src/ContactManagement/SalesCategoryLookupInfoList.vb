' Loads a read-only list of sales category lookup entries from the platform database, with either
' every row or only the rows modified on or after a given date. The parameterless fetch passes an
' empty date to the criteria overload, so both paths share one query builder. Each reader row
' becomes an item through the reporting item's GetObject factory, and the list is locked again
' once loading finishes.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data
Imports System.Data.SqlClient

Namespace ContactManagement

<Serializable()> _
Public NotInheritable Class SalesCategoryLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesCategoryLookupInfoList, Reporting.ContactManagement.SalesCategoryLookupInfo)

#Region "Constructors"
    Private Sub New()
    End Sub
#End Region

#Region "Data access"

    Private Overloads Sub DataPortal_Fetch()

        ' An empty Date? makes the criteria overload skip the WHERE clause and return every row.
        DataPortal_Fetch(New SingleCriteria(Of SalesCategoryLookupInfoList, Date?)(Nothing))

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesCategoryLookupInfoList, Date?))

        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

            Using cmd = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0}", "[crm].[SalesCategory]")

                ' With a date, the query becomes "SELECT * FROM [crm].[SalesCategory] WHERE
                ' LastModifiedOn >= @LastRetrievalDate", and the date is bound as a parameter.
                If criteria.Value.HasValue Then
                    cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using edr = New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(Reporting.ContactManagement.SalesCategoryLookupInfo.GetObject(edr))
                    End While
                End Using
            End Using

        End Using

        ' Relocking comes after the connection is disposed, so a failed query leaves the list
        ' writable.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class

End Namespace
