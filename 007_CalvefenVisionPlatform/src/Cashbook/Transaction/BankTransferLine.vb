' Holds one cashbook line returned for a bank transfer listing. Its values are loaded read-only
' from a data reader row, and it exposes a single editable Include flag. BankTransferLineList
' calls GetObject once per reader row. GetObject hands the reader to the CSLA data portal, which
' builds an instance through the private constructor and invokes Child_Fetch to copy the row's
' columns into the registered properties. Only Include has a setter, so the other values change
' only through another fetch.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Validation
Imports System.Linq.Expressions


Namespace Cashbook.Transaction

    ''' <summary>
    ''' Represents the bank transfer
    ''' </summary>
    <Serializable()> _
    Public Class BankTransferLine
        Inherits CalvefenBusinessBase(Of BankTransferLine)

#Region " Attributes "
        ''' <summary>
        ''' Each PropertyInfo registers a managed field with the CSLA property system. The getters
        ''' and Child_Fetch reach the stored values only through these keys, so a property added
        ''' without registering here has no backing store.
        ''' </summary>
        Protected Shared ReadOnly _Id As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)

        Protected Shared ReadOnly _TransactionReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionReference)

        Protected Shared ReadOnly _PayeeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Payee)

        Protected Shared ReadOnly _PayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeReference)

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Protected Shared ReadOnly _PaymentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Payment)

        Protected Shared ReadOnly _DepositProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Deposit)

        Protected Shared ReadOnly _WithholdingAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmount)

        Protected Shared ReadOnly _BankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankBranchNumber)

        Protected Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)

        ''' <summary>
        ''' Private, unlike the other fields. It backs the only property with a public setter, and
        ''' its value is not read from any column.
        ''' </summary>
        Private Shared ReadOnly _includeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)



#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Overrides the base class Id. The value is loaded from the CashbookLineId column, not
        ''' from a column named Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(Of Integer)(_Id)

            End Get
        End Property

        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(Of DateTime)(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionReference() As String
            Get
                Return GetProperty(Of String)(_TransactionReferenceProperty)
            End Get
        End Property
        Public ReadOnly Property Payee() As String
            Get
                Return GetProperty(Of String)(_PayeeProperty)
            End Get
        End Property
        Public ReadOnly Property PayeeReference() As String
            Get
                Return GetProperty(Of String)(_PayeeReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(Of String)(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Payment and Deposit are separate columns, each kept exactly as returned; no netting or
        ''' sign handling happens in this class.
        ''' </summary>
        Public ReadOnly Property Payment() As Decimal
            Get
                Return GetProperty(Of Decimal)(_PaymentProperty)
            End Get
        End Property

        Public ReadOnly Property Deposit() As Decimal
            Get
                Return GetProperty(Of Decimal)(_DepositProperty)
            End Get
        End Property
        Public ReadOnly Property WithholdingAmount() As Decimal
            Get
                Return GetProperty(Of Decimal)(_WithholdingAmountProperty)
            End Get
        End Property
        Public ReadOnly Property BankBranchNumber() As String
            Get
                Return GetProperty(Of String)(_BankBranchNumberProperty)
            End Get
        End Property
        Public ReadOnly Property AccountNumber() As String
            Get
                Return GetProperty(Of String)(_AccountNumberProperty)
            End Get
        End Property
        ''' <summary>
        ''' Writable selection flag that every fetch sets to True. Its setter uses SetProperty,
        ''' which goes through CSLA rule checking and change tracking, whereas LoadProperty does
        ''' not.
        ''' </summary>
        Public Property Include() As Boolean
            Get
                Return GetProperty(Of Boolean)(_includeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_includeProperty, value)
            End Set
        End Property


#End Region

#Region " Methods "

        ''' <summary>
        ''' Private so that callers cannot construct lines directly; the data portal can still reach
        ''' this constructor when it creates an instance for Child_Fetch.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Friend factory used by BankTransferLineList. The reader must already be positioned on a
        ''' row, because Child_Fetch reads the current row and never advances it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As BankTransferLine
            Return DataPortal.FetchChild(Of BankTransferLine)(edr)
        End Function


        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' Every value is read by column name from the current row, so column order in the
                ' procedure's result does not matter, but a renamed or missing column fails here.
                LoadProperty(_Id, .GetInteger("CashbookLineId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionReferenceProperty, .GetString("TransactionReference"))
                LoadProperty(_PayeeProperty, .GetString("Payee"))
                LoadProperty(_PayeeReferenceProperty, .GetString("PayeeReference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_PaymentProperty, .GetDecimal("Payment"))
                LoadProperty(_DepositProperty, .GetDecimal("Deposit"))
                ' The column name is cased WithHoldingAmount, which differs from the property name
                ' WithholdingAmount.
                LoadProperty(_WithholdingAmountProperty, .GetDecimal("WithHoldingAmount"))
                LoadProperty(_BankBranchNumberProperty, .GetString("BankBranchNumber"))
                LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
                ' Set through the public property rather than LoadProperty, so each freshly
                ' fetched line starts as included and the assignment passes through SetProperty's
                ' handling.
                Me.Include = True

            End With

        End Sub
#End Region

    End Class

End Namespace
