' Loads all activity categories, or only those changed since a given date, into a read-only list.
' The data portal calls one of the DataPortal_Fetch overloads, which runs a query and turns each
' row into an ActivityCategoryInfo through its GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Namespace ContactManagement
<Serializable()> _
Public NotInheritable Class ActivityCategoryInfoList
    Inherits CalvefenReadOnlyListBase(Of ActivityCategoryInfoList, ActivityCategoryInfo)

#Region "Factory Methods"

    Private Sub New()
        ' prevent direct creation
    End Sub

    ''' <summary>
    ''' With no criteria, the fetch passes an empty date, so the query gets no where clause and
    ''' returns every row.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of ActivityCategoryInfoList, Date?)(Nothing))
    End Sub


    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ActivityCategoryInfoList, Date?))
        ' The list is unlocked so Add works, and change events are muted while rows load. Both are
        ' switched back after the reader is done.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("select * from {0}", "[crm].[ActivityCategory]")
                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" where {0} >= @lastretrievaldate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@lastretrievaldate", criteria.Value)
                End If
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    Do While edr.Read
                        Me.Add(ActivityCategoryInfo.GetObject(edr))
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
