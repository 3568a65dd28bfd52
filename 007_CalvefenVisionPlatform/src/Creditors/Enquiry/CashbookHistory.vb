' Specialises the common cashbook history enquiry for creditors; its only override returns a
' LedgerType that is fixed at CreditorLedger.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

    <Serializable()>
    Public Class CashbookHistory

        Inherits Common.Enquiry.CashbookHistory(Of CashbookHistory)

#Region " Properties "

        ''' <summary>
        ''' Assigned only by this initialiser, so every instance reports the creditor ledger.
        ''' </summary>
        Private _LedgerType As Enumerations.LedgerType = Enumerations.LedgerType.CreditorLedger
        Public Overrides ReadOnly Property LedgerType As Enumerations.LedgerType
            Get
                Return _LedgerType
            End Get
        End Property

#End Region

    End Class

End Namespace
