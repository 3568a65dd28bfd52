Imports System.Xml.Linq
Imports Calvefen.Vision.Platform.Admin.Breakpoints
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.RENBEVIK

Public Class CommonTests

    <Fact>
    Public Sub AppointmentBreakpointRunsEveryHandlerAndKeepsTheCancel()
        Dim breakpoints = CommonLedgerBreakpoints.GetBreakpoint()
        Assert.Same(breakpoints, CommonLedgerBreakpoints.GetBreakpoint())
        Dim seen As New List(Of Object)
        Dim cancel As CommonLedgerBreakpoints.BeforeAppointmentAddedEventHandler = Sub(a, e) e.Cancel = True
        Dim record As CommonLedgerBreakpoints.BeforeAppointmentAddedEventHandler = Sub(a, e) seen.Add(a)
        AddHandler breakpoints.BeforeAppointmentAdded, cancel
        AddHandler breakpoints.BeforeAppointmentAdded, record
        Try
            Dim args As New BreakpointAppointmentCancelEventArgs(Nothing, SchedulerAppointmentType.Job, Nothing, Nothing)
            breakpoints.OnBeforeAppointmentAdded("appointment", args)
            Assert.True(args.Cancel)
            Assert.Equal("appointment", Assert.Single(seen))
        Finally
            RemoveHandler breakpoints.BeforeAppointmentAdded, cancel
            RemoveHandler breakpoints.BeforeAppointmentAdded, record
        End Try
    End Sub

    <Fact>
    Public Sub RenbevikImportFileNeedsTheCalvefenTypeAndGivesTheFirstHeadersStore()
        Dim doc = XDocument.Parse("<HOFILE TYPE=""calvefen""><HEADER STORE="" 0042 ""/><HEADER STORE=""9""/></HOFILE>")
        Assert.True(RENBEVIKHelper.IsValidCalvefenFile(doc))
        Assert.Equal("0042", RENBEVIKHelper.SiteNo(doc))
        Assert.False(RENBEVIKHelper.IsValidCalvefenFile(XDocument.Parse("<HOFILE TYPE=""OTHER""><HEADER/></HOFILE>")))
        Assert.False(RENBEVIKHelper.IsValidCalvefenFile(XDocument.Parse("<FILE TYPE=""CALVEFEN""/>")))
        Assert.Null(RENBEVIKHelper.SiteNo(XDocument.Parse("<HOFILE><HEADER/></HOFILE>")))
    End Sub

End Class
