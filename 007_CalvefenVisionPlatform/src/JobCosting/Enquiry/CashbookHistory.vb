Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' Job-ledger version of the shared cashbook history enquiry; all behaviour is inherited from
    ''' the generic base.
    ''' </summary>
    <Serializable()>
    Public Class CashbookHistory
        Inherits Platform.Common.Enquiry.CashbookHistory(Of CashbookHistory)

        Public Overrides ReadOnly Property LedgerType As LedgerType
            Get
                Return _LedgerType
            End Get
        End Property
        ''' <summary>
        ''' Starts as JobLedger and is never reassigned, so LedgerType always reports the job
        ''' ledger.
        ''' </summary>
        Private _LedgerType As LedgerType = LedgerType.JobLedger

    End Class

End Namespace
