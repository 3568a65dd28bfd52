' Holds search criteria for transactions and lazily fetches the matching list. TransactionFinder
' is a CSLA business object whose criteria are account, second account, date, type, status, users
' and a source transaction type. It can only be made through NewObject, which fixes the source
' type via the data portal. Transactions is fetched from the current criteria on first read and
' cached until ResetTransactions clears it, and Save always throws. TransactionFinderDetailInfo is
' a read-only child row filled from a data reader.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction

    <Serializable()> Public Class TransactionFinder
        Inherits CalvefenBusinessBase(Of TransactionFinder)

#Region "Properties"
        ''' <summary>
        ''' Registered CSLA property metadata; values live in the field manager, and SetProperty
        ''' raises change notification where LoadProperty does not.
        ''' </summary>
        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.Account)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of System.Nullable(Of Date)) = _
                RegisterProperty(Of System.Nullable(Of Date))(Function(c) c.TransactionDate)
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.TransactionType)
        Private Shared ReadOnly _TransactionStatusProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.TransactionStatus)
        Private Shared ReadOnly _UsersProperty As PropertyInfo(Of String) = _
                RegisterProperty(Of String)(Function(c) c.Users)
        Private Shared ReadOnly _TransactionsProperty As PropertyInfo(Of TransactionFinderInfoList) = _
                RegisterProperty(Of TransactionFinderInfoList)(Function(c) c.Transactions)
        ''' <summary>
        ''' Has no public setter; it is set only during DataPortal_Create.
        ''' </summary>
        Private Shared ReadOnly _SourceTransactionTypeProperty As PropertyInfo(Of TransactionType) = _
                RegisterProperty(Of TransactionType)(Function(c) c.SourceTransactionType)
        Private Shared ReadOnly _Account2Property As PropertyInfo(Of Integer) = _
                RegisterProperty(Of Integer)(Function(c) c.Account2)

#End Region

#Region "Business Methods"

        ''' <summary>
        ''' Every finder reports Id 0.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return 0
            End Get
        End Property

        Public Property Account() As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property

        Public Property TransactionDate() As System.Nullable(Of System.DateTime)
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As System.Nullable(Of System.DateTime))
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Public Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

        Public Property TransactionStatus() As String
            Get
                Return GetProperty(_TransactionStatusProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TransactionStatusProperty, value)
            End Set
        End Property

        Public Property Users() As String
            Get
                Return GetProperty(_UsersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_UsersProperty, value)
            End Set
        End Property

        Public ReadOnly Property Transactions() As TransactionFinderInfoList
            Get
                ' Fetches when the field was never loaded or has been cleared, using the criteria
                ' at that moment. Later criteria changes do not refetch until ResetTransactions
                ' runs. The enum is passed as its integer text, e.g. a member valued 3 becomes
                ' "3".
                If Not FieldManager.FieldExists(_TransactionsProperty) OrElse ReadProperty(_TransactionsProperty) Is Nothing Then
                    LoadProperty(_TransactionsProperty, TransactionFinderInfoList.GetList(Account, TransactionDate, _
                                                                                            TransactionType, TransactionStatus, _
                                                                                            Convert.ToInt32(SourceTransactionType).ToString, _
                                                                                            Users, Account2))
                End If
                ' ReadProperty reads the cached value without the authorization check GetProperty
                ' performs.
                Return ReadProperty(_TransactionsProperty)
            End Get
        End Property

        Public ReadOnly Property SourceTransactionType() As TransactionType
            Get
                Return GetProperty(_SourceTransactionTypeProperty)
            End Get
        End Property

        Public Property Account2() As Integer
            Get
                Return GetProperty(_Account2Property)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_Account2Property, value)
            End Set
        End Property


#End Region

#Region "Methods"
        Public Function GetTransactionSelection() As TransactionFinderInfoList
            Return Nothing
        End Function

        ''' <summary>
        ''' The finder only gathers criteria, so saving always throws NotImplementedException.
        ''' </summary>
        Public Overrides Function Save() As TransactionFinder
            Throw New NotImplementedException("The transaction finder class cannot be saved")
        End Function

        ''' <summary>
        ''' Clearing the cached list makes the next read of Transactions refetch with the current
        ''' criteria; OnUnknownPropertyChanged tells bound listeners that any property may have
        ''' changed.
        ''' </summary>
        Public Sub ResetTransactions()
            SetProperty(_TransactionsProperty, CType(Nothing, TransactionFinderInfoList))
            OnUnknownPropertyChanged()
        End Sub

#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' Private, so instances come only from the data portal.
        ''' </summary>
        Private Sub New()
            'Deny direct creation
        End Sub

        ''' <summary>
        ''' Wraps the source type in SingleCriteria, so the data portal routes creation to the
        ''' matching DataPortal_Create overload.
        ''' </summary>
        Public Shared Function NewObject(ByVal SourceTransactionType As TransactionType) As TransactionFinder
            Return DataPortal.Create(Of TransactionFinder)(New SingleCriteria(Of TransactionFinder, TransactionType)(SourceTransactionType))
        End Function

        ''' <summary>
        ''' The source type is loaded before the base create runs and without raising change
        ''' notification.
        ''' </summary>
        Protected Overloads Sub DataPortal_Create(ByVal criteria As SingleCriteria(Of TransactionFinder, TransactionType))
            LoadProperty(_SourceTransactionTypeProperty, criteria.Value)

            MyBase.DataPortal_Create()
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only detail row with an Id, quantity, nullable price and description.
    ''' </summary>
    <Serializable()> Public Class TransactionFinderDetailInfo
        Inherits CalvefenReadOnlyBase(Of TransactionFinderDetailInfo)

#Region "Properties"


        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Private Shared ReadOnly _PriceProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Price)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

#End Region

#Region "Business Methods"

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Public ReadOnly Property Price() As Decimal?
            Get
                Return GetProperty(_PriceProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' FetchChild creates the instance and calls Child_Fetch with the reader, which must
        ''' already be positioned on a row.
        ''' </summary>
        Friend Shared Function [GetObject](ByVal edr As ExtendedSafeDataReader) As TransactionFinderDetailInfo
            Return DataPortal.FetchChild(Of TransactionFinderDetailInfo)(edr)
        End Function

        Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("Id"))
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            ' Price is read from the "Charge" column and stays Nothing when that column is null.
            LoadProperty(_PriceProperty, edr.GetNullableDecimal("Charge"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
        End Sub

        ''' <summary>
        ''' Private, so rows are created only through GetObject.
        ''' </summary>
        Private Sub New()
            'Require use of the factory methods.
        End Sub

#End Region

    End Class

End Namespace
