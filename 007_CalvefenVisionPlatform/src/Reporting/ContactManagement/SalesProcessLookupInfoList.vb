' Reads sales processes from [crm].[SalesProcess] into a read-only list of lookup items. The
' parameterless fetch passes an empty date to the criteria fetch, which means a full read. A
' supplied date adds a LastModifiedOn filter so that only recent changes are read. Each reader row
' becomes an item through SalesProcessLookupInfo.GetObject. No placeholder item is added.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.ContactManagement


<Serializable()> _
Public NotInheritable Class SalesProcessLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of SalesProcessLookupInfoList, SalesProcessLookupInfo)


#Region " Constructor "

    Private Sub New()
    End Sub

#End Region


#Region " Data Access "


    Private Sub DataPortal_Fetch()

        ' The criteria wraps Nothing, so HasValue is false and the query below stays unfiltered.
        DataPortal_Fetch(New SingleCriteria(Of SalesProcessLookupInfoList, Date?)(Nothing))

    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesProcessLookupInfoList, Date?))

        ' The list is unlocked so Add can run, and it is locked again at the end of the method.
        Me.Isreadonly = False

        Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT {0}," & vbCrLf & _
                                             "											               {1}, " & vbCrLf & _
                                             "											               {2}, " & vbCrLf & _
                                             "											               {3} " & vbCrLf & _
                                             "										            FROM {4}", _
                                              "SalesProcessId", _
                                              "Code", _
                                              "Description", _
                                              "IsActive", _
                                              "[crm].[SalesProcess]")

                ' When a date is present, the WHERE clause keeps rows whose LastModifiedOn is on
                ' or after it. For example, a date one hour ago returns only rows touched within
                ' that hour.
                If criteria.Value.HasValue Then
                    'A date was passed indicating this was not the first attempt at retrieving 
                    'objects. SO we should only retrieve objects since the date passed
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                ' Each reader row becomes one child item, appended in the order returned. An empty
                ' result leaves the list empty.
                Using result As Core.Data.ExtendedSafeDataReader = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While result.Read
                        Add(SalesProcessLookupInfo.GetObject(result))
                    End While
                End Using
            End Using
        End Using
        Me.Isreadonly = True

    End Sub

#End Region


End Class


End Namespace
