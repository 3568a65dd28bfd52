Imports System.Reflection.Emit
Imports Csla.Core

Namespace Core.Enumerations

  ''' <summary>
  ''' Used to specify which bank accounts are required.
  ''' </summary>
  <Flags()> _
  Public Enum BankAccountType
    ''' <summary>
    ''' Credit cards only.
    ''' </summary>
    CreditCards = 1

    ''' <summary>
    ''' Bank accounts with own currency only.
    ''' </summary>
    OwnCurrencyBanks = 2

    ''' <summary>
    ''' Overdrawn bank accounts with own currency only.
    ''' </summary>
    OverdrawnOwnCurrencyBanks = 4

    ''' <summary>
    ''' Bank accounts with foreign currency only.
    ''' </summary>
    ForeignCurrencyBanks = 8

    ''' <summary>
    ''' Bank accounts with own currency only.
    ''' </summary>
    Local = CreditCards Or OwnCurrencyBanks Or OverdrawnOwnCurrencyBanks

    ''' <summary>
    ''' All bank accounts.
    ''' </summary>
    All = Local Or ForeignCurrencyBanks

  End Enum
End Namespace
