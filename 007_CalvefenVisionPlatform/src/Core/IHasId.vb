' Exposes an integer Id.
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Core
  Public Interface IHasId

    ReadOnly Property Id As Integer

  End Interface
End Namespace
