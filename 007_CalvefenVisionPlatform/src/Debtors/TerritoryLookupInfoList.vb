Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache
Imports System.Globalization.CultureInfo

Namespace Debtors

    ''' <summary>
    ''' A read only Territory LookupInfoList object containg a list of TerritoryLookupInfo Objects to be used for lookups
    ''' </summary>
    ''' <remarks>
    '''*** MUST *** be A ReadOnlyListBase object, you should not update a LookupInfoList 
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class TerritoryLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of TerritoryLookupInfoList, TerritoryLookupInfo)

#Region " Cache Properties Initializations "

        Private _CacheProperties As New CacheRepository("Territory", Nothing)
        Friend Overrides ReadOnly Property CacheProperities() As Core.Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#End Region

#Region " Constructor(s)"

        Private Sub New()
            'leave private so only the DataPortal can instantiate it.
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Supports DataPortal
        ''' </summary>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of TerritoryLookupInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        ''' <summary>
        ''' Dataportal needed to implement a cache.
        ''' </summary>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TerritoryLookupInfoList, Nullable(Of DateTime)))
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT {0},{1},{2}, 
                                     {3} FROM {4} ", "TerritoryId", "Code", "Description", "IsActive", "[dr].[Territory]")
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader())
                        While dr.Read()
                            Add(TerritoryLookupInfo.GetObject(dr))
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
