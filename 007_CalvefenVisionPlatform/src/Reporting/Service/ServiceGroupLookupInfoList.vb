' Loads every service group as ServiceGroupLookupInfo items into a list that cannot be changed
' once loaded. The parameterless fetch calls the criteria fetch with a null date, and that fetch
' builds a SELECT over [sv].[ServiceGroup]. When a date is present, the SELECT is limited to rows
' modified on or after it. The list is unlocked only while rows are being added, then locked
' again.
Imports System
Imports System.Collections.Generic
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Service

''' <summary>
''' ServiceGroupLookupInfoList (read only list).
''' </summary>
<Serializable()> _
Public NotInheritable Class ServiceGroupLookupInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of ServiceGroupLookupInfoList, ServiceGroupLookupInfo)

#Region " Factory Methods "

    Private Sub New()
        ' prevent direct creation
    End Sub

    Private Overloads Sub DataPortal_Fetch()
        ' Passing Nothing leaves criteria.Value without a value, so the query below gets no WHERE
        ' clause and returns every row.
        DataPortal_Fetch(New SingleCriteria(Of ServiceGroupLookupInfoList, Date?)(Nothing))
    End Sub

#End Region

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceGroupLookupInfoList, Date?))
        ' The list must be writable for Add to work during the fetch.
        Me.IsReadOnly = False

        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Only fixed identifiers are formatted into the text, giving "SELECT
                ' ServiceGroupId, Code, Description, IsActive FROM [sv].[ServiceGroup]"; the date
                ' itself is never formatted in.
                cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4}",
                    "ServiceGroupId",
                    "Code",
                    "Description",
                    "IsActive",
                    "[sv].[ServiceGroup]")

                ' With a date, the text gets " WHERE LastModifiedOn >= @LastRetrievalDate" added,
                ' and the value is bound as a parameter, so only groups changed since that moment
                ' are returned.
                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate",
                                                     "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using edr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(ServiceGroupLookupInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

        ' Locks the list again so consumers cannot add or remove items.
        Me.IsReadOnly = True
    End Sub

End Class
End Namespace
