' One financial period id paired with the period-or-date choice.
Option Explicit On
Option Strict On


Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Validation

    Public Interface IFinancialPeriod

        Property Period() As Integer
        Property PeriodChoice() As FinancialPeriodAndDateChoice

    End Interface

End Namespace
