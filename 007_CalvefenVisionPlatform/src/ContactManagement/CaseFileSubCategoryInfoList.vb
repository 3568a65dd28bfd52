' Loads case file sub-category rows into a read-only list of CaseFileSubCategoryInfo items through
' the CSLA data portal. The parameterless fetch passes an empty date to the criteria fetch, so it
' reads the whole table. A date limits the query to rows whose LastModifiedOn is on or after it.
' Each reader row becomes an item through CaseFileSubCategoryInfo.GetObject.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

Namespace ContactManagement
    <Serializable()> Public NotInheritable Class CaseFileSubCategoryInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of CaseFileSubCategoryInfoList, CaseFileSubCategoryInfo)

#Region " Constructors "
        ''' <summary>
        ''' Private so that instances come only from the data portal.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region " Data Access "
        Private Overloads Sub DataPortal_Fetch()
            Me.DataPortal_Fetch(New SingleCriteria(Of CaseFileSubCategoryInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of CaseFileSubCategoryInfoList, Date?))
            ' The read-only list is unlocked so Add can run, and change events are paused during
            ' the load. Both flags are set back once the reader is done.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cn As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT * FROM {0}", "[crm].[CaseFileSubCategory]")
                    If criteria.Value.HasValue Then
                        cm.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
                        While (dr.Read)
                            Add(CaseFileSubCategoryInfo.GetObject(dr))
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
