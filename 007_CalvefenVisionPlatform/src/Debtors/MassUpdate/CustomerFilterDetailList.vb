Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.MassUpdate



Namespace Debtors.MassUpdate
    ''' <summary>
    ''' Summary of filter details for the scanning screen
    ''' </summary>
    <Serializable()>
    Public Class CustomerFilterDetailList
        Inherits ReadOnlyListBase(Of CustomerFilterDetailList, FilterDetail)


#Region " Constructor "

        Public Sub New()
            '   required for serializable
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Builds the list as a child object with no criteria. No query is run, because Child_Fetch
        ''' only adds fixed entries.
        ''' </summary>
        Public Shared Function GetList() As CustomerFilterDetailList
            Return DataPortal.FetchChild(Of CustomerFilterDetailList)()
        End Function


#End Region


#Region " Child Data Access "

        ''' <summary>
        ''' Adds ten filter descriptions in a fixed order, and callers receive them in that order.
        ''' The list is unlocked and events are paused while adding, then both are restored at the
        ''' end.
        ''' </summary>
        Private Sub Child_Fetch()
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Each entry takes three things: a display caption, the full type name of its checked
            ' combo box control as a string, and the name of the filter property it feeds. To
            ' change a control or property, edit these strings; nothing checks them here.
            Add(FilterDetail.GetObject("Customer Groups", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", _
                                       "CustomerGroupsFilter"))
            Add(FilterDetail.GetObject("Industries", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", _
                                       "IndustriesFilter"))
            Add(FilterDetail.GetObject("Territories", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", _
                                       "TerritoriesFilter"))
            Add(FilterDetail.GetObject("Sort Codes", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", _
                                       "SortCodesFilter"))
            Add(FilterDetail.GetObject("Price Scales", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.PriceScaleCheckedComboBoxEdit", _
                                       "PriceScalesFilter"))
            ' Enumeration-based filters share one generic control type. They pass a new instance
            ' of the enumeration as a fourth argument, so the entry carries which enumeration the
            ' control should list. Tax Status below follows the same pattern.
            Add(FilterDetail.GetObject("Accounting Methods", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", _
                                       "AccountingMethodsFilter", _
                                       New Core.Enumerations.AccountingMethod()))
            Add(FilterDetail.GetObject("Trading Terms", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.CustomerTradingTermCheckedComboBoxEdit", _
                                       "TradingTermsFilter"))
            Add(FilterDetail.GetObject("Tax Status", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", _
                                       "TaxStatusFilter", _
                                       New Core.Enumerations.CustomerTaxStatus()))
            Add(FilterDetail.GetObject("Analysis Codes", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.CustomerAnalysisCodeCheckedComboBoxEdit", _
                                       "AnalysisCodesFilter"))
            Add(FilterDetail.GetObject("Sales Representatives", _
                                       "Calvefen.Vision.WinUI.Reporting.Controls.SalesRepresentativeCheckedComboBoxEdit", _
                                       "SalesRepresentativesFilter"))

            ' Change events are turned back on before the list is locked, the reverse of the order
            ' used at the start.
            RaiseListChangedEvents = True
            IsReadOnly = True
        End Sub

#End Region


    End Class
End Namespace
