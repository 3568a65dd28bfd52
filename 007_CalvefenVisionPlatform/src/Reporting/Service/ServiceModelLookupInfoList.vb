' Loads a read-only list of service model lookups from [sv].[ServiceModel] with a plain SQL query.
' The CSLA data portal calls one of the two private DataPortal_Fetch methods; the parameterless
' one delegates to the criteria version with no date. Each row is turned into a
' ServiceModelLookupInfo child and added. The list is unlocked only while it loads: IsReadOnly is
' cleared before the rows are added and set again afterward. When a date is given, only rows
' modified on or after it are returned, which suits an incremental refresh.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting.Service
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.Service

    <Serializable()>
    Public NotInheritable Class ServiceModelLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelLookupInfoList, ServiceModelLookupInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so the list is created through the data portal rather than New.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="ServiceModelLookupInfoList"/> collection.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            ' A criteria object holding Nothing makes HasValue False below, so this overload
            ' returns every service model, active or not.
            DataPortal_Fetch(New SingleCriteria(Of ServiceModelLookupInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' Loads a <see cref="ServiceModelLookupInfoList"/> collection.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ServiceModelLookupInfoList, Date?))
            ' The base list rejects Add while read-only, so the lock is lifted for the load and
            ' restored at the end.
            Me.IsReadOnly = False

            Using connMgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = connMgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    ' The tabs and line breaks only format the SQL text; the column and table
                    ' names are filled in by String.Format next.
                    cmd.CommandText = "SELECT {0}," & vbCrLf &
                                      "																		 {1}, " & vbCrLf &
                                      "																		 {2}, " & vbCrLf &
                                      "																		 {3} " & vbCrLf &
                                      "														    FROM {4}"

                    ' For example, this produces SELECT ServiceModelId, Code, Description,
                    ' IsActive FROM [sv].[ServiceModel], with IsActive returned as a column rather
                    ' than used as a filter.
                    cmd.CommandText = String.Format(cmd.CommandText,
                                                    "ServiceModelId",
                                                    "Code",
                                                    "Description",
                                                    "IsActive",
                                                    "[sv].[ServiceModel]")

                    ' With a date, the text becomes ... FROM [sv].[ServiceModel] WHERE
                    ' LastModifiedOn >= @LastRetrievalDate, and the date is bound as a parameter
                    ' instead of being written into the SQL.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate",
                                                        "LastModifiedOn")

                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    ' The reader is wrapped in the platform's ExtendedSafeDataReader so that the
                    ' child can read columns by name.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read()
                            ' Each row becomes one child, so the list keeps the row order of the
                            ' query, which has no ORDER BY.
                            Me.Add(ServiceModelLookupInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            ' Locks the list again so callers cannot change it once it is loaded.
            Me.IsReadOnly = True

        End Sub

#End Region

    End Class

End Namespace
