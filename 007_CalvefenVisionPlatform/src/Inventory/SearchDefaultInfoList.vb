Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Globalization.CultureInfo
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Admin
Imports System.Linq
Imports Csla

Namespace Inventory

    ''' <summary>
    ''' Use to Get a List Of SearchDefaultInfo
    ''' </summary>
    ''' <remarks>
    ''' *** MUST *** be a read only list base object
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class SearchDefaultInfoList
        Inherits CalvefenReadOnlyListBase(Of SearchDefaultInfoList, SearchDefaultInfo)

#Region " CacheProperties Factory Methods and Initializations "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' A single shared list for the whole process, filled on the first request and returned to
        ''' every caller until it is cleared.
        ''' </summary>
        Private Shared CachedList As SearchDefaultInfoList = Nothing
        ''' <summary>
        ''' The first call, or the first call after InvalidateCache, queries the database. Later
        ''' calls return the same instance without a query.
        ''' </summary>
        Public Shared Function GetCachedList() As SearchDefaultInfoList
            If CachedList Is Nothing Then
                CachedList = DataPortal.Fetch(Of SearchDefaultInfoList)()
            End If
            Return CachedList
        End Function

        ''' <summary>
        ''' An instance method that clears the shared field, so any instance can reset the cache.
        ''' The next GetCachedList call reloads, while lists already handed out keep their old
        ''' contents.
        ''' </summary>
        Friend Sub InvalidateCache()

            If CachedList IsNot Nothing Then

                CachedList = Nothing

            End If

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Supports DataPortal
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch()
            ' The list is opened for Add with notifications muted, then locked and re-enabled
            ' after the last row is added.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    ' Ordered by Priority ascending, so stored priorities 3, 1, 2 come back in the
                    ' order 1, 2, 3.
                    command.CommandText = String.Format("SELECT * FROM {0} ORDER BY {1} ASC", "[ic].[SearchDefault]", "Priority")

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader())
                        While dr.Read()
                            ' SearchDefaultInfo.GetObject builds each item from the reader's
                            ' current row.
                            Add(SearchDefaultInfo.GetObject(dr))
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
