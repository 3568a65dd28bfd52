' Settable bank name, branch name and number, and account name and number.
Namespace Core
  Public Interface IBankAccount

    Property BankName() As String
    Property BranchName() As String
    Property BankBranchNumber() As String
    Property AccountName() As String
    Property AccountNumber() As String

  End Interface
End Namespace
