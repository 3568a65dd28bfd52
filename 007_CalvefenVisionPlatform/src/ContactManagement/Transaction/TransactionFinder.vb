' Holds the filter values for a transaction search and the matching TransactionFinderInfoList.
' NewObject creates the finder through the data portal, whose create step loads an empty child
' list, so Transactions first returns that empty list without a database call. After the filter
' properties change, ResetTransactions clears the list and notifies bindings. The next read of
' Transactions then calls TransactionFinderInfoList.GetList with the current filter values. The
' object serves only as a search form: Id is fixed at 0 and Save always throws.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement.Transaction

    <Serializable()>
    Public Class TransactionFinder
        Inherits CalvefenBusinessBase(Of TransactionFinder)

#Region " Business Methods "

        ''' <summary>
        ''' Always 0, since the finder has no stored identity.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Customer and Supplier default to 0 and are passed to the search as they are when never
        ''' set.
        ''' </summary>
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
        Public Property Customer() As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)
        Public Property Supplier() As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SupplierProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.TransactionDate)
        Public Property TransactionDate() As Date?
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date?)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        Public Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(value As String)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionStatus)
        Public Property TransactionStatus() As String
            Get
                Return GetProperty(_TransactionStatusProperty)
            End Get
            Set(value As String)
                SetProperty(_TransactionStatusProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Users, TransactionType and TransactionStatus are plain strings here; the list turns each
        ''' into a table parameter when it queries.
        ''' </summary>
        Private Shared ReadOnly _UsersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Users)
        Public Property Users() As String
            Get
                Return GetProperty(_UsersProperty)
            End Get
            Set(value As String)
                SetProperty(_UsersProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _SearchTermProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SearchTerm)
        Public Property SearchTerm() As String
            Get
                Return GetProperty(_SearchTermProperty)
            End Get
            Set(value As String)
                SetProperty(_SearchTermProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _TransactionsProperty As PropertyInfo(Of TransactionFinderInfoList) = RegisterProperty(Of TransactionFinderInfoList)(Function(c) c.Transactions)
        Public ReadOnly Property Transactions() As TransactionFinderInfoList
            Get
                ' Lazy load: a fetch happens only when the field has never been loaded or has been
                ' cleared to Nothing, so changing filters alone does not refresh the list. For
                ' example, after NewObject, set Customer to 5 and call ResetTransactions; the next
                ' read finds Nothing and calls GetList(5, 0, Nothing, ...) with the remaining
                ' filters.
                If Not FieldManager.FieldExists(_TransactionsProperty) OrElse ReadProperty(_TransactionsProperty) Is Nothing Then
                    LoadProperty(_TransactionsProperty, TransactionFinderInfoList.GetList(Me.Customer, Me.Supplier, Me.TransactionDate, Me.TransactionType, Me.TransactionStatus, Me.Users, Me.SearchTerm))
                End If
                Return ReadProperty(_TransactionsProperty)
            End Get

        End Property

        Public Function GetTransactionSelection() As TransactionFinderInfoList
            Return Nothing
        End Function

        Public Overrides Function Save() As TransactionFinder
            '   Prevent this object from being saved
            Throw New NotImplementedException("The transaction finder class cannot be saved")
        End Function


        ''' <summary>
        ''' Call this after changing any filter; without it Transactions keeps returning the earlier
        ''' results.
        ''' </summary>
        Public Sub ResetTransactions()
            '   reset the data model so that the one fetched once, can be reused later - but used as a new selection.
            SetProperty(_TransactionsProperty, Nothing)
            ' SetProperty above marks the finder changed, and raising a change for all properties
            ' makes bound views read Transactions again, which triggers the reload.
            OnUnknownPropertyChanged()
        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
            '   require the use of the  factory methods.
        End Sub

        Public Shared Function NewObject() As TransactionFinder
            Return DataPortal.Create(Of TransactionFinder)()
        End Function

        ''' <summary>
        ''' Seeds Transactions with an empty list created as a child before the base create runs, so
        ''' the first read makes no database call.
        ''' </summary>
        Private Sub DataPortal_Create()
            LoadProperty(Of TransactionFinderInfoList)(_TransactionsProperty, TransactionFinderInfoList.NewList)
            MyBase.DataPortal_Create()
        End Sub

#End Region

    End Class

End Namespace
