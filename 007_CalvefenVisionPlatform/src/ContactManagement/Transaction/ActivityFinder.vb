' Holds the search filters for activities (customer, supplier, transaction date, activity type and
' status, users, and a search term) and lazily produces the matching ActivityFinderInfoList. The
' Activities getter acts as a three-state cache. An absent field yields an empty list, a field
' holding Nothing triggers a query with the current filters, and otherwise the stored list is
' returned. ResetTransactions stores Nothing, so callers set the filters and then reset to make
' the next read of Activities run the search. The object is used as a search form only and refuses
' Save.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace ContactManagement.Transaction

    <Serializable()> _
    Public Class ActivityFinder
        Inherits CalvefenBusinessBase(Of ActivityFinder)

#Region " Properties "

        ''' <summary>
        ''' Always 0, since the finder has no stored identity of its own.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = _
                               RegisterProperty(Of Integer)(Function(c) c.Customer)
        Public Property Customer As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = _
                               RegisterProperty(Of Integer)(Function(c) c.Supplier)
        Public Property Supplier As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SupplierProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = _
                               RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.TransactionDate)
        Public Property TransactionDate As Nullable(Of DateTime)
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As Nullable(Of DateTime))
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActivityTypeProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.ActivityType)
        Public Property ActivityType As String
            Get
                Return GetProperty(_ActivityTypeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ActivityTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActivityStatusProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.ActivityStatus)
        Public Property ActivityStatus As String
            Get
                Return GetProperty(_ActivityStatusProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ActivityStatusProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UsersProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.Users)
        Public Property Users As String
            Get
                Return GetProperty(_UsersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_UsersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SearchTermProperty As PropertyInfo(Of String) = _
                               RegisterProperty(Of String)(Function(c) c.SearchTerm)
        <Validation.StringLength(255)> _
        Public Property SearchTerm As String
            Get
                Return GetProperty(_SearchTermProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SearchTermProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActivitiesProperty As PropertyInfo(Of ActivityFinderInfoList) = _
                               RegisterProperty(Of ActivityFinderInfoList)(Function(c) c.Activities)
        Public ReadOnly Property Activities As ActivityFinderInfoList
            Get
                ' On the first read after creation the field does not exist yet, so an empty list
                ' is stored without querying. No search runs until ResetTransactions has created
                ' the field with Nothing in it.
                If Not FieldManager.FieldExists(_ActivitiesProperty) Then
                    LoadProperty(_ActivitiesProperty, ActivityFinderInfoList.NewList())
                ElseIf ReadProperty(_ActivitiesProperty) Is Nothing Then
                    ' The field exists but holds Nothing, so the query runs with the current
                    ' filter values exactly as they stand. Empty strings and a Nothing date are
                    ' passed through, and GetList decides how they filter.
                    LoadProperty(_ActivitiesProperty, _
                                 ActivityFinderInfoList.GetList(Customer, _
                                                                Supplier, _
                                                                TransactionDate, _
                                                                ActivityType, _
                                                                ActivityStatus, _
                                                                Users, _
                                                                SearchTerm))
                End If
                ' Returns the cached list; changing a filter property alone does not refresh it.
                Return ReadProperty(_ActivitiesProperty)
            End Get
        End Property

#End Region

#Region " Methods "

        Public Function GetTransactionSelection() As ActivityFinderInfoList
            Return Nothing
        End Function

        ''' <summary>
        ''' Throws on every save attempt, because the finder only gathers criteria.
        ''' </summary>
        Public Overrides Function Save() As ActivityFinder
            Throw New NotImplementedException("The transaction finder class cannot be saved")
        End Function

        Public Sub ResetTransactions()
            ' Storing Nothing, rather than an empty list, is the signal that makes the next read
            ' of Activities reload.
            SetProperty(_ActivitiesProperty, Nothing)
            ' Raises a general property-changed notification so bound views re-read everything,
            ' including Activities, which then runs the query.
            OnUnknownPropertyChanged()
        End Sub

        Private Sub New()

        End Sub

#End Region

#Region "  New Object "

        ''' <summary>
        ''' Creation goes through the data portal because the constructor is private.
        ''' </summary>
        Public Shared Function NewObject() As ActivityFinder
            Return DataPortal.Create(Of ActivityFinder)
        End Function

#End Region

    End Class

End Namespace
