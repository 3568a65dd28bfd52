' Holds one clearing line copied from a POSClearingWizardTransactionInfo. It takes the source's
' amount, account, payee, payment type and cheque and bank details, and adds a reference and group
' reference supplied by the caller. Lines are created only through NewObject, which goes through
' the CSLA data portal so that Child_Create fills the fields. Callers can change Amount except on
' cheque lines, where CanWriteProperty refuses the write. Code in the same assembly can still grow
' Amount through AddAmount, which bypasses that check.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Enumerations
Imports Calvefen.Vision.Platform.Validation

Imports System.ComponentModel.DataAnnotations
Imports System.Transactions
Imports System.Data.SqlClient

Namespace Cashbook.Transaction

  <Serializable()>
  Public Class POSClearingWizardInfo
    Inherits CalvefenBusinessBase(Of POSClearingWizardInfo)

#Region " Business Methods "


    ''' <summary>
    ''' Id comes from GetNextId in Child_Create, not from the source row, so it does not match the
    ''' source's ClearingTransactionId.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property


    Private Shared ReadOnly _GeneralLedgerAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GeneralLedgerAccount)

    Public ReadOnly Property GeneralLedgerAccount() As Integer
      Get
        Return GetProperty(_GeneralLedgerAccountProperty)
      End Get

    End Property

    Private Shared ReadOnly _TypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TypeDescription)

    Public ReadOnly Property TypeDescription() As String
      Get
        Return GetProperty(_TypeDescriptionProperty)
      End Get

    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

    ''' <summary>
    ''' Reference and GroupReference stay writable after creation, while every field copied from the
    ''' source is read-only.
    ''' </summary>
    Public Property Reference() As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
      Set(value As String)
        SetProperty(_ReferenceProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupReference)

    Public Property GroupReference() As String
      Get
        Return GetProperty(_GroupReferenceProperty)
      End Get
      Set(value As String)
        SetProperty(_GroupReferenceProperty, value)
      End Set

    End Property

    Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)

    Public Property Amount() As Decimal
      Get
        Return GetProperty(_AmountProperty)
      End Get
      Set(value As Decimal)
        SetProperty(_AmountProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Adds value onto the current Amount through LoadProperty, which in CSLA skips
    ''' CanWriteProperty and runs no rules, so it still works on cheque lines. For example, 100.00
    ''' plus 25.50 leaves 125.50, and a negative value lowers the total.
    ''' </summary>
    Friend Sub AddAmount(value As Decimal)
      LoadProperty(_AmountProperty, Amount + value)
    End Sub

    Private Shared ReadOnly _PaymentTypeProperty As PropertyInfo(Of PayProcessDefaultAccountType) = RegisterProperty(Of PayProcessDefaultAccountType)(Function(c) c.PaymentType)

    Public ReadOnly Property PaymentType() As PayProcessDefaultAccountType
      Get
        Return GetProperty(_PaymentTypeProperty)
      End Get

    End Property

    Private Shared ReadOnly _PayeeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Payee)

    Public ReadOnly Property Payee() As String
      Get
        Return GetProperty(_PayeeProperty)
      End Get

    End Property

    Private Shared ReadOnly _ChequeNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ChequeNumber)

    Public ReadOnly Property ChequeNumber() As String
      Get
        Return GetProperty(_ChequeNumberProperty)
      End Get

    End Property

    Private Shared ReadOnly _BankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankBranchNumber)

    Public ReadOnly Property BankBranchNumber() As String
      Get
        Return GetProperty(_BankBranchNumberProperty)
      End Get

    End Property

    Private Shared ReadOnly _BankAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountNumber)

    Public ReadOnly Property BankAccountNumber() As String
      Get
        Return GetProperty(_BankAccountNumberProperty)
      End Get

    End Property

    ''' <summary>
    ''' Blocks writes to Amount only when PaymentType is Cheque, so a cheque line keeps the amount
    ''' copied from its source. Every other property, and Amount on non-cheque lines, falls back to
    ''' the base authorization.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(_AmountProperty.Name) AndAlso PaymentType = PayProcessDefaultAccountType.Cheque Then
        Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Factory Methods "

    Private Sub New()
      '' force use of factory methods
    End Sub

    ''' <summary>
    ''' CreateChild calls Child_Create with the same three arguments and marks the result as a
    ''' child, so it is saved through its parent rather than on its own.
    ''' </summary>
    Friend Shared Function NewObject(source As POSClearingWizardTransactionInfo, reference As String, groupReference As String) As POSClearingWizardInfo

      Return DataPortal.CreateChild(Of POSClearingWizardInfo)(source, reference, groupReference)

    End Function


    ''' <summary>
    ''' Uses LoadProperty for every field, so values land without the authorization check that would
    ''' otherwise block Amount on cheques. source must not be Nothing, because its members are read
    ''' directly.
    ''' </summary>
    Private Sub Child_Create(source As POSClearingWizardTransactionInfo, reference As String, groupReference As String)
      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_AmountProperty, source.Amount)
      LoadProperty(_TypeDescriptionProperty, source.TypeDescription)
      LoadProperty(_GeneralLedgerAccountProperty, source.GeneralLedgerAccount)
      LoadProperty(_PayeeProperty, source.Payee)
      LoadProperty(_PaymentTypeProperty, source.PaymentType)
      LoadProperty(_ReferenceProperty, reference)
      LoadProperty(_GroupReferenceProperty, groupReference)
      LoadProperty(_ChequeNumberProperty, source.ChequeNumber)
      LoadProperty(_BankAccountNumberProperty, source.BankAccountNumber)
      LoadProperty(_BankBranchNumberProperty, source.BankBranchNumber)

    End Sub

#End Region

  End Class
End Namespace
