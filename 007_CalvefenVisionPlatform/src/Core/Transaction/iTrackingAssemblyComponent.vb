' Defines an assembly component that carries tracking. It provides an id, quantity, stock
' direction, parent transaction and type, product details and validation rule state. The
' AssemblyLineTracking instance is settable.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Validation

Namespace Core.Transaction

Public Interface ITrackingAssemblyComponent

#Region " Properties "

	ReadOnly Property Id() As Integer

	ReadOnly Property Quantity() As Decimal

	ReadOnly Property StockIn() As Boolean

	ReadOnly Property TransactionParent() As ITransaction
	ReadOnly Property TransactionType() As TransactionType


	Property Tracking() As AssemblyLineTracking

	ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo

	ReadOnly Property RuleState() As ValidationRuleState

#End Region

#Region " Methods "

	''' <summary>
	''' Takes another component of the same interface as its target, so tracking details move
	''' between two components of this kind.
	''' </summary>
	Sub UpdateTrackingDetails(ByVal target As ITrackingAssemblyComponent)

#End Region


End Interface

End Namespace
