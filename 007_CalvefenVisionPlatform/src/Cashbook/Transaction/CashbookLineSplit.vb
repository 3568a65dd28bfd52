' A split cashbook line acts as a container: its own amounts are the totals of its sub-lines, and
' it always works in base currency. It owns a sub-line list (SplitLines) that is created, copied
' from a template or fetched by the split's Id along with it. Changes in a sub-line recompute the
' totals through UpdateParentProperties, and the overloads that save without an owning line
' recompute them again first. Rule checks and posting collection fan out to every sub-line; for
' most posting kinds the base class adds the split's own entries first. CanWriteProperty locks
' every property except the account type of an empty, unprocessed split.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Csla

Namespace Cashbook.Transaction

    <Serializable()> _
    Public NotInheritable Class CashbookLineSplit
        Inherits CashbookLine

#Region " Properties "

        ''' <summary>
        ''' These base-currency totals are written only by UpdateParentProperties; the overridden
        ''' Base* getters below return them instead of the base class's values.
        ''' </summary>
        Protected Shared ReadOnly _BaseDepositProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(CashbookLineSplit), New PropertyInfo(Of Decimal)("BaseDeposit"))
        Protected Shared ReadOnly _BasePaymentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(CashbookLineSplit), New PropertyInfo(Of Decimal)("BasePayment"))
        Protected Shared ReadOnly _BaseWithHoldingAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(CashbookLineSplit), New PropertyInfo(Of Decimal)("BaseWithHoldingAmount"))
        Protected Shared ReadOnly _BaseVoluntaryAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(CashbookLineSplit), New PropertyInfo(Of Decimal)("BaseVoluntaryAmount"))
        Protected Shared ReadOnly _BaseDiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(CashbookLineSplit), New PropertyInfo(Of Decimal)("BaseDiscountAmount"))

        Public Overrides ReadOnly Property SplitLines() As ICashbookLineList
            Get
                Return ReadProperty(_SplitLinesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Walks up to the parent list's root transaction and returns Nothing when the split has no
        ''' parent or the list has no root; DirectCast requires the parent to implement
        ''' ICashbookTransactionLineList.
        ''' </summary>
        Public ReadOnly Property RootParent() As ICashbookTransaction
            Get

                If Not Parent Is Nothing AndAlso Not DirectCast(Parent, ICashbookTransactionLineList).RootParent Is Nothing Then
                    Return DirectCast(Parent, ICashbookTransactionLineList).RootParent
                End If

                Return Nothing

            End Get
        End Property

        ''' <summary>
        ''' Always the base currency, in line with UseForeignExchange being False.
        ''' </summary>
        Public Overrides ReadOnly Property CurrencyDetails() As Calvefen.Vision.Platform.Common.CurrencyDetailInfo
            Get
                Return BaseCurrencyDetails
            End Get
        End Property

        Public Overrides ReadOnly Property UseForeignExchange() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property BaseDeposit() As Decimal
            Get
                Return GetProperty(_BaseDepositProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property BasePayment() As Decimal
            Get
                Return GetProperty(_BasePaymentProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property BaseWithHoldingAmount() As Decimal
            Get
                Return GetProperty(_BaseWithHoldingAmountProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property BaseVoluntaryAmount() As Decimal
            Get
                Return GetProperty(_BaseVoluntaryAmountProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property BaseDiscountAmount() As Decimal
            Get
                Return GetProperty(_BaseDiscountAmountProperty)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Checks the split's own rules, then each sub-line's with the same state; a Nothing
        ''' sub-line list is skipped.
        ''' </summary>
        Public Overrides Sub CheckRules(ByVal state As Validation.ValidationRuleState)

            MyBase.CheckRules(state)

            If Not Me.SplitLines Is Nothing Then
                For Each item As CashbookLine In Me.SplitLines
                    item.CheckRules(state)
                Next
            End If

        End Sub

        ''' <summary>
        ''' React to changes in a child object by refreshing the current line object risk
        ''' to any updates and recalculation.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)

            MyBase.OnChildChanged(e)

            ' When a sub-line is deleted from SplitLines, the totals are recomputed and the method
            ' returns, so the property-change branch below does not recompute them a second time.
            If e.ChildObject Is Me.SplitLines _
            AndAlso Not e.ListChangedArgs Is Nothing AndAlso e.ListChangedArgs.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then

                Me.UpdateParentProperties(Nothing)

                Exit Sub 'No need to continue with the same function when we have found a matching change event condition

            End If

            ' Property changes only trigger a recompute while the parent CashbookLineList is
            ' raising list events. Loads and saves that switch events off therefore skip the
            ' per-change work. DirectCast requires the parent to be a CashbookLineList.
            If Not e.PropertyChangedArgs Is Nothing AndAlso Not String.IsNullOrEmpty(e.PropertyChangedArgs.PropertyName) _
            AndAlso Not Me.Parent Is Nothing AndAlso DirectCast(Me.Parent, CashbookLineList).RaiseListChangedEvents Then

                Me.UpdateParentProperties(e.PropertyChangedArgs.PropertyName)

            End If

        End Sub

        ''' <summary>
        ''' General ledger and bank postings come only from the sub-lines; unlike the other posting
        ''' methods, the base method is not called here, so the split adds none of its own.
        ''' </summary>
        Protected Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of Core.Transaction.IPostGLTransactionLine))

            For Each SplitLine As CashbookLine In Me.SplitLines

                SplitLine.AddGeneralLedgerPostings(AutoPostings, Postings)

            Next


        End Sub

        Protected Friend Overrides Sub AddBankPostings(ByVal Postings As System.Collections.Generic.List(Of Platform.Core.Transaction.IPostBKTransactionLine))

            For Each SplitLine As CashbookLine In Me.SplitLines

                SplitLine.AddBankPostings(Postings)

            Next
        End Sub

        ''' <summary>
        ''' Debtor, creditor, job ledger and tax postings call the base first, so the split's own
        ''' entries come before its sub-lines' in the list.
        ''' </summary>
        Protected Friend Overrides Sub AddDebtorPostings(ByVal Postings As System.Collections.Generic.List(Of Platform.Core.Transaction.IPostDRTransactionLine))

            MyBase.AddDebtorPostings(Postings)

            For Each SplitLine As CashbookLine In Me.SplitLines

                SplitLine.AddDebtorPostings(Postings)

            Next

        End Sub

        Protected Friend Overrides Sub AddCreditorPostings(ByVal Postings As System.Collections.Generic.List(Of Platform.Core.Transaction.IPostCRTransactionLine))

            MyBase.AddCreditorPostings(Postings)

            For Each SplitLine As CashbookLine In Me.SplitLines

                SplitLine.AddCreditorPostings(Postings)

            Next

        End Sub

        Protected Friend Overrides Sub AddJobLedgerPostings(ByVal Postings As System.Collections.Generic.List(Of Platform.Core.Transaction.IPostJCTransactionLine))

            MyBase.AddJobLedgerPostings(Postings)

            For Each SplitLine As CashbookLine In Me.SplitLines

                SplitLine.AddJobLedgerPostings(Postings)

            Next

        End Sub

        Protected Friend Overrides Sub AddTaxPostings(ByVal Postings As System.Collections.Generic.List(Of Platform.Core.Transaction.IPostTaxTransactionLine))

            MyBase.AddTaxPostings(Postings)

            For Each SplitLine As CashbookLine In Me.SplitLines

                SplitLine.AddTaxPostings(Postings)

            Next
        End Sub

        Protected Friend Overrides Sub AddCashTaxPostings(ByVal Postings As System.Collections.Generic.List(Of Platform.Core.Transaction.IPostTaxTransactionLine))

            MyBase.AddCashTaxPostings(Postings)

            For Each SplitLine As CashbookLine In Me.SplitLines

                SplitLine.AddCashTaxPostings(Postings)

            Next
        End Sub

        Protected Friend Overrides Sub AddDiscountTaxPostings(ByVal Postings As System.Collections.Generic.List(Of Platform.Core.Transaction.IPostTaxTransactionLine))

            MyBase.AddDiscountTaxPostings(Postings)

            For Each SplitLine As CashbookLine In Me.SplitLines

                SplitLine.AddDiscountTaxPostings(Postings)

            Next

        End Sub

        ''' <summary>
        ''' The split line's amounts are the totals of its sub-lines, in line and base currency.
        ''' </summary>
        Private Overloads Sub UpdateParentProperties(ByVal propertyName As String)
            ' Every total is rebuilt from scratch, whatever propertyName says. For example,
            ' sub-lines with Deposit 100 and 50 give a Deposit of 150. With no sub-lines, each Sum
            ' yields 0.
            If Me.SplitLines Is Nothing Then Return
            Dim lines = Me.SplitLines.Cast(Of CashbookLine)().ToList()
            LoadProperty(_DepositProperty, lines.Sum(Function(l) l.Deposit))
            LoadProperty(_PaymentProperty, lines.Sum(Function(l) l.Payment))
            LoadProperty(_DiscountAmountProperty, lines.Sum(Function(l) l.DiscountAmount))
            LoadProperty(_WithHoldingAmountProperty, lines.Sum(Function(l) l.WithHoldingAmount))
            LoadProperty(_VoluntaryAmountProperty, lines.Sum(Function(l) l.VoluntaryAmount))
            LoadProperty(_TaxProperty, lines.Sum(Function(l) l.Tax))
            LoadProperty(_BaseDepositProperty, lines.Sum(Function(l) l.BaseDeposit))
            LoadProperty(_BasePaymentProperty, lines.Sum(Function(l) l.BasePayment))
            LoadProperty(_BaseDiscountAmountProperty, lines.Sum(Function(l) l.BaseDiscountAmount))
            LoadProperty(_BaseWithHoldingAmountProperty, lines.Sum(Function(l) l.BaseWithHoldingAmount))
            LoadProperty(_BaseVoluntaryAmountProperty, lines.Sum(Function(l) l.BaseVoluntaryAmount))
        End Sub

        ''' <summary>
        ''' The parameterless override used by the insert and update paths recomputes all totals the
        ''' same way.
        ''' </summary>
        Protected Overloads Overrides Sub UpdateParentProperties()

            Me.UpdateParentProperties(String.Empty)

        End Sub

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' Example: a new split with no sub-lines that has not been processed allows writes to
            ' AccountType. Once it has a sub-line or is processed, that write is also refused;
            ' every other property is always refused.
            If Me.SplitLines.Count = 0 And propertyName = _AccountTypeProperty.Name AndAlso Not Me.IsProcessed Then
                Return True
            End If

            Return False

        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

        End Sub

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CashbookLineSplit
            ' A fetched row is always read with SPLIT as its account type.
            Return DataPortal.FetchChild(Of CashbookLineSplit)(edr, CashbookTransactionLineType.SPLIT)
        End Function

        Friend Shared Function GetObject(ByVal template As ICashbookLine, ByVal transactionDate As Date) As CashbookLineSplit
            Return DataPortal.CreateChild(Of CashbookLineSplit)(template, transactionDate)
        End Function

        Friend Shared Function NewObject() As CashbookLineSplit
            Return DataPortal.CreateChild(Of CashbookLineSplit)()
        End Function

        Friend Shared Function NewObject(ByVal source As ICashbookTransactionLine) As CashbookLineSplit
            Return DataPortal.CreateChild(Of CashbookLineSplit)(source)
        End Function
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the SPLIT account type and an empty sub-line list before the base create runs.
        ''' </summary>
        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.SPLIT)
            LoadProperty(_SplitLinesProperty, CashbookLineList.NewSplitList)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As ICashbookTransactionLine)
            LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.SPLIT)
            LoadProperty(_SplitLinesProperty, CashbookLineList.NewSplitList)
            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Create(ByVal template As ICashbookLine, ByVal transactionDate As Date)
            LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.SPLIT)
            ' Copies the template's sub-lines for the given transaction date. The base
            ' parameterless create is then called, so only the sub-lines are taken from the
            ' template.
            LoadProperty(_SplitLinesProperty, CashbookLineList.GetSplitList(template.SplitLines, transactionDate))
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As CashbookTransactionLineType)

            MyBase.OnFetch(edr, AccountType)

            ' Sub-lines are fetched by this line's Id, so the base OnFetch must have loaded the Id
            ' first.
            LoadProperty(_SplitLinesProperty, CashbookLineList.GetSplitList(Me.Id))

        End Sub


        ''' <summary>
        ''' Saving without an owning line recomputes the totals first; the overloads that take a
        ''' line save the current values as they are.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As Cashbook, ByVal IsPosted As Boolean)

            UpdateParentProperties()

            MyBase.OnInsertUpdate(parent, Nothing, IsPosted)

        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As Cashbook, ByVal line As CashbookLine, ByVal IsPosted As Boolean)

            MyBase.OnInsertUpdate(parent, line, IsPosted)

        End Sub

        Private Overloads Sub Child_Update(ByVal parent As Cashbook, ByVal IsPosted As Boolean)

            UpdateParentProperties()

            MyBase.OnInsertUpdate(parent, Nothing, IsPosted)

        End Sub

        Private Overloads Sub Child_Update(ByVal parent As Cashbook, ByVal line As CashbookLine, ByVal IsPosted As Boolean)

            MyBase.OnInsertUpdate(parent, line, IsPosted)

        End Sub

        ''' <summary>
        ''' Both delete overloads pass only the cashbook to the base OnDeleteSelf; the line and
        ''' IsPosted arguments are not forwarded.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal parent As Cashbook, ByVal IsPosted As Boolean)

            MyBase.OnDeleteSelf(parent)

        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As Cashbook, ByVal line As CashbookLine, ByVal IsPosted As Boolean)

            MyBase.OnDeleteSelf(parent)

        End Sub

#End Region

    End Class

End Namespace
