' Builds a fixed, read-only catalogue of the customer fields that a mass update can change. Each
' entry pairs a field name with a display label, the type name of the editor control used to enter
' the new value and, for some entries, one extra argument. GetList runs Child_Fetch through the
' CSLA child data portal. Nothing is read from a database, so every call yields the same
' twenty-six entries in the order they are added.
Imports System.Drawing.Design
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.MassUpdate

Namespace Debtors.MassUpdate

    <Serializable()>
    Public Class CustomerPropertyDetailList

        Inherits ReadOnlyListBase(Of CustomerPropertyDetailList, Core.MassUpdate.PropertyDetail)

#Region " Cache "

#Region " Constructors "

        ''' <summary>
        ''' FetchChild runs Child_Fetch in-process and marks the result as a child object, so the
        ''' list is meant to sit inside a parent graph rather than act as a root.
        ''' </summary>
        Public Shared Function GetList() As CustomerPropertyDetailList
            Return DataPortal.FetchChild(Of CustomerPropertyDetailList)()

        End Function

#End Region

#End Region

#Region " Dal "

        Private Sub Child_Fetch()

            ' ReadOnlyListBase refuses Add while IsReadOnly is true, so the lock is lifted only
            ' for this load. List-changed events are also switched off so bound controls are not
            ' notified once per entry.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' "GroupId" is the exact string that CheckTransactionsAndCurrency in
            ' CustomerSourceDetail compares against, so the two must stay in step if this name
            ' changes.
            Me.Add(PropertyDetail.GetObject("GroupId", "Group", "Calvefen.Vision.WinUI.Controls.CustomerGroupLookUpEdit"))
            Me.Add(PropertyDetail.GetObject("IndustryId", "Industry", "Calvefen.Vision.WinUI.Controls.IndustryLookUpEdit"))
            Me.Add(PropertyDetail.GetObject("TerritoryId", "Territory", "Calvefen.Vision.WinUI.Controls.TerritoryLookUpEdit"))
            ' The optional fourth argument is a sort-code filter type here and an analysis-code
            ' filter type further down.
            Me.Add(PropertyDetail.GetObject("SortCodeId", "Sort Code", "Calvefen.Vision.WinUI.Controls.SortCodeLookupEdit", Enumerations.SortCodeFilterType.Customer))
            Me.Add(PropertyDetail.GetObject("PriceScaleId", "Price Scale", "Calvefen.Vision.WinUI.Controls.PriceScaleLookUpEdit"))
            ' On the three EnumerationLookUpEdit entries, the extra argument is a member of the
            ' enumeration the field holds. These are the same enumeration types named in the
            ' MassUpdateParameter attributes on CustomerSourceDetail.
            Me.Add(PropertyDetail.GetObject("AccountingMethodId", "Accounting Method", "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", Enumerations.AccountingMethod.OpenItem))
            Me.Add(PropertyDetail.GetObject("TradingTermId", "Trading Term", "Calvefen.Vision.WinUI.Controls.TradingTermLookupEdit"))
            Me.Add(PropertyDetail.GetObject("TaxStatusId", "Tax Status", "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", Enumerations.CustomerTaxStatus.Taxable))
            Me.Add(PropertyDetail.GetObject("InterestRate", "Interest Rate", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(PropertyDetail.GetObject("CreditLimit", "Credit Limit", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(PropertyDetail.GetObject("PromptPaymentDiscount", "Prompt Payment Discount", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(PropertyDetail.GetObject("PromptPaymentText", "Prompt Payment Text", "DevExpress.XtraEditors.TextEdit"))
            Me.Add(PropertyDetail.GetObject("IsProspective", "Prospective", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("IsActive", "Active", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("ReferenceNumberRequired", "Reference Number Required", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("AnalysisCodeId", "Analysis Code", "Calvefen.Vision.WinUI.Controls.AnalysisCodeLookUpEdit", Enumerations.AnalysisCodeFilterType.CustomersActive))
            Me.Add(PropertyDetail.GetObject("SalesRepresentativeId", "Sales Representative", "Calvefen.Vision.WinUI.Controls.SalesRepresentativeLookUpEdit"))
            Me.Add(PropertyDetail.GetObject("SalesLocationId", "Default Sales Location", "Calvefen.Vision.WinUI.Controls.LocationLookUpEdit"))
            Me.Add(PropertyDetail.GetObject("WithholdingMethodId", "Withholding Method", "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", Enumerations.WithholdingAmountWithheldMethod.None))
            Me.Add(PropertyDetail.GetObject("WithholdingRate", "Withholding Tax Rate", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(PropertyDetail.GetObject("WithholdingMinimumThreshold", "Withholding Minimum Threshold", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(PropertyDetail.GetObject("WithholdingMaximumThreshold", "Withholding Maximum Threshold", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(PropertyDetail.GetObject("VoluntaryUsed", "Voluntary Withholding Used", "DevExpress.XtraEditors.CheckEdit"))
            Me.Add(PropertyDetail.GetObject("VoluntaryRate", "Voluntary Withholding Rate", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(PropertyDetail.GetObject("VoluntaryMinimumThreshold", "Voluntary Withholding Minimum Threshold", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))
            Me.Add(PropertyDetail.GetObject("VoluntaryMaximumThreshold", "Voluntary Withholding Maximum Threshold", "Calvefen.Vision.WinUI.Controls.MathCalcEdit"))

            ' Restored in reverse order, so the list is locked again before GetList hands it back.
            Me.RaiseListChangedEvents = True
            Me.IsReadOnly = True

        End Sub

#End Region

    End Class

End Namespace
