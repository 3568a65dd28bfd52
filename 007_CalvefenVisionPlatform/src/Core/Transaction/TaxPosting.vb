Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction
    ''' <summary>
    ''' Tax Posting is in reference to a tax applicable for a transaction
    ''' </summary>
    <Serializable()> _
    Public Class TaxPosting
        Implements IPostTaxTransactionLine

        ''' <summary>
        ''' Identifiers default to 0 and strings to empty, so each factory fills only the fields its
        ''' kind of posting uses. No factory sets more than one of Customer, Supplier and Account.
        ''' </summary>
        Private _Account As Integer = 0
        ''' <summary>
        ''' Only NewCustomerObject writes this field, so it reads 0 on account, supplier, cash and
        ''' discount postings.
        ''' </summary>
        Private _Customer As Integer = 0
        ''' <summary>
        ''' Discount postings never receive a description, so Description returns String.Empty for
        ''' them. The other four factories copy whatever the caller passes, including Nothing.
        ''' </summary>
        Private _Description As String = String.Empty
        ''' <summary>
        ''' ExclusiveAmount is the one amount that every factory writes. The customer, account,
        ''' supplier and cash factories store the exclusive figure passed in, while
        ''' NewDiscountObject stores its discountamount argument here instead.
        ''' </summary>
        Private _ExclusiveAmount As Decimal = 0.0
        ''' <summary>
        ''' Like Reference, this is copied as given by four factories and stays empty only on
        ''' discount postings.
        ''' </summary>
        Private _ExternalReference As String = String.Empty
        Private _Reference As String = String.Empty
        ''' <summary>
        ''' Source is the only identifier written by all five factories, including the discount
        ''' factory, which otherwise fills only the date and type.
        ''' </summary>
        Private _Source As Integer = 0
        ''' <summary>
        ''' SourceLine and SourceLineNo are stored as two separate values with no check that they
        ''' agree. Discount postings leave both at 0.
        ''' </summary>
        Private _SourceLine As Integer = 0
        Private _SourceLineNo As Integer = 0
        ''' <summary>
        ''' Only NewSupplierObject writes this field.
        ''' </summary>
        Private _Supplier As Integer = 0
        ''' <summary>
        ''' TaxableAmount and TaxAmount are passed through unchanged, with no check that TaxAmount
        ''' relates to TaxableAmount or ExclusiveAmount.
        ''' </summary>
        Private _TaxableAmount As Decimal = 0.0
        Private _TaxAmount As Decimal = 0.0
        ''' <summary>
        ''' The customer, account and supplier factories set the tax code, and it reads 0 on cash
        ''' and discount postings.
        ''' </summary>
        Private _TaxCode As Integer = 0
        ''' <summary>
        ''' This field has no initialiser, but every factory sets it, so instances built through
        ''' them never keep DateTime.MinValue.
        ''' </summary>
        Private _TransactionDate As DateTime
        ''' <summary>
        ''' This field has no initialiser, but every factory assigns it from its transactionType
        ''' argument, so a factory-built posting never falls back to the enum's zero value here.
        ''' </summary>
        Private _TransactionType As TransactionType
        ''' <summary>
        ''' This reads 0 on every posting except cash ones.
        ''' </summary>
        Private _TransactionId As Integer = 0
        ''' <summary>
        ''' Nullable so that postings whose factory takes no source transaction type (customer,
        ''' supplier, discount) report Nothing rather than the enum's zero value.
        ''' </summary>
        Private _SourceTransactionType As TransactionType? = Nothing

        ''' <summary>
        ''' Being private, it confines creation to the Shared factories below. Since every property
        ''' is read-only, a posting cannot change after a factory returns it.
        ''' </summary>
        Private Sub New()
            'prevents default constructor
        End Sub

        ''' <summary>
        ''' Each getter below hands back its backing field and serves as the IPostTaxTransactionLine
        ''' implementation, so callers holding only the interface see exactly the values the factory
        ''' stored.
        ''' </summary>
        Public ReadOnly Property Account() As Integer Implements IPostTaxTransactionLine.Account
            Get
                Return Me._Account
            End Get
        End Property
        Public ReadOnly Property Customer() As Integer Implements IPostTaxTransactionLine.Customer
            Get
                Return Me._Customer
            End Get
        End Property
        Public ReadOnly Property Description() As String Implements IPostTaxTransactionLine.Description
            Get
                Return Me._Description
            End Get
        End Property
        Public ReadOnly Property ExclusiveAmount() As System.Decimal Implements IPostTaxTransactionLine.ExclusiveAmount
            Get
                Return Me._ExclusiveAmount
            End Get
        End Property
        Public ReadOnly Property ExternalReference() As String Implements IPostTaxTransactionLine.ExternalReference
            Get
                Return Me._ExternalReference
            End Get
        End Property
        Public ReadOnly Property Reference() As String Implements IPostTaxTransactionLine.Reference
            Get
                Return Me._Reference
            End Get
        End Property
        Public ReadOnly Property Source() As Integer Implements IPostTaxTransactionLine.Source
            Get
                Return Me._Source
            End Get
        End Property
        Public ReadOnly Property SourceLine() As Integer Implements IPostTaxTransactionLine.SourceLine
            Get
                Return Me._SourceLine
            End Get
        End Property
        Public ReadOnly Property SourceLineNo() As Integer Implements IPostTaxTransactionLine.SourceLineNo
            Get
                Return Me._SourceLineNo
            End Get
        End Property
        Public ReadOnly Property Supplier() As Integer Implements IPostTaxTransactionLine.Supplier
            Get
                Return Me._Supplier
            End Get
        End Property
        Public ReadOnly Property TaxableAmount() As Decimal Implements IPostTaxTransactionLine.TaxableAmount
            Get
                Return Me._TaxableAmount
            End Get
        End Property
        Public ReadOnly Property TaxAmount() As Decimal Implements IPostTaxTransactionLine.TaxAmount
            Get
                Return Me._TaxAmount
            End Get
        End Property
        Public ReadOnly Property TaxCode() As Integer Implements IPostTaxTransactionLine.TaxCode
            Get
                Return Me._TaxCode
            End Get
        End Property
        Public ReadOnly Property TransactionDate() As DateTime Implements IPostTaxTransactionLine.TransactionDate
            Get
                Return Me._TransactionDate
            End Get
        End Property
        ''' <summary>
        ''' Unlike SourceTransactionType, this value is always assigned by whichever factory built
        ''' the posting.
        ''' </summary>
        Public ReadOnly Property TransactionType() As TransactionType Implements IPostTaxTransactionLine.TransactionType
            Get
                Return Me._TransactionType
            End Get
        End Property
        Public ReadOnly Property TransactionId() As Integer Implements IPostTaxTransactionLine.TransactionId
            Get
                Return Me._TransactionId
            End Get
        End Property
        ''' <summary>
        ''' HasValue is True only for postings from NewAccountObject and NewCashObject. The other
        ''' three factories leave it Nothing, so callers must test HasValue before reading Value.
        ''' </summary>
        Public ReadOnly Property SourceTransactionType() As TransactionType? Implements IPostTaxTransactionLine.SourceTransactionType
            Get
                Return Me._SourceTransactionType
            End Get
        End Property

        ''' <summary>
        ''' Customer posting: sets Customer and the tax figures. Account, Supplier and TransactionId
        ''' stay 0 and SourceTransactionType stays Nothing.
        ''' </summary>
        Public Shared Function NewCustomerObject(ByVal taxcode As Integer,
                                                 ByVal customer As Integer,
                                                     ByVal source As Integer,
                                                 ByVal sourceline As Integer,
                                                 ByVal sourcelineno As Integer,
                                                 ByVal exclusiveamount As Decimal,
                                                 ByVal taxableamount As Decimal,
                                                 ByVal taxamount As Decimal,
                                                     ByVal description As String,
                                                 ByVal reference As String,
                                                 ByVal externalReference As String,
                                                     ByVal transactionDate As DateTime,
                                                 ByVal transactionType As TransactionType) As TaxPosting
            ' The private constructor can be called here because the factory is a member of the
            ' class. The field initialisers have already run, so any field the block below skips
            ' keeps 0 or an empty string.
            Dim tax As New TaxPosting
            ' The With block writes the private fields directly because the matching properties
            ' have no setters.
            With tax
                ' Each assignment writes a distinct field and none depends on another, so their
                ' order can change freely.
                ._TaxCode = taxcode
                ' Only the customer identifier is set as the party, and Account, Supplier and
                ' TransactionId keep their initial 0.
                ._Customer = customer
                ._Source = source
                ._SourceLine = sourceline
                ._SourceLineNo = sourcelineno
                ._ExclusiveAmount = exclusiveamount
                ._TaxableAmount = taxableamount
                ._TaxAmount = taxamount
                ._Description = description
                ._Reference = reference
                ._ExternalReference = externalReference
                ' The date is stored exactly as passed, including its time part and Kind, with no
                ' conversion.
                ._TransactionDate = transactionDate
                ._TransactionType = transactionType
            End With
            Return tax
        End Function

        ''' <summary>
        ''' Account posting: the only factory with a tax code that also records the source
        ''' transaction type, set alongside Account.
        ''' </summary>
        Public Shared Function NewAccountObject(ByVal taxcode As Integer,
                                                 ByVal account As Integer,
                                                ByVal sourceTransactionType As TransactionType,
                                                     ByVal source As Integer,
                                                 ByVal sourceline As Integer,
                                                 ByVal sourcelineno As Integer,
                                                 ByVal exclusiveamount As Decimal,
                                                 ByVal taxableamount As Decimal,
                                                 ByVal taxamount As Decimal,
                                                     ByVal description As String,
                                                 ByVal reference As String,
                                                 ByVal externalReference As String,
                                                     ByVal transactionDate As DateTime,
                                                 ByVal transactionType As TransactionType) As TaxPosting
            ' This follows the same construction pattern as NewCustomerObject, with Account in
            ' place of Customer.
            Dim tax As New TaxPosting
            With tax
                ._TaxCode = taxcode
                ._Account = account
                ' The plain TransactionType argument widens to TransactionType? on assignment, so
                ' SourceTransactionType.HasValue becomes True even when the argument is the enum's
                ' zero value.
                ._SourceTransactionType = sourceTransactionType
                ._Source = source
                ._SourceLine = sourceline
                ._SourceLineNo = sourcelineno
                ._ExclusiveAmount = exclusiveamount
                ._TaxableAmount = taxableamount
                ._TaxAmount = taxamount
                ._Description = description
                ._Reference = reference
                ._ExternalReference = externalReference
                ._TransactionDate = transactionDate
                ._TransactionType = transactionType
            End With
            Return tax
        End Function

        ''' <summary>
        ''' Supplier posting mirrors the customer one, with Supplier set in place of Customer.
        ''' </summary>
        Public Shared Function NewSupplierObject(ByVal taxcode As Integer,
                                                 ByVal supplier As Integer,
                                                 ByVal source As Integer,
                                                 ByVal sourceline As Integer,
                                                 ByVal sourcelineno As Integer,
                                                 ByVal exclusiveamount As Decimal,
                                                 ByVal taxableamount As Decimal,
                                                 ByVal taxamount As Decimal,
                                                 ByVal description As String,
                                                 ByVal reference As String,
                                                 ByVal externalReference As String,
                                                 ByVal transactionDate As DateTime,
                                                 ByVal transactionType As TransactionType) As TaxPosting
            ' The supplier posting is built exactly like the customer posting, except that the
            ' party goes into _Supplier.
            Dim tax As New TaxPosting
            With tax
                ._TaxCode = taxcode
                ' Customer and Account stay 0, and SourceTransactionType stays Nothing because
                ' this factory takes no source transaction type.
                ._Supplier = supplier
                ._Source = source
                ._SourceLine = sourceline
                ._SourceLineNo = sourcelineno
                ._ExclusiveAmount = exclusiveamount
                ._TaxableAmount = taxableamount
                ._TaxAmount = taxamount
                ._Description = description
                ._Reference = reference
                ._ExternalReference = externalReference
                ._TransactionDate = transactionDate
                ._TransactionType = transactionType
            End With
            Return tax
        End Function


        ''' <summary>
        ''' Cash posting carries no tax code, party or account. TaxableAmount and TaxAmount stay 0,
        ''' and it is the only factory that sets TransactionId.
        ''' </summary>
        Public Shared Function NewCashObject(ByVal transactionid As Integer,
                                         ByVal source As Integer,
                                         ByVal sourceTransactionType As TransactionType,
                                         ByVal sourceline As Integer,
                                         ByVal sourcelineno As Integer,
                                         ByVal exclusiveamount As Decimal,
                                         ByVal description As String,
                                         ByVal reference As String,
                                         ByVal externalReference As String,
                                         ByVal transactionDate As DateTime,
                                         transactionType As TransactionType) As TaxPosting
            ' The parameter order here puts source before sourceTransactionType, which is the
            ' reverse of NewAccountObject, so positional callers must not swap them when moving
            ' between the two.
            Dim tax As New TaxPosting
            With tax
                ._TransactionId = transactionid
                ._Source = source
                ' As with the account posting, this widens to a nullable that holds a value, so
                ' cash postings always report HasValue True.
                ._SourceTransactionType = sourceTransactionType
                ._SourceLine = sourceline
                ._SourceLineNo = sourcelineno
                ' For example, NewCashObject(7, 3, type, 1, 1, 100D, ...) yields TransactionId 7,
                ' Source 3, SourceLine 1, ExclusiveAmount 100, TaxAmount 0 and TaxCode 0.
                ._ExclusiveAmount = exclusiveamount
                ._Description = description
                ._Reference = reference
                ._ExternalReference = externalReference
                ._TransactionDate = transactionDate
                ._TransactionType = transactionType
            End With
            Return tax
        End Function


        ''' <summary>
        ''' Discount posting sets only Source, date, type and the discount, which is held in
        ''' ExclusiveAmount. Every other identifier is 0 and every string is empty.
        ''' </summary>
        Public Shared Function NewDiscountObject(ByVal source As Integer, ByVal discountamount As Decimal, ByVal transactionDate As DateTime, ByVal transactionType As TransactionType) As TaxPosting
            Dim tax As New TaxPosting
            With tax
                ._Source = source
                ' For example, NewDiscountObject(5, 12.50D, d, t) gives Source 5 and
                ' ExclusiveAmount 12.50, with TaxableAmount, TaxAmount and SourceLine all 0 and
                ' Description empty.
                ._ExclusiveAmount = discountamount
                ._TransactionDate = transactionDate
                ._TransactionType = transactionType
            End With
            ' The returned posting has SourceTransactionType Nothing, since no source transaction
            ' type is passed in.
            Return tax
        End Function
    End Class

End Namespace
