' Declares a manufacture transaction header on top of ITransaction: number, dates, notes, optional
' source document, work order use and status, customer, priority, scheduling dates and a material
' list. Materials is read-only, so callers reshape it through the clear, aggregate, generate and
' explode methods rather than by assigning a new list.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking

Namespace Inventory.Transaction

    Public Interface IManufactureTransaction
        Inherits ITransaction

        Property TransactionNumber As String
        Property Description As String
        Property TransactionDate As Date
        Property Notes As String

        ''' <summary>
        ''' Nullable, so it holds Nothing when no value is set; the two id fields beside it are
        ''' plain integers.
        ''' </summary>
        ReadOnly Property SourceTransactionType As TransactionType?
        ReadOnly Property SourceTransactionId As Integer
        ReadOnly Property SourceTransactionLineId As Integer

        Property UseWorkOrder As Boolean
        Property ManufactureWorkOrderStatus As ManufactureWorkOrderStatus?

        ReadOnly Property ExtendedProperties() As ExtendedPropertyList
        ReadOnly Property LinesExtendedProperties() As ExtendedPropertyTemplateItemInfoList

        Function GetShortTransactionName() As String

        ReadOnly Property CanAddSourceDocument() As Boolean
        ReadOnly Property AllowedSourceTransactionTypes() As List(Of TransactionType)
        Sub AddSourceDocument(ByVal documents As List(Of TransactionFinderInfo))
        Sub AddSourceDocument(ByVal SourceId As Integer, ByVal SourceTransactionType As TransactionType)
        ReadOnly Property HasSourceDocument() As Boolean

        ReadOnly Property CustomerId() As Integer
        ReadOnly Property CustomerCodeAndName As String

        Property Priority As Integer
        ReadOnly Property PriorityDetails As PriorityDetailInfo

        ''' <summary>
        ''' All three dates are nullable, so each may be unset independently of the others.
        ''' </summary>
        Property ManufactureOn As Date?
        Property ManufactureBefore As Date?
        Property ManufactureCompletedOn As Date?

        ReadOnly Property Materials As ManufactureMaterialLineList
        Sub ClearMaterialList()
        Sub AggregateMaterialList()
        Sub GenerateStandardMaterialList()
        Sub GenerateToComponentMaterialList()
        ''' <summary>
        ''' GenerateLevelMaterialList takes an integer level, and Explode takes a single material
        ''' line with a flag named for going to the lowest level.
        ''' </summary>
        Sub GenerateLevelMaterialList(ByVal Level As Integer)
        Sub Explode(ByVal line As ManufactureMaterialLine, ByVal toLowest As Boolean)
    End Interface

End Namespace
