' Settings for a recurring bill: start and next due dates, an expiry method with an expiry date,
' total and remaining occurrence counts, a schedule id, and flags for creating an order and for
' fixed pricing.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Transaction

	Public Interface IPeriodicBill

		Property StartDate() As Date
		Property NextDueOn() As Date
		Property ExpiryMethod() As ExpiryMethod
		Property ExpiryDate() As Date
		Property Occurenences() As Integer
		Property RemainingOccureneces() As Integer
		Property CreateAsOrder() As Boolean
		Property IsFixedPrice() As Boolean
		Property Schedule() As Integer

	End Interface

End Namespace
