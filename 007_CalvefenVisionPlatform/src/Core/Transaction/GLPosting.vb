' Represents one general-ledger line with an account, a single debit or credit amount and its
' descriptive keys. It can only be created through NewObject. NewObject rejects a line that
' carries both a debit and a credit, rejects non-zero amounts without a positive account, and
' moves a negative amount to the opposite side.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction
    <Serializable>
    Public Class GLPosting
        Implements IPostGLTransactionLine

        Private _account As Integer = 0
        Private _credit As Decimal = 0
        Private _debit As Decimal = 0
        Private _description As String = ""
        Private _reference As String = ""
        Private _transactionDate As Date
        Private _project As Integer = 0
        Private _externalReference As String = ""
        ''' <summary>
        ''' Journal is only the field default; NewObject always assigns the passed transaction type.
        ''' </summary>
        Private _transactionType As TransactionType = TransactionType.Journal

        Public ReadOnly Property Account As Integer Implements IPostGLTransactionLine.Account
            Get
                Return _account
            End Get
        End Property

        Public ReadOnly Property Credit As Decimal Implements IPostGLTransactionLine.Credit
            Get
                Return _credit
            End Get
        End Property

        Public ReadOnly Property Debit As Decimal Implements IPostGLTransactionLine.Debit
            Get
                Return _debit
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IPostGLTransactionLine.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property Reference As String Implements IPostGLTransactionLine.Reference
            Get
                Return _reference
            End Get
        End Property

        Public ReadOnly Property TransactionDate As Date Implements IPostGLTransactionLine.TransactionDate
            Get
                Return _transactionDate
            End Get
        End Property

        Public ReadOnly Property Project As Integer Implements IPostGLTransactionLine.Project
            Get
                Return _project
            End Get
        End Property

        Public ReadOnly Property ExternalReference As String Implements IPostGLTransactionLine.ExternalReference
            Get
                Return _externalReference
            End Get
        End Property

        Public ReadOnly Property TransactionType As TransactionType Implements IPostGLTransactionLine.TransactionType
            Get
                Return _transactionType
            End Get
        End Property

        Private Sub New()

        End Sub

        Public Shared Function NewObject(account As Integer, debit As Decimal, credit As Decimal, description As String,
                                         reference As String, externalReference As String, transactionDate As Date, transactionType As TransactionType, project As Integer) As GLPosting
            ' This check runs before sign handling. For example, debit 100 with credit -100 is
            ' rejected even though both would become debits.
            If (debit <> 0.0) AndAlso (credit <> 0.0) Then
                Throw New InvalidProgramException("A general ledger posting should NEVER have a debit AND credit component!")
            End If

            ' An account of zero or less is accepted only when both amounts are zero.
            ' AutoPostingList.Add drops such a line because neither of its amounts is above zero.
            If account <= 0 Then
                If (debit <> 0.0) OrElse (credit <> 0.0) Then
                    Throw New InvalidProgramException("A general ledger posting account was never assigned for this transaction!")
                End If
            End If

            Dim o As New GLPosting
            With o

                ._account = account
                ' Since at most one amount is non-zero at this point, plain assignment is enough
                ' and nothing is overwritten. For example, debit -250 with credit 0 stores Credit
                ' 250 and Debit 0.
                If (debit < 0.0) Then
                    ._credit = Math.Abs(debit)
                ElseIf (debit <> 0.0) Then
                    ._debit = debit
                End If

                ' For example, credit -75 with debit 0 stores Debit 75 and Credit 0.
                If (credit < 0.0) Then
                    ._debit = Math.Abs(credit)
                ElseIf (credit <> 0.0) Then
                    ._credit = credit
                End If

                ._project = project
                ._description = description
                ._reference = reference
                ._externalReference = externalReference
                ._transactionDate = transactionDate
                ._transactionType = transactionType

            End With

            Return o
        End Function

    End Class
End Namespace
