Imports System.ComponentModel
Imports Calvefen.Vision.Platform.GeneralLedger

Public Class LedgerTests

    <Fact>
    Public Sub EndOfMonthCarriesMonthEndsOrTheDayCappedToLaterPeriods()
        Dim periods = Csla.DataPortal.CreateChild(Of PeriodList)()
        periods.CreateNewYear(3)
        periods(0).EndDate = #4/30/2021#
        periods(1).EndDate = #7/10/2021#
        periods(2).EndDate = #2/10/2021#
        periods.ApplyEndOfMonth(0, ListSortDirection.Ascending)
        Assert.Equal(#7/31/2021#, periods(1).EndDate)
        Assert.Equal(#2/28/2021#, periods(2).EndDate)

        periods(0).EndDate = #3/30/2021#
        periods.ApplyEndOfMonth(0, ListSortDirection.Ascending)
        Assert.Equal(#7/30/2021#, periods(1).EndDate)
        Assert.Equal(#2/28/2021#, periods(2).EndDate)
    End Sub

    <Fact>
    Public Sub PeriodEndingAfterALaterPeriodIsRefused()
        Dim periods = Csla.DataPortal.CreateChild(Of PeriodList)()
        periods.CreateNewYear(2)
        ' New periods take falling ids, and a lower id must end earlier.
        periods(1).EndDate = #1/31/2021#
        periods(0).EndDate = #2/28/2021#
        Assert.True(periods(0).IsValid)
        periods(1).EndDate = #3/31/2021#
        Assert.False(periods(1).IsValid)
        Assert.Equal("This date invalidates future periods.", periods(1).BrokenRulesCollection(0).Description)
    End Sub

End Class
