' Builds a fixed, in-memory list of seven filter descriptors for the job mass-update wizard, with
' no database access. Each entry pairs a caption, a fully qualified UI control type name and a
' property name. The property names match JobMassUpdateWizard's filter properties. The wizard's
' DataPortal_Create loads this list into its FilterList.
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace JobCosting.MassUpdate

#Region "Lock Collection"


    <Serializable()>
    Public Class JobFilterDetailList
        Inherits ReadOnlyListBase(Of JobFilterDetailList, Platform.Core.MassUpdate.FilterDetail)

        Public Shared Function GetList() As JobFilterDetailList

            ' FetchChild creates the list locally through Child_Fetch, which needs no criteria.
            Return DataPortal.FetchChild(Of JobFilterDetailList)()

        End Function

        Private Sub Child_Fetch()

            ' The list is unlocked so Add is accepted, and change events are muted while the seven
            ' entries go in.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' The third argument, for example "JobGroupsFilter", matches a string property on
            ' JobMassUpdateWizard.
            Me.Add(Platform.Core.MassUpdate.FilterDetail.GetObject("Groups", "Calvefen.Vision.WinUI.Reporting.Controls.JobGroupCheckedComboBoxEdit", "JobGroupsFilter"))
            Me.Add(Platform.Core.MassUpdate.FilterDetail.GetObject("Sort Codes", "Calvefen.Vision.WinUI.Reporting.Controls.JobSortCodeCheckedComboBoxEdit", "SortCodesFilter"))
            Me.Add(Platform.Core.MassUpdate.FilterDetail.GetObject("Priorities", "Calvefen.Vision.WinUI.Reporting.Controls.JobPriorityCheckedComboBoxEdit", "PrioritiesFilter"))
            Me.Add(Platform.Core.MassUpdate.FilterDetail.GetObject("Statuses", "Calvefen.Vision.WinUI.Reporting.Controls.JobStatusCheckedComboBoxEdit", "StatusesFilter"))
            Me.Add(Platform.Core.MassUpdate.FilterDetail.GetObject("Tax Codes", "Calvefen.Vision.WinUI.Reporting.Controls.TaxCodeCheckedComboBoxEdit", "TaxCodesFilter"))
            Me.Add(Platform.Core.MassUpdate.FilterDetail.GetObject("Project", "Calvefen.Vision.WinUI.Reporting.Controls.ProjectCheckedComboBoxEdit", "ProjectFilter"))
            Me.Add(Platform.Core.MassUpdate.FilterDetail.GetObject("Customer", "Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", "CustomerFilter"))
            ' Events are restored and the list relocked, so callers cannot add or remove
            ' descriptors.
            Me.RaiseListChangedEvents = True
            Me.IsReadOnly = True

        End Sub

    End Class
#End Region

End Namespace
