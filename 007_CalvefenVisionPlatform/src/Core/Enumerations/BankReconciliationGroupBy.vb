Imports Csla.Core

Namespace Core.Enumerations
  ''' <summary>
  ''' Specifies how entries are grouped in the status report.
  ''' </summary>
  Public Enum BankReconciliationGroupBy

    ''' <summary>
    ''' No grouping. Grouped on credits and debits.
    ''' </summary>
    Deposits

    ''' <summary>
    ''' Group by status.
    ''' </summary>
    DepositsAndPayments

  End Enum
End Namespace
