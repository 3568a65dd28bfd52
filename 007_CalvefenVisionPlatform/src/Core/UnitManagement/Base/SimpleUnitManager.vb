' Converts between units through a table of per-unit multipliers.
Namespace Core.UnitManagement.Base

   Public MustInherit Class SimpleUnitManager(Of T As Structure)
      Inherits BaseUnitManager(Of T)

      Protected MustOverride ReadOnly Property Multipliers As Dictionary(Of T, Decimal)

      Public Overrides Function Convert(value As Decimal, from As T, [to] As T) As Decimal
         ' Zero returns early without touching Multipliers, so even unlisted units do not throw.
         If value = 0 Then Return 0
         ' Multiplies by the target factor and divides by the source factor, so multipliers 1 and
         ' 1000 turn 2 into 2000.
         Return (value * Multipliers([to])) / Multipliers(from)
      End Function

      Protected Friend Sub New()
      End Sub

   End Class

End Namespace
