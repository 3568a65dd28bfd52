' Represents one POS transaction that is a candidate for clearing, read from a data reader row.
' GetObject hands the reader to Child_Create, which maps columns to properties, marks the row as
' included and, for cheques, appends the cheque number to the displayed transaction number.
' Callers can change only Include, and IncludedAmount follows it so that totals count only ticked
' rows. When the parent POSClearingWizard saves, insert and update both reach DoInsertUpdate. For
' included rows, that method runs the updateClearingTransaction stored procedure with the row's Id
' and the current user; excluded rows skip the database entirely.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Enumerations
Imports Calvefen.Vision.Platform.Validation

Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports System.Transactions


Namespace Cashbook.Transaction


    <Serializable()> _
    Public Class POSClearingWizardTransactionInfo
        Inherits CalvefenBusinessBase(Of POSClearingWizardTransactionInfo)

#Region " Business Methods "


      ''' <summary>
      ''' Holds the ClearingTransactionId column, and it is the key sent to the stored procedure
      ''' when the row is saved.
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
      Private Shared ReadOnly _PayeeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Payee)

      Public ReadOnly Property Payee() As String
        Get
          Return GetProperty(_PayeeProperty)
        End Get

      End Property
      Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

      Public ReadOnly Property Description() As String
        Get
          Return GetProperty(_DescriptionProperty)
        End Get

      End Property

      ''' <summary>
      ''' Holds the ReceiptNumber column, except on cheque rows, where Child_Create replaces it with
      ''' the receipt number followed by the cheque number in brackets.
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

      Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)

      Public ReadOnly Property Amount() As Decimal
        Get
          Return GetProperty(_AmountProperty)
        End Get

      End Property


      ''' <summary>
      ''' Returns Amount only while Include is True, otherwise 0. A 150.00 row counts 150.00 when
      ''' ticked and 0 when unticked, so summing this over the rows gives the total being cleared.
      ''' </summary>
      Public ReadOnly Property IncludedAmount() As Decimal
        Get
          If Include Then
            Return Amount
          End If
             Return 0
        End Get

      End Property

      ''' <summary>
      ''' Include is the only property callers can write. Every fetched row starts True, and the
      ''' flag decides both IncludedAmount and whether DoInsertUpdate touches the database.
      ''' </summary>
      Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)

      Public Property Include() As Boolean
        Get
          Return GetProperty(_IncludeProperty)
        End Get
        Set(ByVal value As Boolean)
          SetProperty(_IncludeProperty, value)
        End Set
      End Property


      Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)

      Public ReadOnly Property TransactionDate() As DateTime
        Get
          Return GetProperty(_TransactionDateProperty)
        End Get

      End Property
      Private Shared ReadOnly _TypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TypeDescription)

      Public ReadOnly Property TypeDescription() As String
        Get
          Return GetProperty(_TypeDescriptionProperty)
        End Get

      End Property
      Private Shared ReadOnly _PaymentTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PaymentTypeDescription)

      Public ReadOnly Property PaymentTypeDescription() As String
        Get
          Return GetProperty(_PaymentTypeDescriptionProperty)
        End Get

      End Property

      Private Shared ReadOnly _PaymentTypeProperty As PropertyInfo(Of PayProcessDefaultAccountType) = RegisterProperty(Of PayProcessDefaultAccountType)(Function(c) c.PaymentType)

      Public ReadOnly Property PaymentType() As PayProcessDefaultAccountType
        Get
          Return GetProperty(_PaymentTypeProperty)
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
      Private Shared ReadOnly _MachineNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MachineName)

      Public ReadOnly Property MachineName() As String
        Get
          Return GetProperty(_MachineNameProperty)
        End Get

      End Property

#End Region

#Region " Validation Rules "

#End Region
#Region " Authorization Rules "


#End Region
#Region " Factory Methods "

      Private Sub New()
        '' force use of factory methods
      End Sub

      ''' <summary>
      ''' edr must already be positioned on a row. CreateChild passes it to Child_Create and marks
      ''' the result as a child, so it is saved through its parent.
      ''' </summary>
      Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As POSClearingWizardTransactionInfo
        Return DataPortal.CreateChild(Of POSClearingWizardTransactionInfo)(edr)
      End Function

      Private Sub Child_Create(edr As ExtendedSafeDataReader)
        With edr
          LoadProperty(_IdProperty, .GetInteger("ClearingTransactionId"))
          LoadProperty(_PayeeProperty, .GetString("Payee"))
          LoadProperty(_GeneralLedgerAccountProperty, .GetInteger("AccountId"))
          LoadProperty(_TransactionNumberProperty, .GetString("ReceiptNumber"))
          LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
          LoadProperty(_ReferenceProperty, .GetString("Reference"))
          LoadProperty(_AmountProperty, .GetDecimal("Amount"))
          LoadProperty(_TypeDescriptionProperty, .GetString("PayProcessDescription"))
          ' Converts PaymentTypeId to the enum. This value drives the cheque test below and
          ' POSClearingWizardInfo's lock on Amount.
          LoadProperty(_PaymentTypeProperty, .GetEnum(Of PayProcessDefaultAccountType)("PaymentTypeId"))
          LoadProperty(_PaymentTypeDescriptionProperty, .GetString("PaymentType"))
          LoadProperty(_ChequeNumberProperty, .GetString("ChequeNumber"))
          LoadProperty(_BankAccountNumberProperty, .GetString("BankName"))
          LoadProperty(_BankBranchNumberProperty, .GetString("BankBranchNumber"))
          LoadProperty(_MachineNameProperty, .GetString("MachineName"))
          ' Every row starts included, so by default everything is cleared and the user opts rows
          ' out.
          LoadProperty(_IncludeProperty, True)

          ' Must come after PaymentType is loaded, because it reads that property. For example,
          ' receipt R100 with cheque 004512 becomes "R100 (004512)", replacing the plain receipt
          ' number set above.
          If PaymentType = PayProcessDefaultAccountType.Cheque Then
            LoadProperty(_TransactionNumberProperty, String.Format("{0} ({1})", .GetString("ReceiptNumber"), .GetString("ChequeNumber")))
          End If
        End With

        ' Runs the OnFetch validation rules only after every field is loaded. This class adds no
        ' rules of its own, so only rules from the base class apply.
        CheckRules(ValidationRuleState.OnFetch)
      End Sub


      ''' <summary>
      ''' Insert and update share DoInsertUpdate, so new and existing rows are saved the same way
      ''' when the parent POSClearingWizard cascades its save.
      ''' </summary>
      Private Overloads Sub Child_Insert(parent As POSClearingWizard)
        DoInsertUpdate(parent)
      End Sub

      Private Overloads Sub Child_Update(parent As POSClearingWizard)
        DoInsertUpdate(parent)
      End Sub

      ''' <summary>
      ''' Rows that are not included return before any connection is opened, so saving leaves their
      ''' records unchanged.
      ''' </summary>
      Private Sub DoInsertUpdate(parent As POSClearingWizard)
        If Not Include Then
          Exit Sub
        End If

        ' The Using blocks dispose the command and manager even when ExecuteNonQuery throws, and
        ' the exception then propagates to the parent's save.
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
          Using cmd = mgr.Connection.CreateCommand
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "[cb].[updateClearingTransaction]"
            cmd.Parameters.AddWithValue("@ClearingTransactionId", Id)
            ' Records the signed-in user's name as the last modifier of the clearing transaction.
            cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
            cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
            cmd.ExecuteNonQuery()
          End Using
        End Using

      End Sub


#End Region


    End Class
End Namespace
