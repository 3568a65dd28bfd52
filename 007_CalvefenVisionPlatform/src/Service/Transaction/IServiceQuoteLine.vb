' Contract for one service quote line, with the cost, charge, tax, currency and unit-of-measure
' members of a service action line but no source-document, time or reading members. No Option
' lines appear, so strictness follows the project setting. It joins the core transaction line,
' rule checking and CSLA editable object contracts.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Service.Transaction

    Public Interface IServiceQuoteLine
        Inherits ITransactionLine, ICheckRules, Csla.Core.IEditableBusinessObject

#Region "  Properties  "

        ''' <summary>
        ''' Amounts and their unit forms are settable; tax and the base-currency figures further
        ''' down are read-only.
        ''' </summary>
        Property Cost() As Decimal
        Property Charge() As Decimal
        Property TaxCode() As Integer
        Property Project() As Integer
        Property Account() As Integer
        Property Location() As Integer
        Property Assembly() As Integer
        Property Quantity() As Decimal
        Property UnitCost() As Decimal
        Property LabourRate() As Integer
        Property LabourType() As Integer
        Property UnitCharge() As Decimal
        Property Description() As String
        Property ExchangeRate() As Decimal
        Property UnitOfMeasure() As Integer
        Property TransactionNumber() As String
        Property ExchangeRateIsFixed() As Boolean

        Property LineType() As Core.Enumerations.ServiceLineType

        ReadOnly Property Id() As Integer
        ReadOnly Property Tax() As Decimal
        ReadOnly Property LineNo() As Integer
        ReadOnly Property BaseTax() As Decimal
        ReadOnly Property Currency() As Integer
        ReadOnly Property BaseCost() As Decimal
        ReadOnly Property BaseUnitCost() As Decimal
        ReadOnly Property BaseQuantity() As Decimal
        ReadOnly Property ParentProcessed() As Boolean
        ReadOnly Property UseForeignExchange() As Boolean
        ReadOnly Property SystemExchangeRate() As Decimal
        ReadOnly Property UnitOfMeasureFactor() As Decimal
        ReadOnly Property ExtendedProperties() As ExtendedPropertyList
        ReadOnly Property AllowEditCost() As Boolean


#End Region

#Region "  Methods  "

        Sub ValidateNewLine()
        ''' <summary>
        ''' Takes the same template line type and project method as the action line's version.
        ''' </summary>
        Sub TemplatePopulateLineData(ByVal line As ServiceActionTemplateLine, ByVal dfProject As TransactionLevelMethod)
#End Region

    End Interface

End Namespace
