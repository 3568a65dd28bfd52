Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' Define object type for Account Cashbook History
    ''' </summary>
    <Serializable()> _
    Public Class CashbookHistory
        Inherits Common.Enquiry.CashbookHistory(Of CashbookHistory)

#Region " Declarations "

        ''' <summary>
        ''' No setter assigns this field, so LedgerType always returns GeneralLedger for this class.
        ''' </summary>
        Private _LedgerType As LedgerType = LedgerType.GeneralLedger

#End Region

#Region " Properties "

        ''' <summary>
        ''' Define fixed G/L Ledger type for Account Cashbook transactions
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property LedgerType() As LedgerType
            Get
                ' Fixed value; the base class cannot change the ledger type for account cashbook
                ' history.
                Return _LedgerType
            End Get
        End Property

#End Region

    End Class

End Namespace
