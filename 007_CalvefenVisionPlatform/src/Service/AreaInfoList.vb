' A read-only list of areas, either all of them or only those modified on or after a given date,
' read with a text query on [sv].[Area]. The parameterless fetch passes Nothing, meaning no date
' filter.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

<Serializable()>
Public NotInheritable Class AreaInfoList
    Inherits CalvefenReadOnlyListBase(Of AreaInfoList, AreaInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' prevents public scope
    End Sub

    Private Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of AreaInfoList, Nullable(Of DateTime))(Nothing))
    End Sub

    ''' <summary>
    ''' Get a list of the areas.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AreaInfoList, Nullable(Of DateTime)))

        ' The list is unlocked for loading and its change events are muted, then both are restored
        ' after the reader is finished.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.Text
                cm.CommandText = String.Format("SELECT * FROM {0}", "[sv].[Area]")

                ' The comparison is >=, so rows modified exactly at the given date are included.
                ' The date is bound as a parameter.
                If criteria.Value.HasValue Then
                    cm.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        ' Each row is turned into an AreaInfo while the reader sits on it.
                        Me.Add(AreaInfo.GetObject(dr))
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
