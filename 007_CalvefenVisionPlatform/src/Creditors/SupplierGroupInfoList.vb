' Loads the supplier group summaries, each joined to its currency, as a read-only collection of
' SupplierGroupInfo children. The parameterless fetch loads every group. The date criterion keeps
' only the groups whose LastModifiedOn is on or after the given date.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Creditors
<Serializable()> _
Public Class SupplierGroupInfoList
    Inherits CalvefenReadOnlyListBase(Of SupplierGroupInfoList, SupplierGroupInfo)

#Region " Factory Methods "

    Private Sub New()
    End Sub

    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of SupplierGroupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of SupplierGroupInfoList, Date?))

        ' The list is unlocked and change notifications are muted while rows are added. Both are
        ' restored at the end so callers get a read-only list.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' The left outer join keeps groups with no matching currency row instead of
                ' dropping them. The currency columns are aliased so they don't clash with the
                ' group's own Code and Description.
                cmd.CommandText = String.Format("SELECT S.{0}, S.{1}, S.{2}, S.{3}, S.{4}, C.{5} AS CurrencyCode, C.{6} AS CurrencyDescription FROM {7} S LEFT OUTER JOIN {8} C ON C.{9} = S.{4} ",
                    "SupplierGroupId", "Code", "Description", "IsActive", "CurrencyId",
                    "Code", "Description",
                    "[cr].[SupplierGroup]", "[gl].[Currency]", "CurrencyId")

                ' A Nothing criterion adds neither a filter nor a parameter. The trailing space in
                ' the base text lets the WHERE clause follow the join directly.
                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" WHERE S.{0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    While dr.Read
                        ' Each child reads only the current row; this loop is what advances the
                        ' reader.
                        Me.Add(SupplierGroupInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
