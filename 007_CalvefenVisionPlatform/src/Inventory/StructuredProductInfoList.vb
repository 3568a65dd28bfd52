' Loads each row returned by the ic.getStructuredProductInfo stored procedure into a read-only
' list of StructuredProductInfo items. The parameterless fetch delegates to the criteria fetch
' with an empty date. Construction builds the list's cache repository.
Imports System.Data.SqlClient
Imports Csla

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class StructuredProductInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of StructuredProductInfoList, StructuredProductInfo)

#Region " Business Methods "

        Private _CacheProperties As Core.Cache.CacheRepository
        Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
            Get
                Return Me._CacheProperties
            End Get
        End Property

        Private Sub New()
            ' The repository is keyed "StructuredProduct" and lists ProductGroup, SortCode and
            ' ProductStructure, the same three lookups whose text each item carries.
            Me._CacheProperties = New Platform.Core.Cache.CacheRepository("StructuredProduct", New List(Of String)({"ProductGroup", "SortCode", "ProductStructure"}))
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the list object from the database.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of StructuredProductInfoList, Nullable(Of Date))(New Nullable(Of Date)))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of StructuredProductInfoList, Nullable(Of Date)))
            ' Add needs IsReadOnly to be False, and muting events avoids one change notification
            ' per row. Both settings are restored only after every row is added.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getStructuredProductInfo]"
                    cmd.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut
                    ' @LastRetrievalDate is sent only when the criteria holds a date, so the
                    ' parameterless fetch calls the procedure without it.
                    If (criteria.Value.HasValue) Then cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader())
                        Do While dr.Read
                            Me.Add(StructuredProductInfo.GetObject(dr))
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
