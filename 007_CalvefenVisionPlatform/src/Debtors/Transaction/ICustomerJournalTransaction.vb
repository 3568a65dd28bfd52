' Customer counterpart with the same five members as ISupplierJournalTransaction: an offset
' method, flags for copying previous lines' description, reference and date, and a flag for
' incrementing the reference.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction

    Public Interface ICustomerJournalTransaction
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
