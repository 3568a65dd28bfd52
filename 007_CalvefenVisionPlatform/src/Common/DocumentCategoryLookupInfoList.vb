' Loads a read-only list of document category lookup items from the platform database during a
' DataPortal fetch. The parameterless fetch forwards an empty date, so every row is read. A dated
' fetch reads only rows whose LastModifiedOn is on or after that date, which gives an incremental
' refresh.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Common

    <Serializable()> _
    Public NotInheritable Class DocumentCategoryLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of DocumentCategoryLookupInfoList, DocumentCategoryLookupInfo)

#Region "Factory Methods"

#Region "Constructor"

        Private Sub New()
            ' must have parameterless constructor to create object
        End Sub

#End Region

#Region "Data Access"

        Private Sub DataPortal_Fetch()
            ' An empty Nullable DateTime has HasValue False, so no WHERE clause is added and all
            ' categories load.
            DataPortal_Fetch(New SingleCriteria(Of DocumentCategoryLookupInfoList, DateTime?)(New DateTime?))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DocumentCategoryLookupInfoList, DateTime?))
            ' The list is read-only to callers, so the flag is lifted while items are added and
            ' restored at the end. List-changed events are held off during the load.
            MyBase.IsReadOnly = False
            RaiseListChangedEvents = False
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT *" & vbNewLine & "                              FROM {0}", _
                    "[cm].[DocumentCategory]")
                    ' Example: a value of noon on a given day returns only categories last
                    ' modified at or after that moment.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= _
                           String.Format(" WHERE {0} >= @LastRetrievalDate", _
                                         "LastModifiedOn")
                        cmd.Parameters.AddWithValue _
                            ("@LastRetrievalDate", _
                             criteria.Value)
                    End If

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(DocumentCategoryLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            MyBase.IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

#End Region

    End Class

End Namespace
