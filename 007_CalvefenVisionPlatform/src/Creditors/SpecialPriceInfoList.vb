' Loads the read-only list of special price summaries from the SpecialPrice table. GetListAsync
' starts a fetch with no criteria, and the parameterless DataPortal_Fetch passes that on as a
' Nothing date, so every row is loaded. A date restricts the load to rows modified at or after it.
' Each row becomes a SpecialPriceInfo.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors
<Serializable()> _
Public NotInheritable Class SpecialPriceInfoList
    Inherits CalvefenReadOnlyListBase(Of SpecialPriceInfoList, SpecialPriceInfo)

#Region " Business Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Data access "

    Public Overloads Shared Sub GetListAsync(ByVal callback As EventHandler(Of DataPortalResult(Of SpecialPriceInfoList)))
        DataPortal.BeginFetch(Of SpecialPriceInfoList)(callback)
    End Sub

    Private Overloads Sub DataPortal_Fetch()
        Me.DataPortal_Fetch(New SingleCriteria(Of SpecialPriceInfoList, Nullable(Of Date))(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SpecialPriceInfoList, Nullable(Of Date)))
        ' The list is opened for writing and its change events are muted while it is filled; it is
        ' made read-only and unmuted again at the end.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using Cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = String.Format("SELECT {0},{1},{2},{3},{4},{5},{6} FROM {7}  ",
                                                "SpecialPriceId", "Title", "Description", "IsActive", "SpecialPriceTypeId", "StartDate", "EndDate", "[cr].[SpecialPrice]")
                ' The date is sent as a SQL parameter, and only rows whose LastModifiedOn is at or
                ' after it are returned.
                If criteria.Value IsNot Nothing Then
                    Cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    Cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If
                Using Dr As New ExtendedSafeDataReader(Cmd.ExecuteReader())
                    While Dr.Read
                        Me.Add(SpecialPriceInfo.GetObject(Dr))
                    End While
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
