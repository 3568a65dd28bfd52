Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
''' <summary>
''' A read-only list of CustodianLookupInfo items, loaded the same way as CustodianInfoList: either
''' every custodian row or only those changed since a date.
''' </summary>
<Serializable()> _
Public NotInheritable Class CustodianLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of CustodianLookupInfoList, CustodianLookupInfo)

#Region "Factory Methods"

    Private Sub New()
        'Use factory methods and do not use direct creation
    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Calling with no criteria sends a null date, so the query has no WHERE clause.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of CustodianLookupInfoList, Date?)(Nothing))
    End Sub

    ''' <summary>
    ''' IsReadOnly is lowered only during the load so Add is allowed, and ListChanged events are
    ''' held back until all rows are in.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustodianLookupInfoList, Date?))
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT *
                              FROM {0}", "[fa].[Custodian]")

                ' A supplied date appends a WHERE clause comparing LastModifiedOn with
                ' @LastRetrievalDate. This keeps rows modified at or after that moment, which
                ' suits an incremental refresh.
                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While dr.Read
                        Me.Add(CustodianLookupInfo.GetObject(dr))
                    Loop
                End Using
            End Using
        End Using

        ' These are restored after the reader and connection are disposed, leaving the finished
        ' list locked against edits.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
