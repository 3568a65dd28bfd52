' Report currency settings: a currency id with its read-only details, valuation method and
' exchange rate.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core
  Public Interface ICurrencyReport
    Property Currency As Integer
    ReadOnly Property CurrencyDetails As CurrencyDetailInfo
    Property ValuationMethod As CurrencyValuationMethod
    Property ExchangeRate As Decimal
  End Interface
End Namespace
