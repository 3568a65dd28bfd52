' Loads a read-only list of service-active sort codes from [cm].[SortCode] for lookups. The CSLA
' data portal calls a private DataPortal_Fetch; the parameterless one passes a criteria object
' holding no date to the criteria overload. That overload runs a fixed SQL query and adds one
' SortCodeLookupInfo per row. IsReadOnly is cleared before the load and set again at the end, so
' outside code cannot change the list.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting.Service
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.Service

    <Serializable()>
    Public NotInheritable Class SortCodeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of SortCodeLookupInfoList, SortCodeLookupInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private constructor, so instances are created by the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="SortCodeLookupInfoList"/> collection.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            ' Sends a criteria object holding Nothing into the overload that runs the query.
            DataPortal_Fetch(New SingleCriteria(Of SortCodeLookupInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' Loads a <see cref="SortCodeLookupInfoList"/> collection.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of SortCodeLookupInfoList, Date?))

            ' Lifts the base list's read-only lock so Add below is allowed.
            Me.IsReadOnly = False

            Using connMgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = connMgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    ' Builds SELECT SortCodeId, Code, Description FROM [cm].[SortCode] WHERE
                    ' ServiceActive = 1; the date in the criteria is not part of the query text,
                    ' so both overloads return the same rows.
                    cmd.CommandText = String.Format("SELECT {0}, " & vbCrLf &
                                             "                                     {1}," & vbCrLf &
                                             "                                     {2}" & vbCrLf &
                                             "                                FROM {3}" & vbCrLf &
                                             "                               WHERE {4} = 1",
                                             "SortCodeId",
                                             "Code",
                                             "Description",
                                             "[cm].[SortCode]",
                                             "ServiceActive"
                                             )

                    ' Each row is passed to SortCodeLookupInfo.GetObject, which reads the three
                    ' selected columns by name.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read()
                            Me.Add(SortCodeLookupInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            ' Restores the read-only lock once every row has been added.
            Me.IsReadOnly = True
        End Sub

#End Region

    End Class

End Namespace
