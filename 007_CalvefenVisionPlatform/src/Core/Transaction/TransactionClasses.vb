' Immutable records that carry the figures for one ledger posting: the offset-refresh amounts of a
' transaction, a bank posting line and a stock posting line. Every value is set once, when the
' object is built, and is only read afterwards through read-only properties. BKPosting can be
' created only through its shared NewObject factory, and ICPosting through its factory or a
' subclass. Both factories turn signed amounts into non-negative debit/credit (or in/out) pairs
' before storing them. The ICPosting factory also rejects any pair that has both sides filled, by
' throwing InvalidProgramException.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction

    ''' <summary>
    ''' Assembly-only serializable holder of four values for one transaction. The constructor fixes
    ''' them and no setters exist, so an instance cannot change after it is created.
    ''' </summary>
    <Serializable()> Friend Class TransactionOffsetRefreshDetailInfo

#Region " Fields "

        Private _unRealisedGain As Decimal
        Private _unRealisedLoss As Decimal
        Private _outstanding As Decimal
        Private _transactionId As Integer

#End Region

#Region " Properties "

        Public ReadOnly Property UnRealisedGain() As Decimal
            Get
                Return _unRealisedGain
            End Get
        End Property

        Public ReadOnly Property UnRealisedLoss() As Decimal
            Get
                Return _unRealisedLoss
            End Get
        End Property

        Public ReadOnly Property Outstanding() As Decimal
            Get
                Return _outstanding
            End Get
        End Property

        Public ReadOnly Property TransactionId() As Integer
            Get
                Return _transactionId
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Copies the arguments into the fields exactly as given, with no range or sign checks, so
        ''' negative or zero amounts pass through unchanged.
        ''' </summary>
        Public Sub New(ByVal unRealisedGain As Decimal, ByVal unRealisedLoss As Decimal, ByVal outstanding As Decimal, ByVal transactionId As Integer)

            _unRealisedGain = unRealisedGain
            _unRealisedLoss = unRealisedLoss
            _outstanding = outstanding
            _transactionId = transactionId

        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Bank posting line exposed through IPostBKTransactionLine. Unlike the other two classes it
    ''' carries no Serializable attribute. Its fields are written only by NewObject, which assigns
    ''' every one of them.
    ''' </summary>
    Public Class BKPosting
        Implements IPostBKTransactionLine

#Region " Fields "

        Private _BankAccount As Integer = 0
        Private _credit As Decimal = 0
        Private _debit As Decimal = 0
        Private _description As String = ""
        ''' <summary>
        ''' Nothing assigned to a Boolean gives False; NewObject overwrites it in any case.
        ''' </summary>
        Private _Presented As Boolean = Nothing
        Private _GroupReference As String = ""
        Private _reference As String = ""
        Private _transactionDate As Date
        ''' <summary>
        ''' The default transaction types here and on _parentSourceTransactionType are always
        ''' replaced by the factory's arguments, so callers never see them.
        ''' </summary>
        Private _transactionType As TransactionType = TransactionType.Payment
        Private _sourceId As Integer
        Private _parentSourceId As Integer
        Private _parentSourceTransactionType As TransactionType = TransactionType.SalesInvoice

#End Region

#Region " Properties "

        Public ReadOnly Property BankAccount() As Integer Implements IPostBKTransactionLine.BankAccount
            Get
                Return _BankAccount
            End Get
        End Property

        Public ReadOnly Property Credit() As Decimal Implements IPostBKTransactionLine.Credit
            Get
                Return _credit
            End Get
        End Property

        Public ReadOnly Property Debit() As Decimal Implements IPostBKTransactionLine.Debit
            Get
                Return _debit
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IPostBKTransactionLine.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property Presented() As Boolean Implements IPostBKTransactionLine.Presented
            Get
                Return _Presented
            End Get
        End Property

        Public ReadOnly Property GroupReference() As String Implements IPostBKTransactionLine.GroupReference
            Get
                Return _GroupReference
            End Get
        End Property

        Public ReadOnly Property Reference() As String Implements IPostBKTransactionLine.Reference
            Get
                Return _reference
            End Get
        End Property

        Public ReadOnly Property TransactionDate() As Date Implements IPostBKTransactionLine.TransactionDate
            Get
                Return _transactionDate
            End Get
        End Property

        Public ReadOnly Property TransactionType() As TransactionType Implements IPostBKTransactionLine.TransactionType
            Get
                Return _transactionType
            End Get
        End Property

        Public ReadOnly Property SourceId() As Integer Implements IPostBKTransactionLine.SourceId
            Get
                Return _sourceId
            End Get
        End Property

        Public ReadOnly Property ParentSourceId() As Integer Implements IPostBKTransactionLine.ParentSourceId
            Get
                Return _parentSourceId
            End Get
        End Property

        Public ReadOnly Property ParentSourceTransactionType() As TransactionType Implements IPostBKTransactionLine.ParentSourceTransactionType
            Get
                Return _parentSourceTransactionType
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so NewObject is the only way to obtain an instance and the sign normalisation
        ''' below cannot be bypassed.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Builds a bank line from signed amounts. A negative amount on one side is moved to the
        ''' other side as a positive value, but only when that other side is zero.
        ''' </summary>
        Public Shared Function NewObject(ByVal bankAccount As Integer, _
                                         ByVal sourceId As Integer, _
                                         ByVal parentSourceId As Integer, _
                                         ByVal parentSourceTransactionType As TransactionType, _
                                         ByVal debit As Decimal, _
                                         ByVal credit As Decimal, _
                                         ByVal description As String, _
                                         ByVal reference As String, _
                                         ByVal groupReference As String, _
                                         ByVal transactionDate As Date, _
                                         ByVal transactionType As TransactionType, _
                     ByVal Presented As Boolean) As BKPosting

            ' A negative debit with no credit becomes a credit. For example, debit -50 and credit
            ' 0 are stored as debit 0 and credit 50. If both sides are non-zero, no swap happens
            ' and the values are stored as given.
            If debit < 0 AndAlso credit = 0 Then

                credit = Math.Abs(debit)
                debit = 0

            End If

            ' Runs after the debit check. A credit produced by that check is already positive, so
            ' this block cannot swap it back. For example, debit 0 and credit -30 are stored as
            ' debit 30 and credit 0.
            If credit < 0 AndAlso debit = 0 Then

                debit = Math.Abs(credit)
                credit = 0

            End If

            ' The object initializer can write the private fields directly because the code runs
            ' inside the class. It assigns every field, so the fields' default values never show
            ' through.
            Return New BKPosting With {._BankAccount = bankAccount,
                 ._sourceId = sourceId, ._parentSourceId = parentSourceId,
                 ._parentSourceTransactionType = parentSourceTransactionType,
                  ._debit = debit,
                  ._credit = credit,
                  ._Presented = Presented,
                  ._description = description,
                  ._reference = reference,
                  ._GroupReference = groupReference,
                  ._transactionDate = transactionDate,
                  ._transactionType = transactionType}


        End Function

#End Region


    End Class


    ''' <summary>
    ''' Stores all values required for a single posting line in the tbICPosting table
    ''' inventory quantities
    ''' </summary>
    <Serializable()> Public Class ICPosting
        Implements IPostICTransactionLine

#Region " Fields "

        ''' <summary>
        ''' Protected fields let subclasses fill in posting values. _sourceId and _materialId are
        ''' private, so among the code shown only this class's factory sets them.
        ''' </summary>
        Protected _product As Integer = 0
        Protected _location As Integer = 0
        Protected _credit As Decimal = 0
        Protected _debit As Decimal = 0
        Protected _creditStock As Decimal = 0
        Protected _debitStock As Decimal = 0
        Protected _description As String = ""
        Protected _reference As String = ""
        Protected _transactionDate As Date
        Protected _quantityIn As Decimal = 0
        Protected _quantityOut As Decimal = 0
        Protected _transactionType As TransactionType = TransactionType.PurchaseDelivery
        Private _sourceId As Integer
        Private _materialId As Integer
        ''' <summary>
        ''' Defaults to an empty string rather than Nothing. The factory still overwrites it with
        ''' whatever the caller passes.
        ''' </summary>
        Protected _externalReference As String = ""
#End Region

#Region " Properties "

        Public ReadOnly Property Product() As Integer Implements IPostICTransactionLine.Product
            Get
                Return _product
            End Get
        End Property

        Public ReadOnly Property Location() As Integer Implements IPostICTransactionLine.Location
            Get
                Return _location
            End Get
        End Property

        Public ReadOnly Property Credit() As Decimal Implements IPostICTransactionLine.Credit
            Get
                Return _credit
            End Get
        End Property

        Public ReadOnly Property Debit() As Decimal Implements IPostICTransactionLine.Debit
            Get
                Return _debit
            End Get
        End Property

        Public ReadOnly Property CreditStock() As Decimal Implements IPostICTransactionLine.CreditStock
            Get
                Return _creditStock
            End Get
        End Property

        Public ReadOnly Property DebitStock() As Decimal Implements IPostICTransactionLine.DebitStock
            Get
                Return _debitStock
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IPostICTransactionLine.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property Reference() As String Implements IPostICTransactionLine.Reference
            Get
                Return _reference
            End Get
        End Property

        Public ReadOnly Property TransactionDate() As Date Implements IPostICTransactionLine.TransactionDate
            Get
                Return _transactionDate
            End Get
        End Property

        Public ReadOnly Property QuantityIn() As Decimal Implements IPostICTransactionLine.QuantityIn
            Get
                Return _quantityIn
            End Get
        End Property

        Public ReadOnly Property QuantityOut() As Decimal Implements IPostICTransactionLine.QuantityOut
            Get
                Return _quantityOut
            End Get
        End Property

        Public ReadOnly Property TransactionType() As TransactionType Implements IPostICTransactionLine.TransactionType
            Get
                Return _transactionType
            End Get
        End Property

        Public ReadOnly Property SourceId() As Integer Implements IPostICTransactionLine.SourceId
            Get
                Return _sourceId
            End Get
        End Property

        Public ReadOnly Property MaterialId() As Integer Implements IPostICTransactionLine.MaterialId
            Get
                Return _materialId
            End Get
        End Property
        Public ReadOnly Property ExternalReference() As String Implements IPostICTransactionLine.ExternalReference
            Get
                Return _externalReference
            End Get
        End Property
#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected, so outside code must use NewObject, while derived classes can still construct
        ''' the object and set the protected fields themselves.
        ''' </summary>
        Protected Sub New()
        End Sub

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' First rejects any pair with both sides non-zero, then normalises signs so each stored
        ''' pair holds at most one positive value. MaterialId may be omitted; its default of Nothing
        ''' becomes 0 for an Integer.
        ''' </summary>
        Public Shared Function NewObject(ByVal product As Integer, _
                                         ByVal location As Integer, _
                                         ByVal debit As Decimal, _
                                         ByVal credit As Decimal, _
                                         ByVal debitStock As Decimal, _
                                         ByVal creditStock As Decimal, _
                                         ByVal quantityIn As Decimal, _
                                         ByVal quantityOut As Decimal, _
                                         ByVal description As String, _
                                         ByVal reference As String, _
                                         ByVal externalReference As String, _
                                         ByVal transactionDate As Date, _
                                         ByVal transactionType As TransactionType, _
                                         ByVal sourceId As Integer, Optional ByVal MaterialId As Integer = Nothing) As ICPosting

            ' Verify that the ICPosting object is not trying to store both debits and credits
            If debit <> 0 AndAlso credit <> 0 Then

                ' The check runs before normalisation and tests only for non-zero values, not
                ' their sign. So debit 10 with credit -5 is rejected, even though both would end
                ' up on the debit side.
                Throw New InvalidProgramException("A stock posting should NEVER have a debit AND credit component!")

            End If

            ' Verify that the ICPosting object is not trying to store both debits and credits
            If debitStock <> 0 AndAlso creditStock <> 0 Then

                ' The same both-sides rule applies to the stock value pair, again before any sign
                ' handling.
                Throw New InvalidProgramException("A stock posting should NEVER have a debit stock AND credit stock component!")

            End If

            ' Verify that the ICPosting object is not trying to store both debits and credits
            If quantityIn <> 0 AndAlso quantityOut <> 0 Then

                ' The same rule applies to quantities, so a single line never records movement in
                ' both directions.
                Throw New InvalidProgramException("A stock posting should NEVER have a quantity in AND quantity out component!")

            End If

            ' All amount fields start at 0 from their initializers. The blocks below assign only
            ' the side that receives a non-zero value, so a zero input leaves both sides at 0.
            Dim icPosting As New ICPosting

            With icPosting

                ' A negative debit is stored as a positive credit. For example, debit -12.5 with
                ' credit 0 gives _credit 12.5 and _debit 0. The earlier guard allows at most one
                ' non-zero input per pair, so this block and the next never both write the same
                ' field.
                If debit < 0 Then

                    ._credit = Math.Abs(debit)

                ElseIf debit <> 0 Then

                    ._debit = debit

                End If

                ' This mirrors the debit handling. For example, credit -8 gives _debit 8, and a
                ' positive credit is stored unchanged.
                If credit < 0 Then

                    ._debit = Math.Abs(credit)

                ElseIf credit <> 0 Then

                    ._credit = credit

                End If

                ' Stock values follow the same rule: a negative debitStock becomes a positive
                ' creditStock. For example, -4 gives _creditStock 4.
                If debitStock < 0 Then

                    ._creditStock = Math.Abs(debitStock)

                ElseIf debitStock <> 0 Then

                    ._debitStock = debitStock

                End If

                ' A negative creditStock is moved to _debitStock as its absolute value, and a
                ' positive one is kept as it is.
                If creditStock < 0 Then

                    ._debitStock = Math.Abs(creditStock)

                ElseIf creditStock <> 0 Then

                    ._creditStock = creditStock

                End If

                ' A negative incoming quantity is recorded as outgoing. For example, quantityIn -3
                ' gives _quantityOut 3 and _quantityIn 0.
                If quantityIn < 0 Then

                    ._quantityOut = Math.Abs(quantityIn)

                ElseIf quantityIn <> 0 Then

                    ._quantityIn = quantityIn

                End If

                ' A negative outgoing quantity is recorded as incoming. For example, quantityOut
                ' -2 gives _quantityIn 2.
                If quantityOut < 0 Then

                    ._quantityIn = Math.Abs(quantityOut)

                ElseIf quantityOut <> 0 Then

                    ._quantityOut = quantityOut

                End If

                ' The remaining descriptive and identifying values are copied without checks, so
                ' empty or Nothing strings are stored as passed.
                ._product = product
                ._location = location
                ._description = description
                ._reference = reference
                ._externalReference = externalReference
                ._transactionDate = transactionDate
                ._transactionType = transactionType
                ._sourceId = sourceId
                ' When the optional argument is omitted, this stores 0.
                ._materialId = MaterialId

            End With

            ' The returned object has no setters, so its normalised values are fixed from this
            ' point.
            Return icPosting

        End Function

#End Region

    End Class

End Namespace
