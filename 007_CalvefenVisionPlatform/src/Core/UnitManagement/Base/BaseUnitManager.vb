' Base for unit-family managers keyed by a structure T. Derived classes supply conversion, metric,
' imperial and US classification, and three lookup dictionaries. The base turns those dictionaries
' into symbol and description lookups.
Namespace Core.UnitManagement.Base

   Public MustInherit Class BaseUnitManager(Of T As Structure)

#Region " Public Functions "

      Public MustOverride Function Convert(value As Decimal, from As T, [to] As T) As Decimal
      Public MustOverride Function IsMetric(value As T) As Boolean
      Public MustOverride Function IsImperial(value As T) As Boolean
      Public MustOverride Function IsUS(value As T) As Boolean

      Public Function Symbol(value As T) As String
         ' The dictionary indexer throws KeyNotFoundException when a unit has no entry, and the
         ' two description lookups below do the same.
         Return SymbolTable(value)
      End Function
      Public Function Description(value As T) As String
         Return DescriptionTable(value)
      End Function
      Public Function DescriptionPlural(value As T) As String
         Return DescriptionPluralTable(value)
      End Function

#End Region

#Region " Protected "

      Protected MustOverride ReadOnly Property SymbolTable As Dictionary(Of T, String)
      Protected MustOverride ReadOnly Property DescriptionTable As Dictionary(Of T, String)
      Protected MustOverride ReadOnly Property DescriptionPluralTable As Dictionary(Of T, String)

      ''' <summary>
      ''' Protected Friend limits construction to derived classes and this assembly.
      ''' </summary>
      Protected Friend Sub New()
      End Sub

#End Region

   End Class

End Namespace
