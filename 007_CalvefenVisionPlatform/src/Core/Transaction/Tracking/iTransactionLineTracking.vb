' Extends ITrackingBase with a settable link to the transaction line whose tracking it holds, so
' that link can be assigned or replaced.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Namespace Core.Transaction.Tracking

	Public Interface ITransactionLineTracking
		Inherits ITrackingBase


		Property TrackingTransactionLine() As ITrackingTransactionLine

	End Interface

End Namespace
