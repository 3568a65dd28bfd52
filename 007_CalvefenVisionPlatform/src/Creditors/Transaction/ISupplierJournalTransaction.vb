' Journal transaction for suppliers. It adds an offset method and four settable flags: copying
' description, reference and date from previous lines, and incrementing the reference.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Creditors.Transaction

    Public Interface ISupplierJournalTransaction
        Inherits ITransaction

#Region " Properties "

        Property OffsetMethod() As OffsetMethod

        Property CopyPreviousLinesDescription() As Boolean

        Property CopyPreviousLinesReference() As Boolean

        Property IncrementReference() As Boolean

        Property CopyPreviousLinesDate() As Boolean

#End Region

    End Interface

End Namespace
