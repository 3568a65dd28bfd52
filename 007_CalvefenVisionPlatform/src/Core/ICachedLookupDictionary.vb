' Exposes cached lookup objects keyed by integer id.
Namespace Core
  Public Interface ICachedLookupDictionary

    ReadOnly Property ObjectDictionary As Dictionary(Of Integer, Object)

  End Interface
End Namespace
