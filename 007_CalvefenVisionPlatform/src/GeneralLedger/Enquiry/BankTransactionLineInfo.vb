Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla.Data
Imports Csla.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Enquiry

    <Serializable()> _
    Public Class BankTransactionLineInfo
        Inherits CalvefenReadOnlyBase(Of BankTransactionLineInfo)

#Region " Properties "

        ''' <summary>
        ''' This is the LedgerId
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Overrides ReadOnly Property Id() As Integer
            Get

                Return GetProperty(_IdProperty)

            End Get
        End Property
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(g) g.Id)

        ''' <summary>
        ''' The description of the transaction/item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property Description() As String
            Get

                Return GetProperty(_DescriptionProperty)

            End Get
        End Property
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(g) g.Description)

        ''' <summary>
        ''' The transaction number
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property TransactionNumber() As String
            Get

                Return GetProperty(_TransactionNumberProperty)

            End Get
        End Property
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(g) g.TransactionNumber)

        ''' <summary>
        ''' Reference which links together debits and credits for the same source item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property GroupReference() As String
            Get

                Return GetProperty(_GroupReferenceProperty)

            End Get
        End Property
        Protected Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(g) g.GroupReference)

        ''' <summary>
        ''' A user entered reference that can be entered for each line as a common reference with the source and destination
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property Reference() As String
            Get

                Return GetProperty(_ReferenceProperty)

            End Get
        End Property
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(g) g.Reference)

        ''' <summary>
        ''' Cheque or Bank Statement Reference entered or exported from a Financial Institution
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property BankStatementReference() As String
            Get

                Return GetProperty(_BankStatementReferenceProperty)

            End Get
        End Property
        Protected Shared ReadOnly _BankStatementReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(g) g.BankStatementReference)

        ''' <summary>
        ''' Whether or not the transaction has been reconciled
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property Processed() As Boolean
            Get

                Return GetProperty(_ProcessedProperty)

            End Get
        End Property
        Protected Shared ReadOnly _ProcessedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(g) g.Processed)

        ''' <summary>
        ''' The date of the transaction
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property TransactionDate() As Date
            Get

                Return GetProperty(_TransactionDateProperty)

            End Get
        End Property
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(g) g.TransactionDate)

        ''' <summary>
        ''' 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property TransactionTypeId() As Integer
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionTypeId)

        ''' <summary>
        ''' The Source Transaction Type description e.g. 'Bank Payment'
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property TransactionType() As String
            Get

                Return GetProperty(_TransactionTypeProperty)

            End Get
        End Property
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(g) g.TransactionType)

        ''' <summary>
        ''' Whether or not the amount is a debit (positive) or credit (negative)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property Debit() As Decimal
            Get

                Return GetProperty(_DebitProperty)

            End Get
        End Property
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)

        ''' <summary>
        ''' Whether or not the amount is a credit (positive) or debit (negative)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property Credit() As Decimal
            Get

                Return GetProperty(_CreditProperty)

            End Get
        End Property
        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)

        ''' <summary>
        ''' Runs a total on each of the requested transaction amounts
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property RunningTotal() As Decimal
            Get

                Return GetProperty(_RunningTotalProperty)

            End Get
        End Property
        Private Shared ReadOnly _RunningTotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningTotal)

        ''' <summary>
        ''' Used to order transactions by date
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property Order() As Integer
            Get

                Return GetProperty(_OrderProperty)

            End Get
        End Property
        Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)

        ''' <summary>
        ''' Audit number. Stored as an empty string in db. Not currently being displayed
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AuditNo() As String
            Get

                Return GetProperty(_AuditNoProperty)

            End Get
        End Property
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(g) g.AuditNo)

        ''' <summary>
        ''' The Source Transaction ID
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property SourceId() As Integer
            Get

                Return GetProperty(_SourceIdProperty)

            End Get
        End Property
        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(g) g.SourceId)

        ''' <summary>
        ''' The parent SourceId as generated in the source Module.
        ''' </summary>
        ''' <value>The parent <see cref="ISourceDocument.SourceId">ISourceDocument.SourceId</see>.</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ParentSourceId() As Integer
            Get

                Return GetProperty(_ParentSourceIdProperty)

            End Get
        End Property
        Protected Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(g) g.ParentSourceId)

        Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceTransactionTypeId)
        ''' <summary>
        ''' Parent Source Document Transaction Type Id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ParentSourceTransactionTypeId() As Integer
            Get
                Return GetProperty(_ParentSourceTransactionTypeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountId)
        ''' <summary>
        ''' Id of the currently selected bank account
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AccountId() As Integer
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' What LedgerType the account this LineInfo is relevant to belongs to
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LedgerType() As LedgerType
            Get

                Return GetProperty(_LedgerTypeProperty)

            End Get
        End Property
        Protected Shared ReadOnly _LedgerTypeProperty As PropertyInfo(Of LedgerType) = RegisterProperty(Of LedgerType)(Function(g) g.LedgerType)

#End Region

#Region "Factory Methods "

        ''' <summary>
        ''' Do not allow direct creation of this object
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub New()
            ' Force use of the factory methods
        End Sub

        ''' <summary>
        ''' The reader must already be positioned on a row. This method does not advance it. The
        ''' running total is computed by the list and passed in, so each row's total depends on
        ''' every row read before it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal) As BankTransactionLineInfo

            ' FetchChild matches the argument array to Child_Fetch by parameter types, so the
            ' array order here must stay reader first, then Decimal.
            Return DataPortal.FetchChild(Of BankTransactionLineInfo)(New Object() {dr, RunningTotal})

        End Function

        ''' <summary>
        ''' This is the entry point FetchChild calls. The parameter list must match the array built
        ''' in GetObject.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal)

            Fetch(edr, RunningTotal)

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the specified dr.
        ''' </summary>
        ''' <param name="edr">The dr.</param>
        ''' <remarks></remarks>
        Private Sub Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal)

            With edr

                ' Id holds the TransactionId column, not a ledger id.
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_TransactionTypeIdProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))
                LoadProperty(_GroupReferenceProperty, .GetString("GroupReference"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_BankStatementReferenceProperty, .GetString("BankStatementReference"))

                ' Convert Processed to Boolean.
                If edr.GetInteger("Processed") = 1 Then
                    LoadProperty(_ProcessedProperty, True)
                Else
                    LoadProperty(_ProcessedProperty, False)
                End If

                LoadProperty(_DescriptionProperty, .GetString("Description"))

                ' Opening and Closing LineItems have only NET amount.
                If TransactionType = "Opening Balance" OrElse TransactionType = "Closing Balance" Then
                    ' Balance rows show no debit or credit. The list still adds the Opening
                    ' Balance row's Debit minus Credit into the running total, so this row's
                    ' RunningTotal can be non-zero while both amounts show zero.
                    LoadProperty(_DebitProperty, 0D)
                    LoadProperty(_CreditProperty, 0D)
                Else
                    LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                    LoadProperty(_CreditProperty, .GetDecimal("Credit"))
                End If

                ' RunningTotal already includes this row's own Debit minus Credit. For a Closing
                ' Balance row it equals the total of the row before it.
                LoadProperty(_RunningTotalProperty, RunningTotal)

                ' Order is loaded from the OrderId column. Rows stay in the order the stored
                ' procedure returns them, and this value is not used to reorder them here.
                LoadProperty(_OrderProperty, .GetInteger("OrderId"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_ParentSourceIdProperty, .GetInteger("ParentSourceId"))
                LoadProperty(_ParentSourceTransactionTypeIdProperty, .GetInteger("ParentSourceTransactionTypeId"))
                LoadProperty(_AccountIdProperty, .GetInteger("AccountId"))

                ' The LedgerType column is converted to the LedgerType enumeration rather than
                ' kept as a raw number.
                LoadProperty(_LedgerTypeProperty, .GetEnum(Of LedgerType)("LedgerType"))

            End With

        End Sub

#End Region

    End Class

End Namespace
