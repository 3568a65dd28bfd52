' Builds a read-only list of AssemblyInfo children from current-version assembly rows, each joined
' with its product's code, description and active flag. With no date it loads every such row; with
' a date it loads only rows modified on or after it. While filling, the list unlocks itself and
' turns off change notifications, then restores both. It also exposes a cache repository named
' "Assembly" that lists "Product".
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache

Namespace Inventory

    ''' <summary>
    ''' Provides a list of Assembly records
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class AssemblyInfoList
        Inherits CalvefenReadOnlyListBase(Of AssemblyInfoList, AssemblyInfo)

#Region " Properties "

        ''' <summary>
        ''' Cache repository named "Assembly" with "Product" in its related-name list, returned
        ''' through the overridden CacheProperities property.
        ''' </summary>
        Private _CacheProperties As CacheRepository = New CacheRepository("Assembly", New List(Of String)(New String() {"Product"}))
        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

        Private Sub DataPortal_Fetch()
            ' A fetch without criteria passes a null date, which leaves the WHERE clause off and
            ' loads every current assembly.
            DataPortal_Fetch(New SingleCriteria(Of AssemblyInfoList, Date?)(Nothing))
        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssemblyInfoList, Date?))
            ' The list is locked outside fetching, so it must be unlocked before Add. Change
            ' events are switched off so filling raises no per-item notifications.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT A.*, P.{0}, P.{1}, P.{2}
                                FROM {3} AS A
                                INNER JOIN {4} AS P 
                                ON A.{5} = P.{6} AND A.{7} = @CurrentVersion", _
                        "Code", "Description", "IsActive", _
                        "[ic].[Assembly]", "[ic].[Product]", "ProductId", "ProductId", "CurrentVersion")
                    ' The flag is passed as True, so only assembly rows marked as the current
                    ' version join to their product.
                    cmd.Parameters.AddWithValue("@CurrentVersion", True)

                    If criteria.Value.HasValue Then
                        ' Appended after the ON clause as the query's only WHERE, keeping rows
                        ' whose LastModifiedOn is at or after the given date.
                        cmd.CommandText &= String.Format(" WHERE A.{0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read()
                            ' Each child reads its columns from the reader's current row before
                            ' the next Read advances it.
                            Me.Add(AssemblyInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            ' Locks the list again and turns change notifications back on once every row has been
            ' added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
