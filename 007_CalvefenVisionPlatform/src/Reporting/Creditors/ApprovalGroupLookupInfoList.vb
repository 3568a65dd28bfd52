' Loads approval groups from [cr].[ApprovalGroup] into a read-only list of ApprovalGroupLookupInfo
' items, either all of them or only those changed since a given date. The parameterless fetch
' forwards a criteria holding Nothing to the date-filtered fetch. That fetch unlocks the list,
' builds a text query, appends a LastModifiedOn filter only when a date is present, adds one child
' per reader row and locks the list again.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla


Namespace Reporting.Creditors
    <Serializable()> _
    Public Class ApprovalGroupLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of ApprovalGroupLookupInfoList, ApprovalGroupLookupInfo)

#Region " Constructors "

        Private Sub New()

        End Sub

#End Region

#Region " Data Access "


        ''' <summary>
        ''' Passing Nothing gives a criteria whose Value has no value, so no WHERE clause is added
        ''' and every row, active or inactive, is returned.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            DataPortal_Fetch(New SingleCriteria(Of ApprovalGroupLookupInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Load the list with data filtered by last retrieval date
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ApprovalGroupLookupInfoList, Date?))

            ' note that when loading a list or an editable child list,
            ' the IsReadOnly property must be set to False
            IsReadOnly = False

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Column and table names are fixed strings formatted into the text; only the
                    ' optional date reaches the server as a parameter.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, " & vbNewLine & _
                                                    "                              {2},{3}  " & vbNewLine & _
                                                    "                              FROM {4} ", _
                                                    "ApprovalGroupId", _
                                                    "Code", _
                                                    "Description", _
                                                    "IsActive", _
                                                    "[cr].[ApprovalGroup]")

                    ' When a date is given, only rows whose LastModifiedOn is on or after it are
                    ' kept, so a later call can fetch just the rows changed since the previous
                    ' load.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' Items keep the order in which the server returns the rows, because
                            ' the query has no ORDER BY.
                            Add(ApprovalGroupLookupInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using
            IsReadOnly = True

        End Sub

#End Region

    End Class
End Namespace
