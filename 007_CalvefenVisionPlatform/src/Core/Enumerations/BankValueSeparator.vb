Imports Csla.Core

Namespace Core.Enumerations
  ''' <summary>
  ''' Used to specify how data fields are separated from one another.
  ''' </summary>
  Public Enum BankValueSeparator

    ''' <summary>
    ''' Separate by comma, use quotes qualifier.
    ''' </summary>
    CommaAndQuotes = 1

    ''' <summary>
    ''' Separate by comma, use double quotes qualifier.
    ''' </summary>
    CommaAndDoubleQuotes = 2

    ''' <summary>
    ''' Separate by comma only.
    ''' </summary>
    CommaOnly = 3

    ''' <summary>
    ''' Separate by tabs, use quotes qualifier.
    ''' </summary>
    TabAndQuotes = 4

    ''' <summary>
    ''' Separate by tabs, use double quotes qualifier.
    ''' </summary>
    TabAndDoubleQuotes = 5

    ''' <summary>
    ''' Separate by tab only.
    ''' </summary>
    TabOnly = 6

    ''' <summary>
    ''' Fixed length fields.
    ''' </summary>
    FixedLengthFields = 7
  End Enum
End Namespace
