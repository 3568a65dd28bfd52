' Loads the outstanding financial transactions of a service request from the current result set of
' a caller-owned reader into a read-only list. OutstandingTransactionInfoList.GetList hands the
' reader to its Child_Fetch, which calls OutstandingTransactionInfo.GetObject once per row. Each
' item keeps its own and its parent source's id and transaction type. It also derives a signed
' total from debit and credit, and an outstanding value priced per unit and rounded to the user's
' currency decimals.
Imports Calvefen.Vision.Platform.Common.Extensions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports System.Text
Imports Calvefen.Vision.Platform.Common

Namespace Service.Enquiry
    <Serializable()> _
    Public Class OutstandingTransactionInfo
        Inherits CalvefenReadOnlyBase(Of OutstandingTransactionInfo)

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)

        Public ReadOnly Property SourceId() As Integer
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)

        Public ReadOnly Property ParentSourceId() As Integer
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)

        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)

        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentSourceTransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.ParentSourceTransactionType)

        Public ReadOnly Property ParentSourceTransactionType() As TransactionType
            Get
                Return GetProperty(_ParentSourceTransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' TransactionNumber is filled from the Reference column, while Reference below comes from
        ''' ExternalReference.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)

        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Outstanding stays at its default whenever the row's Quantity is zero, because no
        ''' per-unit value can be derived then.
        ''' </summary>
        Private Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Outstanding)

        Public ReadOnly Property Outstanding() As Decimal
            Get
                Return GetProperty(_OutstandingProperty)
            End Get
        End Property

        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)

        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

#End Region

#Region " Constructor "

        Private Sub New()
            'Use factory methods.
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Maps only the current row; the list's loop advances the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As OutstandingTransactionInfo
            Return DataPortal.FetchChild(Of OutstandingTransactionInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_ParentSourceIdProperty, .GetInteger("ParentSourceId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' LoadPropertyConvert turns the integer type ids read from the row into
                ' TransactionType values, for both the transaction and its parent source.
                LoadPropertyConvert(Of TransactionType, Integer)(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
                LoadPropertyConvert(Of TransactionType, Integer)(_ParentSourceTransactionTypeProperty, .GetInteger("ParentSourceTransactionTypeId"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                ' Total is signed: debit 100 and credit 0 give 100, while debit 0 and credit 40
                ' give -40.
                LoadProperty(_TotalProperty, .GetDecimal("Debit") - .GetDecimal("Credit"))
                ' Outstanding is the unit value (Debit minus Credit, divided by Quantity) times
                ' the outstanding quantity, rounded to the currency decimals with midpoints away
                ' from zero. With debit 10, credit 0, quantity 3 and outstanding 2, this gives
                ' 3.3333… × 2 = 6.6666…, stored as 6.67 at 2 decimals. The zero-quantity check
                ' keeps Decimal division from throwing DivideByZeroException.
                If .GetDecimal("Quantity") <> 0 Then LoadProperty(_OutstandingProperty, Decimal.Round(((.GetDecimal("Debit") - .GetDecimal("Credit")) / .GetDecimal("Quantity")) * .GetDecimal("Outstanding"), UserDefaultManager.GetManager().CM.Currency.Decimals, MidpointRounding.AwayFromZero))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
            End With
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public Class OutstandingTransactionInfoList
        Inherits CalvefenReadOnlyListBase(Of OutstandingTransactionInfoList, OutstandingTransactionInfo)

#Region " Constructor "

        Private Sub New()
            'Do not allow new instances of this class.
        End Sub

        ''' <summary>
        ''' Reads the current result set of the service request's financial enquiry; the caller
        ''' owns the reader and its position.
        ''' </summary>
        Friend Shared Function GetList(ByVal serviceRequestId As Integer, ByVal edr As ExtendedSafeDataReader) As OutstandingTransactionInfoList
            Return DataPortal.FetchChild(Of OutstandingTransactionInfoList)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' IsReadOnly is lifted so Add works, and change events are muted during the bulk load;
        ''' both are restored after the last row.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Stops at the end of the current result set without calling NextResult, leaving the
            ' reader's position to the caller.
            Do While edr.Read
                Me.Add(OutstandingTransactionInfo.GetObject(edr))
            Loop

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
