' Loads the read-only list of assembly lookup entries by joining assemblies to their products.
' Only assemblies flagged CurrentVersion are included. An optional date limits the load to
' assemblies modified on or after that date. The list is opened for writing while rows are added
' and then locked read-only again. Each row is turned into an AssemblyLookupInfo by its own
' reader-based fetch.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
    <Serializable()> _
    Public NotInheritable Class AssemblyLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of AssemblyLookupInfoList, AssemblyLookupInfo)

#Region " Cache "

        ''' <summary>
        ''' A cache repository named "Assembly" is exposed through CacheProperities for the base
        ''' list's caching.
        ''' </summary>
        Private _CacheProperties As CacheRepository = New CacheRepository("Assembly", Nothing)

        Friend Overrides ReadOnly Property CacheProperities As CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

        Protected Overrides ReadOnly Property UseCachedDictionary As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()
            ' With no criteria, a null date is passed, which means every current assembly is
            ' loaded.
            DataPortal_Fetch(New Csla.SingleCriteria(Of AssemblyLookupInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of AssemblyLookupInfoList, Date?))

            ' The list is made writable and its events are silenced before rows are added. Both
            ' settings are restored once the reader is done.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The selected column names match exactly those read by
                    ' AssemblyLookupInfo.Child_Fetch. The reader would fail to supply a column if
                    ' either side changed alone.
                    cmd.CommandText = String.Format("SELECT b.{0}, b.{1}, b.{2},
p.{3}, p.{4}, p.{5}, p.{6}
FROM {7} AS b 
INNER JOIN {8} AS p ON b.{9} = p.{10} AND b.{11} = 1", "AssemblyId", "ProductId", "CanManufacture",
                                            "Code", "Description", "IsActive", "AllowInventory", "[ic].[Assembly]", "[ic].[Product]", "ProductId", "ProductId", "CurrentVersion")

                    ' When a date is supplied, a WHERE clause on LastModifiedOn is appended. For
                    ' example, a date value returns only assemblies changed at or after that
                    ' moment.
                    If criteria.Value.HasValue Then
                        cmd.CommandText += String.Format(" WHERE b.{0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(AssemblyLookupInfo.GetObject(dr))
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
