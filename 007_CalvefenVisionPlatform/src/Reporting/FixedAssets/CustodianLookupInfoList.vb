' Loads custodian rows from [fa].[Custodian] into a read-only list of CustodianLookupInfo items.
' The parameterless fetch calls the criteria fetch with no date, which returns every row. A date
' restricts the query to rows whose LastModifiedOn is on or after it. The list is writable only
' while the reader's rows are being added.
Imports System.Collections.ObjectModel
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Reporting.FixedAssets

    ''' <summary>
    '''     ReadOnly collection of CustodianLookupInfo objects
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CustodianLookupInfoList

        Inherits CalvefenReadOnlyListBase(Of CustodianLookupInfoList, CustodianLookupInfo)

#Region "Factory Methods and Data Access"

        Private Sub New()
            ' Require use of factory method.
        End Sub

        Private Sub DataPortal_Fetch()
            ' Nothing leaves criteria.Value without a value, so no WHERE clause is added and the
            ' whole table is read.
            Me.DataPortal_Fetch(New SingleCriteria(Of CustodianLookupInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of CustodianLookupInfoList, Date?))
            ' Unlocks the list so that Add works during loading; it is locked again after the
            ' reader closes.
            IsReadOnly = False
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' Column names must match those read in CustodianLookupInfo.Child_Fetch; the
                    ' tabs and line breaks are only layout.
                    cmd.CommandText = String.Format("SELECT {0}," & vbCrLf &
                        "																		 {1}, " & vbCrLf &
                        "																		 {2}, " & vbCrLf &
                        "																		 {3} " & vbCrLf &
                        "														    FROM {4}", "CustodianId", "Code", "Description", "IsActive", "[fa].[Custodian]")

                    If criteria.Value.HasValue Then
                        ' The date travels as a parameter rather than as SQL text; >= includes
                        ' rows modified at exactly that moment.
                        cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    ' Each successful Read adds one item built from that row; an empty result
                    ' leaves the list empty.
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Add(CustodianLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
        End Sub

#End Region

    End Class

End Namespace
