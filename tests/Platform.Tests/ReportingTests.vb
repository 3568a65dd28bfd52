Imports Calvefen.Vision.Platform
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Import
Imports Calvefen.Vision.Platform.Reporting

Public Class ReportingTests

    Private Class Code
        Implements ILookupInfo
        Public Property Id As Integer Implements ILookupInfo.Id
        Public Property Code As String Implements ILookupInfo.Code
        Public Property Description As String Implements ILookupInfo.Description
    End Class

    <Fact>
    Public Sub ImportMapsCodesToIdsAndReportsUnknownOnes()
        Dim codes = {New Code With {.Id = 3, .Code = "GBP"}, New Code With {.Id = 7, .Code = "NZD"}}
        Dim errors As New List(Of String)
        Dim report As Action(Of String, String) = Sub(p, m) errors.Add(p & ": " & m)
        Assert.Equal("3", ImportBase.MapValue(codes, "gbp", report, "Currency"))
        Assert.Equal("0", ImportBase.MapValue(codes, "  ", report, "Currency"))
        Assert.Empty(errors)
        Assert.Equal("", ImportBase.MapValue(codes, "AUD", report, "Currency"))
        Assert.Equal("Currency: Imported value of [AUD] does not exist! Value is not changed.", errors.Single())
        Assert.Throws(Of ArgumentException)(Sub() ImportBase.MapValue(codes, "AUD"))
    End Sub

    <Fact>
    Public Sub AccountCodeChecksLengthAndSkipsOptionalSegmentsLeftAsMask()
        Dim segments As New List(Of AccountImportBase.GLSegment) From {
            New AccountImportBase.GLSegment With {.SegmentMask = "999", .PaddedSegmentMask = "999", .IsRequired = False, .SortOrder = 1}}
        Assert.True(AccountImportBase.AccountCodeIsValid("999", "999", segments, ""))
        Assert.False(AccountImportBase.AccountCodeIsValid("999", "99", segments, ""))
    End Sub

    <Fact>
    Public Sub ReportEntriesShowTheDisabledIconWithoutViewRight()
        Assert.Equal(ReportIcon.Creditor, ReportInfo.GetCreditorReportObject("Suppliers", True, "", Nothing, Nothing, Nothing).ImageIndex)
        Assert.Equal(ReportIcon.CreditorDisabled, ReportInfo.GetCreditorReportObject("Suppliers", False, "", Nothing, Nothing, Nothing).ImageIndex)
        Dim jobs = ReportInfo.GetJobCostingReportObject("Jobs", False, "", Nothing, Nothing, Nothing)
        Assert.Equal(ReportIcon.JobCostingDisabled, jobs.ImageIndex)
        Assert.Equal("Jobs", jobs.GroupName)
    End Sub

End Class
