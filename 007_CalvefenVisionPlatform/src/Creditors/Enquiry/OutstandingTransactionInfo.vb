' Represents one outstanding transaction as a read-only row built from the current data reader
' record. GetObject hands the reader to DataPortal.FetchChild, which runs Child_Fetch to load
' every field, and OutstandingTransactionInfoList calls it once per row. Total is derived from two
' amount columns rather than read directly. The type is converted from a numeric column to the
' TransactionType enumeration.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry
	<Serializable()> _
	Public Class OutstandingTransactionInfo
		Inherits CalvefenReadOnlyBase(Of OutstandingTransactionInfo)

#Region " Business Methods "

		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.Id)

		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property


		Private Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.SourceId)

		''' <summary>
		''' Source Id ( Order Id or Transaction Id )
		''' </summary>
		Public ReadOnly Property SourceId() As Integer
			Get
				Return GetProperty(_SourceIdProperty)
			End Get
		End Property

        Private Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.ParentSourceId)
        Public ReadOnly Property ParentSourceId() As Integer
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Held as the enumeration and converted from the integer TransactionTypeId column at load
        ''' time.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.TransactionType)
        Public ReadOnly Property TransactionType() As Enumerations.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' TransactionNumber is filled from the Reference column, while the Reference property
        ''' below comes from ExternalReference. The property names do not match the column names.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.Total)
        Public ReadOnly Property Total() As Decimal
            Get
                Return (GetProperty(_TotalProperty))
            End Get
        End Property

        ''' <summary>
        ''' Outstanding is read as stored from ForeignOutstanding and is not derived from Total.
        ''' </summary>
        Private Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.Outstanding)
        Public ReadOnly Property Outstanding() As Decimal
            Get
                Return (GetProperty(_OutstandingProperty))
            End Get
        End Property

        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return (GetProperty(_AuditNoProperty))
            End Get
        End Property
        Private Shared ReadOnly _BlockInvoicePaymentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Function(c As OutstandingTransactionInfo) c.BlockInvoicePayment)
        Public ReadOnly Property BlockInvoicePayment As Boolean
            Get
                Return GetProperty(_BlockInvoicePaymentProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' The caller must position the reader on a row first. FetchChild builds the instance and
        ''' runs Child_Fetch with the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader) As OutstandingTransactionInfo
            Return (DataPortal.FetchChild(Of OutstandingTransactionInfo)(edr))
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)
            ' Load data
            With edr
                ' Id comes from TransactionId. SourceId and ParentSourceId are read from their own
                ' columns and are not derived from it.
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_ParentSourceIdProperty, .GetInteger("ParentSourceId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' LoadPropertyConvert turns the integer column into the TransactionType
                ' enumeration before storing it.
                LoadPropertyConvert(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                ' Total is credit minus debit. For example, ForeignCredit 150 and ForeignDebit 40
                ' give 110, while a debit-only row of 40 gives -40, so the sign shows which side
                ' is larger.
                LoadProperty(_TotalProperty, .GetDecimal("ForeignCredit") - .GetDecimal("ForeignDebit"))
                LoadProperty(_OutstandingProperty, .GetDecimal("ForeignOutstanding"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                ' BlockInvoicePayment is only carried as a flag from the row; nothing in this
                ' class acts on it.
                LoadProperty(_BlockInvoicePaymentProperty, .GetBoolean("BlockInvoicePayment"))
            End With
        End Sub

#End Region

    End Class

End Namespace
