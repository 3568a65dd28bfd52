#Region "Imports"

Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.BusinessActivity.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Utilities

#End Region

Namespace BusinessActivity.Transaction

#Region " TaxPeriodTransactionInfo  "

  ''' <summary>
  ''' A read-only business activity transaction entity for the specified tax period, used by the <see cref="TaxBox">TaxBox</see>.
  ''' </summary>
  <Serializable()>
  Public Class TaxPeriodTransactionInfo
    Inherits CalvefenReadOnlyBase(Of TaxPeriodTransactionInfo)
    Implements ITaxPeriodTransactionInfo

#Region "Business Properties and Methods "

    ''' <summary>
    ''' Fields are set only in Child_Fetch, so an instance never changes after it is loaded.
    ''' </summary>
    Private _Id As Integer
    ''' <summary>
    ''' Gets id of the Transaction Entity.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer Implements ITaxPeriodTransactionInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Private _date As Date
    ''' <summary>
    ''' Gets date of the Transaction.
    ''' </summary>
    Public ReadOnly Property [Date] As Date Implements ITaxPeriodTransactionInfo.Date
      Get
        Return _date
      End Get
    End Property

    Private _reference As String
    ''' <summary>
    ''' Gets reference of the Transaction.
    ''' </summary>
    Public ReadOnly Property Reference As String Implements ITaxPeriodTransactionInfo.Reference
      Get
        Return _reference
      End Get
    End Property

    Private _externalReference As String
    ''' <summary>
    ''' Gets external reference of the Transaction.
    ''' </summary>
    Public ReadOnly Property ExternalReference As String Implements ITaxPeriodTransactionInfo.ExternalReference
      Get
        Return _externalReference
      End Get
    End Property

    Private _Description As String
    ''' <summary>
    ''' Gets description of the Transaction.
    ''' </summary>
    Public ReadOnly Property Description As String Implements ITaxPeriodTransactionInfo.Description
      Get
        Return _Description
      End Get
    End Property

    Private _exclusiveAmount As Decimal
    ''' <summary>
    ''' Gets Exclusive Amount of the Transaction.
    ''' </summary>
    Public ReadOnly Property ExclusiveAmount As Decimal Implements ITaxPeriodTransactionInfo.ExclusiveAmount

      Get
        Return _exclusiveAmount
      End Get
    End Property

    Private _taxAmount As Decimal
    ''' <summary>
    ''' Gets Tax Amount of the Transaction.
    ''' </summary>
    Public ReadOnly Property TaxAmount As Decimal Implements ITaxPeriodTransactionInfo.TaxAmount
      Get
        Return _taxAmount
      End Get
    End Property

    Private _inclusiveAmount As Decimal
    ''' <summary>
    ''' Gets Inclusive Amount of the Transaction i.e. ExclusiveAmount + TaxAmount.
    ''' </summary>
    Public ReadOnly Property InclusiveAmount As Decimal Implements ITaxPeriodTransactionInfo.InclusiveAmount
      Get
        Return _inclusiveAmount
      End Get
    End Property

    Private _transactionTypeId As TransactionType
    ''' <summary>
    ''' Gets the type of the Transaction.
    ''' </summary>
    Public ReadOnly Property TransactionTypeId As TransactionType Implements ITaxPeriodTransactionInfo.TransactionTypeId
      Get
        Return _transactionTypeId
      End Get
    End Property

    Private _auditNo As String
    ''' <summary>
    ''' Gets the audit number of the Transaction.
    ''' </summary>
    Public ReadOnly Property AuditNo As String Implements ITaxPeriodTransactionInfo.AuditNo
      Get
        Return _auditNo
      End Get
    End Property

    ' Tax box of the transaction
    Private _taxBoxId As Integer
    ''' <summary>
    ''' Gets the id of the tax box of the Transaction.
    ''' </summary>
    Public ReadOnly Property TaxBoxId As Integer Implements ITaxPeriodTransactionInfo.TaxBoxId
      Get
        Return _taxBoxId
      End Get
    End Property

    Private _taxBoxCode As String
    ''' <summary>
    ''' Gets the Code of the tax box of the Transaction.
    ''' </summary>
    Public ReadOnly Property TaxBoxCode As String Implements ITaxPeriodTransactionInfo.TaxBoxCode
      Get
        Return _taxBoxCode
      End Get
    End Property

    Private _taxCode As String
    ''' <summary>
    ''' Gets the Tax Code of the Transaction.
    ''' </summary>
    Public ReadOnly Property TaxCode As String Implements ITaxPeriodTransactionInfo.TaxCode
      Get
        Return _taxCode
      End Get
    End Property

    Private _taxDescription As String
    ''' <summary>
    ''' Gets the Tax Description of the Transaction.
    ''' </summary>
    Public ReadOnly Property TaxDescription As String Implements ITaxPeriodTransactionInfo.TaxDescription
      Get
        Return _taxDescription
      End Get
    End Property

    Private _transactionType As String
    ''' <summary>
    ''' Gets the string representation for the TransactionTypeId such as 'Bank Rec', etc.
    ''' </summary>
    Public ReadOnly Property TransactionType As String Implements ITaxPeriodTransactionInfo.TransactionType
      Get
        Return _transactionType
      End Get
    End Property

#Region " Bank Account Info "

    Private _accountCode As String
    Public ReadOnly Property AccountCode() As String Implements ITaxPeriodTransactionInfo.AccountCode
      Get
        Return _accountCode
      End Get
    End Property

    Private _accountName As String
    Public ReadOnly Property AccountName() As String Implements ITaxPeriodTransactionInfo.AccountName
      Get
        Return _accountName
      End Get
    End Property

    Private _accountType As String
    Public ReadOnly Property AccountType() As String Implements ITaxPeriodTransactionInfo.AccountType
      Get
        Return _accountType
      End Get
    End Property

#End Region

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The constructor is private, so instances come only from GetObject through
    ''' DataPortal.FetchChild.
    ''' </summary>
    Private Sub New()
      ' prevent direct creation
    End Sub

    ''' <summary>
    ''' Reads the reader's current row and never calls Read itself, so the caller must have moved
    ''' the reader to a row first.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TaxPeriodTransactionInfo
      Return DataPortal.FetchChild(Of TaxPeriodTransactionInfo)(dr)
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Columns are read by name, so the result set must supply every column below, in any order.
    ''' </summary>
    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
      With dr
        _Id = .GetInteger("TransactionId")
        _date = .GetDateTime("TransactionDate")
        _reference = .GetString("Reference")
        _externalReference = .GetString("ExternalReference")
        _Description = .GetString("Description")

        ' load transaction type and relevant info
        _transactionTypeId = CType(.GetInt32("TransactionTypeId"), TransactionType)
        _transactionType = .GetString("TransactionType")

        ' Sales-side types are negated so they show with the opposite sign to purchase-side types
        ' in the tax period. These are sales invoice, sales credit, receipt, job pre-invoice, job
        ' credit and job costed invoice. Any other type keeps its stored sign.
        Dim _sign = If(_transactionTypeId = Core.Enumerations.TransactionType.SalesInvoice OrElse
                   _transactionTypeId = Core.Enumerations.TransactionType.SalesCredit OrElse
                   _transactionTypeId = Core.Enumerations.TransactionType.Receipt OrElse
                   _transactionTypeId = Core.Enumerations.TransactionType.JobPreInvoice OrElse
                   _transactionTypeId = Core.Enumerations.TransactionType.JobCredit OrElse
                   _transactionTypeId = Core.Enumerations.TransactionType.JobCostedInvoice, -1, 1)
        ' All three amounts take the same sign, so Inclusive = Exclusive + Tax still holds after
        ' the flip whenever it held for the stored values. For example, a sales invoice stored as
        ' 100, 10 and 110 loads as -100, -10 and -110.
        _exclusiveAmount = .GetDecimal("ExclusiveAmount") * _sign
        _taxAmount = .GetDecimal("TaxAmount") * _sign
        _inclusiveAmount = .GetDecimal("InclusiveAmount") * _sign
        _auditNo = .GetString("AuditNo")

        'load tax box info
        _taxBoxId = .GetInteger("TaxBoxId")
        _taxBoxCode = .GetString("TaxBoxCode")
        _taxCode = .GetString("TaxCode")
        _taxDescription = .GetString("TaxDescription")

        ' load bank account info
        _accountCode = .GetString("AccountCode")
        _accountName = .GetString("AccountName")
        _accountType = .GetString("AccountType")
      End With
    End Sub

#End Region
  End Class

#End Region

#Region " TaxPeriodTransactionInfoList "

  ''' <summary>
  ''' A descendant of <see cref="CalvefenReadOnlyListBase(Of T, C)">ReadOnlyListBase</see> that represents the read-only list of <see cref="TaxPeriodTransactionInfo">TaxPeriodTransactionInfo</see> objects .
  ''' </summary>
  <Serializable()>
  Public Class TaxPeriodTransactionInfoList
    Inherits CalvefenReadOnlyListBase(Of TaxPeriodTransactionInfoList, TaxPeriodTransactionInfo)

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As TaxPeriodTransactionInfoList
      Return DataPortal.FetchChild(Of TaxPeriodTransactionInfoList)(edr)
    End Function

    ''' <summary>
    ''' Change events are off while the list fills, so one notification is not raised per row.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      RaiseListChangedEvents = False
      ' Set the read writing mode to enable populating the list
      IsReadOnly = False

      ' Reads until the reader has no more rows. An empty result gives an empty list.
      Do While edr.Read
        Add(TaxPeriodTransactionInfo.GetObject(edr))
      Loop

      ' Restore the read-only mode
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

#End Region

End Namespace
