' Produces a fixed, read-only set of FilterDetail entries describing the product filters offered
' for mass updates; each entry pairs a caption, a WinUI control type name and a filter name, and
' nothing is read from the database.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.MassUpdate

Namespace Inventory.MassUpdate

    <System.Serializable> _
    Public Class ProductFilterDetailList
        Inherits ReadOnlyListBase(Of ProductFilterDetailList, FilterDetail)

        Public Sub New()
        End Sub

        Public Shared Function GetList() As ProductFilterDetailList
            Return DataPortal.FetchChild(Of ProductFilterDetailList)()
        End Function

        ''' <summary>
        ''' The list is opened for writing only while the entries are added; events and the
        ''' read-only flag are restored afterwards.
        ''' </summary>
        Private Sub Child_Fetch()

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Entries keep the order in which they are added here, since nothing sorts the list.
            Me.Add(FilterDetail.GetObject("Product Groups", "Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", "ProductGroupsFilter"))
            Me.Add(FilterDetail.GetObject("Sort Codes", "Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", "SortCodesFilter"))
            ' The same tax code control type serves both the sales and the purchases filter; only
            ' the caption and the filter name differ.
            Me.Add(FilterDetail.GetObject("Sales Tax Codes", "Calvefen.Vision.WinUI.Reporting.Controls.TaxCodeCheckedComboBoxEdit", "SalesTaxCodesFilter"))
            Me.Add(FilterDetail.GetObject("Purchases Tax Codes", "Calvefen.Vision.WinUI.Reporting.Controls.TaxCodeCheckedComboBoxEdit", "PurchasesTaxCodesFilter"))

            Dim costingMethod As InventoryCostingMethod
            ' costingMethod is never assigned, so its default enumeration value is what gets
            ' passed along with the enumeration control.
            Me.Add(FilterDetail.GetObject("Costing Methods", "Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", "CostingMethodsFilter", costingMethod))

            Me.RaiseListChangedEvents = True
            Me.IsReadOnly = True

        End Sub

    End Class
End Namespace
