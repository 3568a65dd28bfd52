' Builds the list of filters offered when mass updating accounts: one filter per active account
' segment, then sort code, tax code and account type filters. Each FilterDetail pairs a caption,
' the full type name of a WinUI checked combo box control, and a filter name. Segment captions
' come from the configured segment option descriptions. The list is obtained as a child through
' GetList and is read-only once filled.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Core.MassUpdate

Namespace GeneralLedger.MassUpdate
<Serializable>
Public Class AccountFilterDetailList
    Inherits ReadOnlyListBase(Of AccountFilterDetailList, FilterDetail)

    Public Sub New()

    End Sub
    Public Shared Function GetList() As AccountFilterDetailList
        ' FetchChild runs Child_Fetch below.
        Return DataPortal.FetchChild(Of AccountFilterDetailList)()
    End Function
#Region "Synchronous Create/Update/Delete Methods"

    Private Sub Child_Fetch()
        IsReadOnly = False
        RaiseListChangedEvents = False

        ' The segment options are fetched once and reused for all five level checks.
        Dim segmentOptions As SegmentOptionInfoList = SegmentOptionInfoList.GetList()

        ' Inactive levels are skipped. If only levels 1 and 2 are active, the list ends with five
        ' entries: two segment filters, then the three fixed filters.
        If segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level1).Active Then
            ' Every segment filter uses the same control type, passed as a string. The filters
            ' differ only in caption and filter name (Segment1Filter to Segment5Filter).
            Me.Add(FilterDetail.GetObject(segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level1).Description, "Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", "Segment1Filter"))
        End If


        If segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level2).Active Then
            Me.Add(FilterDetail.GetObject(segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level2).Description, "Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", "Segment2Filter"))
        End If
        If segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level3).Active Then
            Me.Add(FilterDetail.GetObject(segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level3).Description, "Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", "Segment3Filter"))
        End If
        If segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level4).Active Then
            Me.Add(FilterDetail.GetObject(segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level4).Description, "Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", "Segment4Filter"))
        End If
        If segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level5).Active Then
            Me.Add(FilterDetail.GetObject(segmentOptions.GetItem(Segment.SegmentPriorityLevel.Level5).Description, "Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", "Segment5Filter"))
        End If
        ' These three filters are added every time, after any segment filters, with fixed
        ' captions.
        Me.Add(FilterDetail.GetObject("Sort Codes", "Calvefen.Vision.WinUI.Reporting.Controls.AccountSortCodeCheckedComboBoxEdit", "SortCodeFilter"))
        Me.Add(FilterDetail.GetObject("Tax Codes", "Calvefen.Vision.WinUI.Reporting.Controls.TaxCodeCheckedComboBoxEdit", "TaxCodeFilter"))
        Me.Add(FilterDetail.GetObject("Account Types", "Calvefen.Vision.WinUI.Reporting.Controls.AccountTypeCheckedComboBoxEdit", "AccountTypeFilter"))
        ' Restores notifications and the read-only state after filling, the same way the other
        ' lists do.
        RaiseListChangedEvents = True
        IsReadOnly = True
    End Sub

End Class
#End Region

End Namespace
