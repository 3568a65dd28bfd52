' Describes one cached data set: its key, the keys it depends on, and when it was last read. It
' turns those keys into the quoted IN-list text that CacheHelper.RefreshRequired queries with. The
' read time is taken from the database server in the constructor, and callers can set it again
' through LastRetrievedOn.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.Cache

    <Serializable()> _
    Friend Class CacheRepository

#Region " Member Variables "

        Private _lastRetrievedOn As Date
        Private _cacheKey As String
        Private _dependentCacheKeys As List(Of String)
        Private _searchCriteria As New List(Of String)

#End Region

#Region " Public Properties "

        Public Property LastRetrievedOn() As Date
            Get
                Return _lastRetrievedOn
            End Get
            Set(ByVal value As Date)
                _lastRetrievedOn = value
            End Set
        End Property

        Public ReadOnly Property CacheKey() As String
            Get
                Return _cacheKey
            End Get
        End Property

        Public ReadOnly Property DependentCacheKeys() As List(Of String)
            Get
                Return _dependentCacheKeys
            End Get
        End Property

        Public ReadOnly Property SearchCriteria() As String
            Get
                Return _searchCriteria.ToDelimeterSeparatedString(",")
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' The dependent list keeps the caller's reference, but the search criteria are built only
        ''' once, here. Keys added to that list later show up in DependentCacheKeys but are never
        ''' searched.
        ''' </summary>
        Public Sub New(ByVal CacheKey As String, Optional ByVal DependentCacheKeys As List(Of String) = Nothing)

            _cacheKey = CacheKey

            If DependentCacheKeys Is Nothing Then
                _dependentCacheKeys = New List(Of String)
            Else
                _dependentCacheKeys = DependentCacheKeys
            End If

            ' Each key is wrapped in single quotes, with embedded quotes doubled and Nothing
            ' treated as empty: A'B becomes 'A''B'.
            _searchCriteria.Add(String.Format("{0}{1}{0}", "'", If(_cacheKey, String.Empty).Replace("'", "''")))
            For Each dependentCacheKey As String In _dependentCacheKeys
                _searchCriteria.Add(String.Format("{0}{1}{0}", "'", If(dependentCacheKey, String.Empty).Replace("'", "''")))
            Next
            ' SELECT GETDATE() reads the database server's clock, so the retrieval time does not
            ' depend on this machine's clock.
            _lastRetrievedOn = ScalarCommand.Execute(Of Date)("SELECT GETDATE()")

        End Sub

#End Region

    End Class

End Namespace
