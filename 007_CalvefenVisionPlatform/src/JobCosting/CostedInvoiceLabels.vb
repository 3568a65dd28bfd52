Namespace JobCosting

    ''' <summary>
    ''' Friendly names of the costed invoice line properties.
    ''' </summary>
    Public NotInheritable Class CostedInvoiceLabels

        Public Const CostedInvoiceLineAccountDescriptionProperty As String = "Account Description"
        Public Const CostedInvoiceLineAccountProperty As String = "Account"
        Public Const CostedInvoiceLineAnalysisCode As String = "Analysis Code"
        Public Const CostedInvoiceLineCostCategoryDescriptionProperty As String = "Cost Category Description"
        Public Const CostedInvoiceLineCostCategoryProperty As String = "Cost Category"
        Public Const CostedInvoiceLineCostCentreDescriptionProperty As String = "Cost Centre Description"
        Public Const CostedInvoiceLineCostCentreProperty As String = "Cost Centre"
        Public Const CostedInvoiceLineCostInvoicedProperty As String = "Cost Invoiced"
        Public Const CostedInvoiceLineDescription As String = "Description"
        Public Const CostedInvoiceLineIgnoreProperty As String = "Ignore"
        Public Const CostedInvoiceLineLabourRateDescriptionProperty As String = "Labour Rate Description"
        Public Const CostedInvoiceLineLabourRateProperty As String = "Labour Rate"
        Public Const CostedInvoiceLineSalesRepresentative As String = "Sales Representative"
        Public Const CostedInvoiceLineStageDescriptionProperty As String = "Stage Description"
        Public Const CostedInvoiceLineStageProperty As String = "Stage"
        Public Const CostedInvoiceLineTaxCode As String = "Tax Code"
        Public Const CostedInvoiceLineUnitOfMeasureProperty As String = "Unit Of Measure"
        Public Const markupPercentage As String = "Markup Percentage"

        Private Sub New()
        End Sub

    End Class

End Namespace
