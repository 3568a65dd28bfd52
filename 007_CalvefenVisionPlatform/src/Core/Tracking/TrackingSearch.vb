' Searches tracking information for one transaction line, using a use-by date and free-text
' criteria. PerformSearch and ApplyFilter only set flags. The actual fetch happens lazily when
' TrackingSearchResults or FilteredSearchResults is read. The full results are fetched on first
' read and again after PerformSearch. The filtered results are reloaded on every read, either
' copied from the full results or fetched filtered when ApplyFilter found a date or text. Clones
' start with both flags cleared.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Core.Tracking

    ''' <summary>
    ''' Defines a object providing an interface for 
    ''' users or other objects for searching for
    ''' information regarding tracking in the system
    ''' </summary>
    <Serializable()>
    Public Class TrackingSearch
        Inherits CalvefenGeneralBusinessBase(Of TrackingSearch)

        ''' <summary>
        ''' Starts True, so the first read of TrackingSearchResults fetches. Each fetch clears it.
        ''' </summary>
        Private _performSearch As Boolean = True
        ''' <summary>
        ''' Set only by ApplyFilter and cleared on clones. It selects between the full and the
        ''' filtered fetch in FilteredSearchResults.
        ''' </summary>
        Private _applyFilter As Boolean = False

#Region " Property Definitions "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return 0
            End Get
        End Property

        Private Shared ReadOnly _UseByDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.UseByDate)

        ''' <summary>
        ''' Use by date to search in
        ''' </summary>
        Public Property UseByDate() As Nullable(Of DateTime)
            Get
                Return GetProperty(_UseByDateProperty)
            End Get
            Set(value As Nullable(Of DateTime))
                SetProperty(_UseByDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SearchCriteriaProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SearchCriteria)

        ''' <summary>
        ''' Search criteria for the searching by use by date is
        ''' not sufficient
        ''' </summary>
        Public Property SearchCriteria() As String
            Get
                Return GetProperty(_SearchCriteriaProperty)
            End Get
            Set(value As String)
                SetProperty(_SearchCriteriaProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A plain field rather than a registered property, and excluded from CSLA undo snapshots,
        ''' so CancelEdit leaves it as it is. Only Child_Create assigns it.
        ''' </summary>
        <NotUndoable()>
        Private _TrackingTransactionLineProperty As ITrackingTransactionLine

        ''' <summary>
        ''' The tracking transaction line that this tracking search
        ''' is for
        ''' </summary>
        Public ReadOnly Property TrackingTransactionLine() As ITrackingTransactionLine
            Get
                Return _TrackingTransactionLineProperty
            End Get
        End Property

        Private Shared ReadOnly _TrackingSearchResultsProperty As PropertyInfo(Of TrackingSearchResultInfoList) = RegisterProperty(Of TrackingSearchResultInfoList)(Function(c) c.TrackingSearchResults)

        ''' <summary>
        ''' List of the tracking information that matches 
        ''' the search criteria and use by date provided
        ''' </summary>
        Friend ReadOnly Property TrackingSearchResults() As TrackingSearchResultInfoList
            Get
                ' Fetches when no list has been loaded yet or when PerformSearch was called since
                ' the last fetch. GetList receives this object, so it sees the current UseByDate
                ' and SearchCriteria.
                If Not FieldManager.FieldExists(_TrackingSearchResultsProperty) OrElse Me._performSearch Then
                    Me._performSearch = False
                    LoadProperty(_TrackingSearchResultsProperty, TrackingSearchResultInfoList.GetList(Me))
                End If
                ' Otherwise the list from the previous fetch is returned, even if the criteria
                ' have changed since. Call PerformSearch to refresh it.
                Return GetProperty(_TrackingSearchResultsProperty)
            End Get
        End Property

        Private Shared ReadOnly _FilteredSearchResultsProperty As PropertyInfo(Of TrackingSearchResultInfoList) = RegisterProperty(Of TrackingSearchResultInfoList)(Function(c) c.FilteredSearchResults)

        ''' <summary>
        ''' List of the tracking information that matches 
        ''' the search criteria and use by date provided
        ''' SerialTracking is filtered
        ''' </summary>
        Public ReadOnly Property FilteredSearchResults() As TrackingSearchResultInfoList
            Get
                ' Runs on every read. Without a filter it reuses TrackingSearchResults, which may
                ' itself fetch. With a filter it fetches a fresh filtered list each time.
                If Not Me._applyFilter Then
                    LoadProperty(_FilteredSearchResultsProperty, TrackingSearchResults)
                Else
                    LoadProperty(_FilteredSearchResultsProperty, TrackingSearchResultInfoList.GetFilteredList(Me))
                End If
                Return GetProperty(_FilteredSearchResultsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the type of tracking the search refers to
        ''' </summary>
        Public ReadOnly Property TrackingType() As TrackingCommon.TrackingType
            Get
                ' The line's own tracking type wins when the line has Tracking. Otherwise the
                ' product flags decide: both flags give SerialAndLot, and one flag gives Serial or
                ' Lot. No product details, or neither flag, gives None.
                If Not TrackingTransactionLine.Tracking Is Nothing Then
                    Return TrackingTransactionLine.Tracking.TrackingType
                Else
                    If TrackingTransactionLine.ProductDetails IsNot Nothing Then
                        With TrackingTransactionLine.ProductDetails
                            If .IsSerialTracked AndAlso .IsLotTracked Then
                                Return TrackingCommon.TrackingType.SerialAndLot
                            ElseIf .IsSerialTracked Then
                                Return TrackingCommon.TrackingType.Serial
                            ElseIf .IsLotTracked Then
                                Return TrackingCommon.TrackingType.Lot
                            End If
                        End With
                    End If
                    Return TrackingCommon.TrackingType.None
                End If
            End Get
        End Property

        ''' <summary>
        ''' The clone gets both flags False. Reading its results reuses whatever list was cloned
        ''' instead of fetching again. FilteredSearchResults on the clone returns the full list
        ''' until ApplyFilter is called on it.
        ''' </summary>
        Protected Overrides Function GetClone() As Object
            Dim newClone As TrackingSearch = DirectCast(MyBase.GetClone(), TrackingSearch)
            newClone._performSearch = False
            newClone._applyFilter = False
            Return newClone
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Public Shared Function GetObject(ByVal transactionLine As ITrackingTransactionLine) As TrackingSearch
            Return DataPortal.CreateChild(Of TrackingSearch)(transactionLine)
        End Function

        ''' <summary>
        ''' Starts with no use-by date and empty criteria. In that state ApplyFilter would leave
        ''' filtering off.
        ''' </summary>
        Private Sub Child_Create(ByVal transactionLine As ITrackingTransactionLine)

            _TrackingTransactionLineProperty = transactionLine
            LoadProperty(_UseByDateProperty, Nothing)
            LoadProperty(_SearchCriteriaProperty, String.Empty)

            MyBase.Child_Create()
        End Sub

#End Region ' Factory Methods

#Region " Business Methods "

        ''' <summary>
        ''' Only marks the results stale. The fetch happens on the next read of
        ''' TrackingSearchResults, directly or through FilteredSearchResults.
        ''' </summary>
        Public Sub PerformSearch()
            Me._performSearch = True
        End Sub

        Public Sub ApplyFilter()
            ' True only when a use-by date is set or the criteria text is non-empty. For example,
            ' with both blank the flag is False and FilteredSearchResults returns the full list.
            ' Later changes to the criteria do not update the flag until ApplyFilter is called
            ' again.
            Me._applyFilter = Me.UseByDate.HasValue OrElse Not String.IsNullOrEmpty(Me.SearchCriteria)
        End Sub

#End Region

    End Class

End Namespace
