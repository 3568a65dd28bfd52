' Declares one job costing line on top of ITransactionLine: account choice by JobLineType,
' quantity, cost, charge, markup and unit values, cost centre and stage, unit of measure, labour
' and tax, currency settings, references and source links. Base-prefixed figures sit beside their
' unprefixed counterparts, and the line exposes both its own currency details and the base
' currency details.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace JobCosting.Transaction

    Public Interface IJobTransactionLine
        Inherits ITransactionLine

        ReadOnly Property Id() As Integer

        ''' <summary>
        ''' Same JobLineType that IJobTransactionLineList.AddNew takes when a line is created.
        ''' </summary>
        Property AccountType() As Enumerations.JobLineType
        ReadOnly Property LineNo() As Integer

        Property Account As Integer
        Property Account2 As Integer
        Property Assembly As Integer
        Property Description As String

        Property Quantity As Decimal
        Property Cost As Decimal
        Property Charge As Decimal
        ''' <summary>
        ''' Cost, Charge, Markup and their unit forms are all settable, so the interface alone does
        ''' not fix which of them is derived from the others.
        ''' </summary>
        Property Markup As Decimal

        Property UnitCost As Decimal
        Property UnitCharge As Decimal

        Property CostCentre As Integer
        Property Stage As Integer
        Property Location As Integer


        Property UnitOfMeasure As Integer
        ReadOnly Property BaseQuantity As Decimal
        ReadOnly Property UnitOfMeasureFactor As Decimal

        ReadOnly Property LocationIsValid() As Boolean

        ReadOnly Property BaseQuantityManufacture() As Decimal

        Property LabourRate() As Integer
        Property LabourType() As Integer
        Property TaxCode() As Integer
        ReadOnly Property Tax As Decimal

        ReadOnly Property Currency As Integer
        ReadOnly Property CurrencyDetails As Platform.Common.CurrencyDetailInfo
        ReadOnly Property BaseCurrencyDetails As Platform.Common.CurrencyDetailInfo

        ''' <summary>
        ''' ExchangeRate and SystemExchangeRate are separate settable values, with
        ''' ExchangeRateIsFixed beside them; UseForeignExchange is read-only.
        ''' </summary>
        Property ExchangeRateIsFixed() As Boolean
        Property ExchangeRate As Decimal
        Property SystemExchangeRate As Decimal
        Property TransactionNumber As String
        Property GroupReference As String

        Property Reference As String

        ''' <summary>
        ''' Read-only set of allowed categories beside the settable CostCategory integer, so a
        ''' caller can check a choice against it.
        ''' </summary>
        ReadOnly Property AllowedBaseCostCategories() As IEnumerable(Of Enumerations.BaseCostCategory)
        Property CostCategory As Integer


        ReadOnly Property Project() As Integer

        Property SourceDocumentId() As Integer
        Property SourceDocumentType() As String
        Property SourceDocumentNumber() As String
        Property SourceLineId As Integer

        ReadOnly Property BaseTax() As Decimal
        ReadOnly Property BaseUnitCost() As Decimal
        ReadOnly Property BaseCost() As Decimal
        Function GetClonedForeignExchangeObject() As ForeignExchange
        ReadOnly Property UseForeignExchange() As Boolean

        Sub PopulateLineData(ByVal source As IJobTransaction, ByVal parentType As Type, ByVal line As IJobTransactionLine)

        Sub ValidateNewLine()

        Sub TemplatePopulateLineData(ByVal line As JobEstimateTemplateLine, ByVal template As JobEstimateTemplate)
    End Interface

End Namespace
