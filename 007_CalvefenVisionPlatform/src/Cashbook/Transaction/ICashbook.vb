' Cashbook header: a settable bank account id and description, a read-only id and bank details,
' and the bindable list of its lines.
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Cashbook.Transaction

Namespace Cashbook.Transaction
  Public Interface ICashbook


    ReadOnly Property Id() As Integer

    Property BankAccount() As Integer
    Property Description() As String
    ReadOnly Property Lines() As ICashbookLineList

    ReadOnly Property BankAccountDetails() As BankAccountDetailInfo

  End Interface
End Namespace
