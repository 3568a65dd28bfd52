' Exposes a picture list and whether any pictures exist.
Namespace Common
  Public Interface IPictureList

    ReadOnly Property Pictures() As PictureList
    ReadOnly Property PicturesExist() As Boolean

  End Interface
End Namespace
