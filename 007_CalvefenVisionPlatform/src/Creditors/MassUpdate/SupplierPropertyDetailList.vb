' Builds the fixed, read-only catalogue of the 21 supplier fields that the mass update wizard can
' change. Each entry gives the column name, a caption, and the type name of the editor control.
' Some entries add a fourth argument: a filter type, or a default enum member. GetList fetches the
' list as a child through the CSLA data portal, which runs Child_Fetch. The column names must
' match the strings that SupplierMassUpdateWizard tests in its rules, in OnPropertyChanged and in
' BuildSourceList.
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Creditors.Groups

Namespace Creditors.MassUpdate

  <Serializable()>
  Public Class SupplierPropertyDetailList
    Inherits Csla.ReadOnlyListBase(Of SupplierPropertyDetailList, PropertyDetail)

#Region " Business Methods "

    Public Shared Function GetList() As SupplierPropertyDetailList
      Return Csla.DataPortal.FetchChild(Of SupplierPropertyDetailList)()
    End Function

    Private Sub Child_Fetch()

      ' The list is unlocked for the adds and locked again at the end, with change events off so
      ' bound controls are not notified once per add.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False

      ' Order matters: the wizard takes item 0 as its starting field. For GroupId, BuildSourceList
      ' converts the chosen group id to that group's currency id.
      Me.Add(PropertyDetail.GetObject("GroupId", "Group", "Calvefen.Vision.WinUI.Controls.SupplierGroupLookUpEdit"))
      ' Required exempts sort code, analysis code and purchase location. A "0" selection for any
      ' of them is stored as Nothing.
      Me.Add(PropertyDetail.GetObject("SortCodeId", "Sort Code", "Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit", SortCodeFilterType.Supplier))
      Me.Add(PropertyDetail.GetObject("AccountingMethodId", "Accounting Method", "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", AccountingMethod.OpenItem))
      Me.Add(PropertyDetail.GetObject("TradingTermId", "Trading Terms", "Calvefen.Vision.WinUI.Controls.TradingTermLookupEdit"))
      ' Of the calculator fields, only CreditLimit, PromptPaymentDiscount and WithholdingRate
      ' start at 0 and have range checks. The rest start empty and fail Required on 0.
      Me.Add(PropertyDetail.GetObject("CreditLimit", "Credit Limit", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
      Me.Add(PropertyDetail.GetObject("PromptPaymentDiscount", "Prompt Payment Discount", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
      ' The only free-text field. The wizard allows it to be empty and limits it to 50 characters.
      Me.Add(PropertyDetail.GetObject("PromptPaymentText", "Prompt Payment Text", "DevExpress.XtraEditors.TextEdit"))
      Me.Add(PropertyDetail.GetObject("ReferenceNumberRequired", "Reference Number Required", "DevExpress.XtraEditors.CheckEdit"))
      Me.Add(PropertyDetail.GetObject("WithholdingMethodId", "Withholding Method", "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", WithholdingAmountWithheldMethod.None))
      Me.Add(PropertyDetail.GetObject("WithholdingRate", "Withholding Tax Rate", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
      Me.Add(PropertyDetail.GetObject("WithholdingMinimumThreshold", "Withholding Minimum Threshold", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
      Me.Add(PropertyDetail.GetObject("WithholdingMaximumThreshold", "Withholding Maximum Threshold", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
      Me.Add(PropertyDetail.GetObject("VoluntaryUsed", "Voluntary Withholding Used", "DevExpress.XtraEditors.CheckEdit"))
      Me.Add(PropertyDetail.GetObject("VoluntaryRate", "Voluntary Withholding Rate", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
      Me.Add(PropertyDetail.GetObject("VoluntaryMinimumThreshold", "Voluntary Withholding Minimum Threshold", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
      Me.Add(PropertyDetail.GetObject("VoluntaryMaximumThreshold", "Voluntary Withholding Maximum Threshold", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
      ' For IsActive, BuildSourceList passes the Boolean value as criteria. A False value gives
      ' "False", which passes Required.
      Me.Add(PropertyDetail.GetObject("IsActive", "Active", "DevExpress.XtraEditors.CheckEdit"))
      Me.Add(PropertyDetail.GetObject("AnalysisCodeId", "Analysis Code", "Calvefen.Vision.WinUI.Controls.AnalysisCodeLookUpEdit", AnalysisCodeFilterType.SuppliersActive))
      Me.Add(PropertyDetail.GetObject("PurchaseLocationId", "Default Purchase Location", "Calvefen.Vision.WinUI.Controls.LocationLookUpEdit"))
      Me.Add(PropertyDetail.GetObject("TaxStatusId", "Tax Status", "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", SupplierTaxStatus.Taxable))
      Me.Add(PropertyDetail.GetObject("BlockInvoicePayments", "Block Invoice Payments", "DevExpress.XtraEditors.CheckEdit"))

      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
