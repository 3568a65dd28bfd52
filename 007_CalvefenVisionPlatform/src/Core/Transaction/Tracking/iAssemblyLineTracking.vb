' Extends ITrackingBase with a read-only link to the tracked assembly component.
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace Core.Transaction.Tracking

	Public Interface IAssemblyLineTracking
		Inherits ITrackingBase

#Region " Properties "

		ReadOnly Property TrackingComponent() As ITrackingAssemblyComponent

#End Region

	End Interface

End Namespace
