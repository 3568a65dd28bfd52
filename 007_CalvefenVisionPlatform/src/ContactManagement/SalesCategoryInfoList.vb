' Read-only list filled from the [crm].[getSalesCategoryInfo] procedure, with one
' SalesCategoryInfo child per returned row. The parameterless fetch passes a null date, so no
' @LastRetrievalDate parameter is sent; a criteria holding a date sends it.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Exception

Namespace ContactManagement

    ' <summary>
    ' This is a read-only list of <see cref="SalesCategoryInfo"></see> objects.
    ' </summary>
    <Serializable()> Public NotInheritable Class SalesCategoryInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesCategoryInfoList, SalesCategoryInfo)

#Region " Factory Methods "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

#Region " Data Access - Fetch "

        ' <summary>Loads a SalesCategoryInfoList collection from the database.</summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of SalesCategoryInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesCategoryInfoList, Nullable(Of DateTime)))
            ' The list is unlocked and its change events muted while rows are added, then locked
            ' again with events restored after the reader closes.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getSalesCategoryInfo]"
                    If criteria.Value.HasValue Then
                        cmd.Parameters.AddWithValue("@" & "LastRetrievalDate", criteria.Value)
                    End If
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' Each child reads the reader's current row through its own child
                            ' fetch.
                            Me.Add(SalesCategoryInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

#End Region

    End Class

End Namespace
