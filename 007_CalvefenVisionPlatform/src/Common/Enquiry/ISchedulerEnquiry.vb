' Tells a scheduler enquiry which ObjectType it covers.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Enquiry
  Public Interface ISchedulerEnquiry

    ReadOnly Property ObjectType As ObjectType

  End Interface
End Namespace
