' Loads a read-only list of approval groups, either all of them or only those modified on or after
' a given date. The parameterless fetch delegates with an empty date. The criteria fetch builds
' the SQL, reads each row and hands it to ApprovalGroupInfo.GetObject.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Csla

Namespace Creditors
<Serializable()>
Public Class ApprovalGroupInfoList
    Inherits CalvefenReadOnlyListBase(Of ApprovalGroupInfoList, ApprovalGroupInfo)

#Region " Constructor "

    Private Sub New()
    End Sub

#End Region

#Region " DataPortal Implementation "

    Private Overloads Sub DataPortal_Fetch()

        ' A criterion with no value leaves out the WHERE clause, so the full table is returned.
        DataPortal_Fetch(New SingleCriteria(Of ApprovalGroupInfoList, Nullable(Of Date))(Nothing))

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ApprovalGroupInfoList, Nullable(Of Date)))

        ' The list is unlocked and its change events muted only while rows are added, then locked
        ' again at the end.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm1 = CM.Connection.CreateCommand
                cm1.CommandType = CommandType.Text
                cm1.CommandText = String.Format("SELECT * FROM {0}", "[cr].[ApprovalGroup]")
                If criteria.Value.HasValue Then
                    With cm1
                        ' A date value appends WHERE LastModifiedOn >= @LastRetrievalDate, so rows
                        ' last changed before that date are skipped.
                        .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End With
                End If
                Using daR As New ExtendedSafeDataReader(cm1.ExecuteReader)
                    Do While daR.Read
                        Me.Add(ApprovalGroupInfo.GetObject(daR))
                    Loop
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
