Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace JobCosting.MassUpdate

    <Serializable()>
    Public Class JobPropertyDetailList

        Inherits ReadOnlyListBase(Of JobPropertyDetailList, Platform.Core.MassUpdate.PropertyDetail)

        Public Shared Function GetList() As JobPropertyDetailList
            Return DataPortal.FetchChild(Of JobPropertyDetailList)()
        End Function



#Region "   Data Access "

        ''' <summary>
        ''' Builds a fixed list of thirteen entries with no criteria and no data reads, so every
        ''' call yields the same fields in the same order, which is the order they are added below.
        ''' </summary>
        Private Sub Child_Fetch()
            ' ReadOnlyListBase refuses Add while IsReadOnly is True, so it is lifted for loading
            ' and set back once every field is added.
            Me.IsReadOnly = False
            ' Suppressing list change notifications stops any bound control from refreshing once
            ' per Add; the flag is turned back on only after the last entry.
            Me.RaiseListChangedEvents = False
            ' Field names follow the job column names read in JobSourceDetail.Child_Fetch, such as
            ' "LabourMarkUp", rather than that class's property names.
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("JobGroupId", "Group", "Calvefen.Vision.WinUI.Controls.JobGroupLookUpEdit"))
            ' The extra argument limits the lookup to entries of the Job kind.
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("SortCodeId", "Sort Code", "Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit", Platform.Core.Enumerations.SortCodeFilterType.Job))
            ' Priority and Status are narrowed to Job entries in the same way as the sort code,
            ' with their filter types resolved through the Enumerations import.
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("PriorityId", "Priority", "Calvefen.Vision.WinUI.Controls.PriorityLookUpEdit", PriorityFilterType.Job))
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("StatusId", "Status", "Calvefen.Vision.WinUI.Controls.StatusLookUpEdit", StatusFilterType.Job))
            ' Group, tax code, project and customer pass no filter argument, so their lookups are
            ' not narrowed by kind.
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("TaxCodeId", "Tax Code", "Calvefen.Vision.WinUI.Controls.TaxCodeLookupEdit"))

            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("ProjectId", "Project", "Calvefen.Vision.WinUI.Controls.ProjectLookupEdit"))
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("CustomerId", "Customer", "Calvefen.Vision.WinUI.Controls.CustomerLookupEdit"))

            ' All five markup fields share one calculator editor type and differ only by field
            ' name and label.
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("LabourMarkUp", "Labour Markup", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("MaterialMarkUp", "Material Markup", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("PurchaseMarkUp", "Purchases Markup", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("SubContractMarkUp", "Sub Contract Markup", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("EquipmentMarkUp", "Equipment Markup", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))

            ' The active flag uses the DevExpress check box control directly, unlike the platform
            ' lookup controls above.
            Me.Add(Platform.Core.MassUpdate.PropertyDetail.GetObject("IsActive", "Active", "DevExpress.XtraEditors.CheckEdit"))
            Me.RaiseListChangedEvents = True
            ' This is restored last, so callers only ever receive a list that rejects further
            ' changes.
            Me.IsReadOnly = True

        End Sub

#End Region

    End Class

End Namespace
