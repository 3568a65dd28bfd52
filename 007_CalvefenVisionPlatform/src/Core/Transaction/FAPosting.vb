' Builds an immutable fixed asset posting line whose values are read only through
' IPostFATransactionLine. Callers use the shared NewObject factory. It rejects input where both
' debit and credit are non-zero, moves a negative amount to the opposite side as a positive value,
' and copies the other arguments into private fields. Every property is read-only, so the fields
' keep the values NewObject gave them.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction

    <Serializable()> _
    Public Class FAPosting
        Implements IPostFATransactionLine

#Region " Business Properties "

        ''' <summary>
        ''' These fields start at 0 or an empty string, but NewObject assigns every one, so the
        ''' initializers only remain for an instance made through a subclass constructor, which
        ''' cannot reach these private fields.
        ''' </summary>
        Private _FixedAsset As Integer = 0
        ''' <summary>
        ''' Gets the Asset.
        ''' </summary>
        ''' <value></value>
        ''' <returns>An Integer value</returns>
        Public ReadOnly Property FixedAsset() As Integer Implements IPostFATransactionLine.FixedAsset
            Get
                Return Me._FixedAsset
            End Get
        End Property

        Private _DepreciationBook As Integer = 0
        ''' <summary>
        ''' Gets the DepreciationBook.
        ''' </summary>
        ''' <value></value>
        ''' <returns>An Integer value</returns>
        Public ReadOnly Property DepreciationBook() As Integer Implements IPostFATransactionLine.DepreciationBook
            Get
                Return Me._DepreciationBook
            End Get
        End Property

        ''' <summary>
        ''' Holds the integer value of the FixedAssetPostingMethod enum, converted with CInt in
        ''' NewObject, so the property hands back a plain Integer rather than the enum.
        ''' </summary>
        Private _FixedAssetPostingMethod As Integer = 0
        ''' <summary>
        ''' Gets the FixedAssetPostingMethod used
        ''' </summary>
        ''' <value></value>
        ''' <returns>An Integer value</returns>
        Public ReadOnly Property FixedAssetPostingMethod() As Integer Implements IPostFATransactionLine.FixedAssetPostingMethod
            Get
                Return Me._FixedAssetPostingMethod
            End Get
        End Property

        ''' <summary>
        ''' Together with _Debit, this is never negative after NewObject, and at most one of the two
        ''' is non-zero; a posting made with two zero amounts keeps both at 0.
        ''' </summary>
        Private _Credit As Decimal = 0
        ''' <summary>
        ''' Gets the Credit Component.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Decimal value</returns>
        Public ReadOnly Property Credit() As Decimal Implements IPostFATransactionLine.Credit
            Get
                Return Me._Credit
            End Get
        End Property

        Private _Debit As Decimal = 0
        ''' <summary>
        ''' Gets the Debit Component
        ''' </summary>
        ''' <value></value>
        ''' <returns>A Decimal value</returns>
        Public ReadOnly Property Debit() As Decimal Implements IPostFATransactionLine.Debit
            Get
                Return Me._Debit
            End Get
        End Property

        Private _Description As String = ""
        ''' <summary>
        ''' Gets the Description.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A String value</returns>
        Public ReadOnly Property Description() As String Implements IPostFATransactionLine.Description
            Get
                Return Me._Description
            End Get
        End Property

        Private _Reference As String = ""
        ''' <summary>
        ''' Gets the Reference.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A String value</returns>
        Public ReadOnly Property Reference() As String Implements IPostFATransactionLine.Reference
            Get
                Return Me._Reference
            End Get
        End Property

        Private _TransactionDate As Date
        ''' <summary>
        ''' Gets the TransactionDate
        ''' </summary>
        ''' <value></value>
        ''' <returns>A DateTime value</returns>
        Public ReadOnly Property TransactionDate() As Date Implements IPostFATransactionLine.TransactionDate
            Get
                Return Me._TransactionDate
            End Get
        End Property

        Private _SourceId As Integer = 0
        ''' <summary>
        ''' Gets the SourceId.
        ''' </summary>
        ''' <value></value>
        ''' <returns>An Integer value</returns>
        Public ReadOnly Property SourceId() As Integer Implements IPostFATransactionLine.SourceId
            Get
                Return Me._SourceId
            End Get
        End Property

        Private _TransactionType As TransactionType
        ''' <summary>
        ''' Gets the TransactionType.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A TransactionType value</returns>
        Public ReadOnly Property TransactionType() As TransactionType Implements IPostFATransactionLine.TransactionType
            Get
                Return Me._TransactionType
            End Get
        End Property

        Private _ExternalReference As String = ""
        ''' <summary>
        ''' Gets the ExternalReference.
        ''' </summary>
        ''' <value></value>
        ''' <returns>A String value</returns>
        Public ReadOnly Property ExternalReference() As String Implements IPostFATransactionLine.ExternalReference
            Get
                Return Me._ExternalReference
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected, so code outside the class and its subclasses cannot call New; instances come
        ''' from NewObject, which is the only shown code that fills the private fields.
        ''' </summary>
        Protected Sub New()
            ' require use of factory methods.
        End Sub

        ''' <summary>
        ''' Factory method. Creates a new <see cref="FAPosting" />.
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function NewObject(ByVal FixedAsset As Integer, ByVal DepreciationBook As Integer,
                                         ByVal FixedAssetPostingMethod As FixedAssetPostingMethod, ByVal Debit As Decimal,
                                         ByVal Credit As Decimal, ByVal Description As String, ByVal Reference As String,
                                         ByVal ExternalReference As String, ByVal TransactionDate As Date, ByVal sourceId As Integer,
                                         ByVal TransactionType As TransactionType) As FAPosting
            ' The test uses the raw arguments, so any pair of non-zero amounts throws, even Debit
            ' -5 with Credit 5, which would both end up on the credit side after sign correction.
            If Debit <> 0 AndAlso Credit <> 0 Then
                Throw New InvalidProgramException("A fixed asset posting should NEVER have a debit AND credit component!")
            End If
            Dim FAPosting As New FAPosting()
            With FAPosting
                ' A negative debit is posted as a credit of its absolute value, so Debit -120
                ' gives _Credit 120 and leaves _Debit at 0.
                If Debit < 0 Then
                    ._Credit = Math.Abs(Debit)
                ElseIf Debit <> 0 Then
                    ._Debit = Debit
                End If

                ' This mirrors the debit step, so Credit -30 gives _Debit 30. The guard above
                ' leaves at most one non-zero input, so only one of these two blocks assigns a
                ' field and neither overwrites the other.
                If Credit < 0 Then
                    ._Debit = Math.Abs(Credit)
                ElseIf Credit <> 0 Then
                    ._Credit = Credit
                End If

                ' The remaining arguments are stored as given, with no checks; passing Nothing for
                ' a string replaces the empty-string default with Nothing.
                ._FixedAsset = FixedAsset
                ._DepreciationBook = DepreciationBook
                ._FixedAssetPostingMethod = CInt(FixedAssetPostingMethod)
                ._Description = Description
                ._Reference = Reference
                ._ExternalReference = ExternalReference
                ._TransactionDate = TransactionDate
                ._SourceId = sourceId
                ._TransactionType = TransactionType
            End With
            Return FAPosting
        End Function
#End Region

    End Class
End Namespace
