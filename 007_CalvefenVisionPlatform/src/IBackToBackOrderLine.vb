' Order line data for back-to-back ordering: supplier id, ordering method, whether the line
' qualifies and its line number.
Imports Calvefen.Vision.Platform.Core.Enumerations
Public Interface IBackToBackOrderLine
  ReadOnly Property BackToBackSupplierId As Integer
  ReadOnly Property BackToBackOrderingMethod As BackToBackOrderingMethod
  ReadOnly Property CanBackToBackOrderLine As Boolean
  ReadOnly Property OrderLineNo As Integer
End Interface
