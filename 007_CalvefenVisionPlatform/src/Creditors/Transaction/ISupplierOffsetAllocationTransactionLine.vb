' Offset allocation line: an ITransactionLine that also exposes a read-only Integer Id.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Creditors.Transaction

	Public Interface ISupplierOffsetAllocationTransactionLine
        Inherits ITransactionLine

#Region " Properties "

		ReadOnly Property Id() As Integer

#End Region

	End Interface

End Namespace
