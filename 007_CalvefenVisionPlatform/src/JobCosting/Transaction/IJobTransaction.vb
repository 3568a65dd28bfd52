' Declares a job costing transaction header on top of ITransaction: number, job id, reference,
' date and notes, with read-only project, job details and job customer id. It adds cost and charge
' totals, estimate status and percentages, source and template documents, a typed line list and a
' location.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace JobCosting.Transaction

    Public Interface IJobTransaction
        Inherits ITransaction

        Property TransactionNumber As String
        Property Job As Integer
        Property Reference As String
        Property TransactionDate As Date
        ReadOnly Property Project() As Integer
        Property Notes() As String
        ReadOnly Property JobDetails As JobDetailInfo
        ReadOnly Property JobCustomerId As Integer
        Function IsJobValid() As Boolean

        ReadOnly Property TotalBaseCost As Decimal
        ReadOnly Property TotalCost As Decimal
        ReadOnly Property TotalCharge As Decimal
        Property JobEstimateStatus As JobEstimateStatus

        ReadOnly Property CanAddSourceDocument() As Boolean
        ReadOnly Property AllowedSourceTransactionTypes() As List(Of TransactionType)

        ''' <summary>
        ''' Same two AddSourceDocument overloads as the sales and manufacture headers: a list of
        ''' finder results, or one id with its type.
        ''' </summary>
        Sub AddSourceDocument(ByVal documents As List(Of TransactionFinderInfo))
        Sub AddSourceDocument(ByVal SourceId As Integer, ByVal SourceTransactionType As TransactionType)
        ReadOnly Property HasSourceDocument() As Boolean

        Sub AddTemplateDocument(ByVal templateId As Integer)

        ReadOnly Property ActualCostVsEstimatedCostPercentage As Decimal
        ReadOnly Property EstimatedChargeToEstimatedCostPercentage As Decimal
        ReadOnly Property TransactionLines As IJobTransactionLineList

        Property Location As Integer

        Sub ClearJobDetails()

        Sub UpdateAllEmptyLocations()
    End Interface

End Namespace
