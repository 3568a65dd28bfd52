' A start and end date paired with a FinancialPeriodAndDateChoice value.
Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Validation

    Public Interface IDateRange

        Property StartDate() As Date
        Property EndDate() As Date
        Property PeriodChoice() As FinancialPeriodAndDateChoice

    End Interface

End Namespace
