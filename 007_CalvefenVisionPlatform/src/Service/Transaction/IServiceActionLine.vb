' Contract for one service action line: goods, labour and meter-reading data with cost, charge,
' tax, currency and unit-of-measure figures, plus links back to a source document line. It joins
' the core transaction line, rule checking and CSLA editable object contracts, so a line can be
' edited and checked like other transaction lines. ValidateNewLine checks a freshly added line,
' and TemplatePopulateLineData fills one from a template line.
Option Strict On

Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Service.Transaction

    Public Interface IServiceActionLine
        Inherits ITransactionLine, ICheckRules, Csla.Core.IEditableBusinessObject

#Region "  Properties  "

        ReadOnly Property Id As Integer

        Property LineType() As Core.Enumerations.ServiceLineType
        ''' <summary>
        ''' SourceId, SourceLineId and SourceDocumentType together name the document and line this
        ''' line points back to; the document type is held as text.
        ''' </summary>
        Property SourceId() As Integer
        Property SourceLineId() As Integer

        Property SourceDocumentType() As String

        Property Account() As Integer

        Property Account2() As Integer
        Property Assembly() As Integer
        ReadOnly Property LineNo() As Integer

        ''' <summary>
        ''' This is the Line Charge net of tax
        ''' </summary>
        Property Charge() As Decimal

        Property Cost() As Decimal
        Property Description() As String
        Property Location() As Integer
        Property UnitOfMeasure() As Integer
        Property Project() As Integer

        ''' <summary>
        ''' Quantity is in the line's unit of measure; BaseQuantity and UnitOfMeasureFactor are
        ''' read-only here, so callers set Quantity and UnitOfMeasure and only read the other two.
        ''' </summary>
        Property Quantity() As Decimal
        ReadOnly Property BaseQuantity() As Decimal
        ReadOnly Property UnitOfMeasureFactor() As Decimal

        ReadOnly Property Tax() As Decimal
        Property TaxCode() As Integer

        Property TransactionNumber() As String
        Property Reference() As String

        Property UnitCharge() As Decimal
        Property UnitCost() As Decimal

        ''' <summary>
        ''' Currency is read-only, while ExchangeRate, ExchangeRateIsFixed and SystemExchangeRate
        ''' can be set; the Base amounts below are read-only.
        ''' </summary>
        ReadOnly Property Currency() As Integer
        Property ExchangeRate() As Decimal
        Property ExchangeRateIsFixed() As Boolean
        Property SystemExchangeRate() As Decimal
        ReadOnly Property BaseTax() As Decimal
        ReadOnly Property BaseUnitCost() As Decimal
        ReadOnly Property BaseCost() As Decimal
        ReadOnly Property StockValue() As Decimal
        ReadOnly Property ParentProcessed() As Boolean
        ReadOnly Property UseForeignExchange() As Boolean

        Property LabourRate() As Integer
        ''' <summary>
        ''' Nullable, so a line without times holds Nothing rather than a default date.
        ''' </summary>
        Property StartDateTime() As Nullable(Of Date)
        Property EndDateTime() As Nullable(Of Date)
        Property QuantityHoursMinutes() As String
        Property QuantityUnits() As Decimal
        Property LabourType() As Integer
        ReadOnly Property AllowEditCost() As Boolean

        ''' <summary>
        ''' Only Reading and ReadingDate can be set; the last, last-service and last-billing pairs
        ''' are read-only, and each may be Nothing.
        ''' </summary>
        Property Reading() As Nullable(Of Decimal)
        Property ReadingDate() As Nullable(Of Date)
        ReadOnly Property LastReading() As Nullable(Of Decimal)
        ReadOnly Property LastReadingDate() As Nullable(Of Date)
        ReadOnly Property LastServiceReading() As Nullable(Of Decimal)
        ReadOnly Property LastServiceReadingDate() As Nullable(Of Date)
        ReadOnly Property LastBillingReading() As Nullable(Of Decimal)
        ReadOnly Property LastBillingReadingDate() As Nullable(Of Date)

        ReadOnly Property ExtendedProperties() As ExtendedPropertyList

#End Region

#Region "  Methods  "

        Sub ValidateNewLine()

        Sub TemplatePopulateLineData(ByVal line As ServiceActionTemplateLine, ByVal dfProject As TransactionLevelMethod)

#End Region

    End Interface

End Namespace
