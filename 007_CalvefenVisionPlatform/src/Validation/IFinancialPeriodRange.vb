' A start and end financial period id, with the same choice setting as the date range.
Option Explicit On
Option Strict On


Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Validation

    Public Interface IFinancialPeriodRange
        Property StartPeriod() As Integer
        Property EndPeriod() As Integer
        Property PeriodChoice() As FinancialPeriodAndDateChoice

    End Interface

End Namespace
