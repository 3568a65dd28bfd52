' Builds the fixed, read-only list of seven supplier filters that the mass update wizard shows.
' Each entry pairs a caption, the type name of the editor control, and the name of the wizard
' string property that stores the selection. The three enumeration entries also pass an instance
' of their enum type. GetList fetches the list as a child through the CSLA data portal, which runs
' Child_Fetch. SupplierMassUpdateWizard loads the list in DataPortal_Create.
Imports Calvefen.Vision.Platform.Creditors.Suppliers
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Creditors.MassUpdate

  <Serializable()>
  Public Class SupplierFilterDetailList
    Inherits Csla.ReadOnlyListBase(Of SupplierFilterDetailList, FilterDetail)

#Region " Business Methods "

    Public Shared Function GetList() As SupplierFilterDetailList
      Return Csla.DataPortal.FetchChild(Of SupplierFilterDetailList)()
    End Function

    Private Sub Child_Fetch()

      ' The list is read-only to callers, so it is unlocked for the adds and locked again at the
      ' end. List-change events are turned off during the fill so bound controls are not notified
      ' once per add.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False

      Me.Add(FilterDetail.GetObject("Groups", "Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit", "GroupIdFilter"))
      Me.Add(FilterDetail.GetObject("Sort Codes", "Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", "SortCodeFilter"))
      ' All three enumeration filters share one generic editor type, and the enum instance in the
      ' fourth argument is the only thing that tells them apart.
      Me.Add(FilterDetail.GetObject("Accounting Methods", "Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", "AccountingMethodsFilter", New AccountingMethod()))
      Me.Add(FilterDetail.GetObject("Trading Terms", "Calvefen.Vision.WinUI.Reporting.Controls.SupplierTradingTermCheckedComboBoxEdit", "TradingTermsFilter"))
      Me.Add(FilterDetail.GetObject("Withholding Tax Method", "Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", "WithholdingTaxMethodsFilter", New WithholdingAmountWithheldMethod()))
      Me.Add(FilterDetail.GetObject("Analysis Codes", "Calvefen.Vision.WinUI.Reporting.Controls.SupplierAnalysisCodeCheckedComboBoxEdit", "AnalysisCodesFilter"))
      Me.Add(FilterDetail.GetObject("Tax Status", "Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", "TaxStatusFilter", New SupplierTaxStatus()))

      Me.RaiseListChangedEvents = True
      Me.IsReadOnly = True

    End Sub

#End Region

  End Class

End Namespace
