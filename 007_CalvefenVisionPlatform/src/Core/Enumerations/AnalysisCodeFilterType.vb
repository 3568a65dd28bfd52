Imports Csla.Core

Namespace Core.Enumerations
  ''' <summary>
  ''' Analysis Code Filter Type.
  ''' </summary>
  Public Enum AnalysisCodeFilterType

    ''' <summary>
    ''' No explicit values, so members are 0 to 3 in this order and reordering renumbers them.
    ''' </summary>
    CustomersActive
    SuppliersActive
    AccountsActive
    FixedAssetsActive

  End Enum
End Namespace
