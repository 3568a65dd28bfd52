Imports System.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.RENBEVIK

Public Class BusinessObjectTests

    <Fact>
    Public Sub NewSerialNumbersCheckRulesOnCreateAndOnEachChange()
        Dim numbers = NewSerialNumbers.GetObject(TrackingCommon.TrackingType.SerialAndLot)
        Assert.True(numbers.IsNew)
        Assert.Equal("A value is required", numbers.BrokenRulesCollection.GetFirstBrokenRule("FirstNumberInSequence").Description)
        Assert.Equal("A lot number must be assigned", numbers.BrokenRulesCollection.GetFirstBrokenRule("LotNumberId").Description)

        numbers.FirstNumberInSequence = "SN008"
        numbers.NumberInSequence = 3
        Assert.Equal("SN010", numbers.LastNumberInSequence)
        Assert.Equal(3, numbers.SerialNumbers.Count())
        numbers.LotNumberId = 4
        Assert.True(numbers.IsValid)

        numbers.NumberInSequence = 0
        Assert.False(numbers.IsValid)
        Dim errorFound, warningFound, informationFound As Boolean
        numbers.BrokenRuleExists(True, True, True, errorFound, warningFound, informationFound)
        Assert.True(errorFound)
        Assert.Equal("NumberInSequence", Assert.Single(numbers.GetAllBrokenRules()).Property)
    End Sub

    <Fact>
    Public Sub SegmentGroupsLoadCleanFromRowsTrackEditsAndRefuseRemoval()
        Dim table As New DataTable
        table.Columns.Add("SegmentId", GetType(Integer))
        table.Columns.Add("ReportGroupingId", GetType(Integer))
        table.Columns.Add("SegmentCode")
        table.Columns.Add("SegmentDescription")
        table.Rows.Add(7, 1, "4000", "Sales")
        table.Rows.Add(8, 2, "5000", DBNull.Value)

        Dim groups = Csla.DataPortal.FetchChild(Of SegmentReportGroupList)(New ExtendedSafeDataReader(table.CreateDataReader()))
        Assert.Equal({"4000 (Sales)", "5000 ()"}, groups.Select(Function(g) g.Account))
        Assert.False(groups.IsDirty)

        groups(1).ReportGrouping = 3
        Assert.True(groups.IsDirty)
        Assert.False(groups(0).IsDirty)
        Assert.Throws(Of InvalidOperationException)(Sub() groups.RemoveAt(0))
        Assert.Equal(2, groups.Count)
    End Sub

End Class
