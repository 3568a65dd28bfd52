Namespace Core.UnitManagement

   ''' <summary>
   ''' Supplies the mass data that Base.SimpleUnitManager works from: a symbol table, singular and
   ''' plural name tables and per-Point conversion multipliers, all keyed by the MassUnit
   ''' enumeration. The tables are Shared and ReadOnly, so every instance exposes the same
   ''' dictionaries to the base class through its protected overrides. The class also decides system
   ''' membership. IsImperial names five units, IsMetric is its negation and IsUS defers to
   ''' IsImperial, so those three answers cannot disagree. The Friend constructor limits creation to
   ''' the same assembly, and NotInheritable stops a subclass from overriding the tables.
   ''' </summary>
   Public NotInheritable Class MassUnitManager
      Inherits Base.SimpleUnitManager(Of Enumerations.MassUnit)

#Region " Static "

      ''' <summary>
      ''' Stone uses "st" and ShortTon uses "tn", so text in symbol format can tell them apart.
      ''' </summary>
      Private Shared ReadOnly _symbolTable As Dictionary(Of Enumerations.MassUnit, String) =
         New Dictionary(Of Enumerations.MassUnit, String) From {
            {Enumerations.MassUnit.Point, "pt"},
            {Enumerations.MassUnit.Carat, "ct"},
            {Enumerations.MassUnit.Milligram, "mg"},
            {Enumerations.MassUnit.Gram, "gm"},
            {Enumerations.MassUnit.Kilogram, "kg"},
            {Enumerations.MassUnit.Tonne, "t"},
            {Enumerations.MassUnit.Ounce, "oz"},
            {Enumerations.MassUnit.Pound, "lb"},
            {Enumerations.MassUnit.Stone, "st"},
            {Enumerations.MassUnit.ShortTon, "tn"},
            {Enumerations.MassUnit.LongTon, "lt"}}

      ''' <summary>
      ''' Singular display names, keyed by the same eleven units as the symbol table. Multi-word
      ''' names keep their space, as in "Short Ton".
      ''' </summary>
      Private Shared ReadOnly _descriptionTable As Dictionary(Of Enumerations.MassUnit, String) =
         New Dictionary(Of Enumerations.MassUnit, String) From {
            {Enumerations.MassUnit.Point, "Point"},
            {Enumerations.MassUnit.Carat, "Carat"},
            {Enumerations.MassUnit.Milligram, "Milligram"},
            {Enumerations.MassUnit.Gram, "Gram"},
            {Enumerations.MassUnit.Kilogram, "Kilogram"},
            {Enumerations.MassUnit.Tonne, "Tonne"},
            {Enumerations.MassUnit.Ounce, "Ounce"},
            {Enumerations.MassUnit.Pound, "Pound"},
            {Enumerations.MassUnit.Stone, "Stone"},
            {Enumerations.MassUnit.ShortTon, "Short Ton"},
            {Enumerations.MassUnit.LongTon, "Long Ton"}}
      ''' <summary>
      ''' Plural names for the same eleven units. A unit added to the enumeration needs an entry
      ''' here, in the singular and symbol tables, and in the multipliers, to be covered by all
      ''' four.
      ''' </summary>
      Private Shared ReadOnly _descriptionPluralTable As Dictionary(Of Enumerations.MassUnit, String) =
         New Dictionary(Of Enumerations.MassUnit, String) From {
            {Enumerations.MassUnit.Point, "Points"},
            {Enumerations.MassUnit.Carat, "Carats"},
            {Enumerations.MassUnit.Milligram, "Milligrams"},
            {Enumerations.MassUnit.Gram, "Grams"},
            {Enumerations.MassUnit.Kilogram, "Kilograms"},
            {Enumerations.MassUnit.Tonne, "Tonnes"},
            {Enumerations.MassUnit.Ounce, "Ounces"},
            {Enumerations.MassUnit.Pound, "Pounds"},
            {Enumerations.MassUnit.Stone, "Stones"},
            {Enumerations.MassUnit.ShortTon, "Short Tons"},
            {Enumerations.MassUnit.LongTon, "Long Tons"}}

      ''' <summary>
      ''' Point is the base, with multiplier 1, and each entry is the amount of that unit in one
      ''' Point. A new unit needs its value per Point here. For example, 1 kg to lb is 1 *
      ''' 0.0000044092452436975519 / 0.000002 = 2.20462262184877595.
      ''' </summary>
      Private Shared ReadOnly _multipliers As Dictionary(Of Enumerations.MassUnit, Decimal) =
         New Dictionary(Of Enumerations.MassUnit, Decimal) From {
            {Enumerations.MassUnit.Point, 1D},
            {Enumerations.MassUnit.Carat, 0.01D},
            {Enumerations.MassUnit.Milligram, 2D},
            {Enumerations.MassUnit.Gram, 0.002D},
            {Enumerations.MassUnit.Kilogram, 0.000002D},
            {Enumerations.MassUnit.Tonne, 0.000000002D},
            {Enumerations.MassUnit.Ounce, 0.000070547923899160831D},
            {Enumerations.MassUnit.Pound, 0.0000044092452436975519D},
            {Enumerations.MassUnit.Stone, 0.00000031494608883553939D},
            {Enumerations.MassUnit.ShortTon, 0.0000000022046226218487758D},
            {Enumerations.MassUnit.LongTon, 0.000000001968413055222121D}}

#End Region

      ''' <summary>
      ''' No per-instance state is set up here, because all the data lives in Shared fields.
      ''' </summary>
      Friend Sub New()
      End Sub

      ''' <summary>
      ''' Anything not listed in IsImperial counts as metric, including Point and Carat. A new
      ''' imperial unit must be added there or it reports as metric.
      ''' </summary>
      Public Overrides Function IsMetric(value As Enumerations.MassUnit) As Boolean
         ' Gram matches none of the five imperial units, so IsImperial returns False and this
         ' returns True.
         Return Not IsImperial(value)
      End Function

      Public Overrides Function IsImperial(value As Enumerations.MassUnit) As Boolean
         ' OrElse stops at the first match. Stone returns True on the third comparison, while
         ' Tonne fails all five and gives False.
         Return value = Enumerations.MassUnit.Ounce OrElse
            value = Enumerations.MassUnit.Pound OrElse
            value = Enumerations.MassUnit.Stone OrElse
            value = Enumerations.MassUnit.ShortTon OrElse
            value = Enumerations.MassUnit.LongTon
      End Function

      ''' <summary>
      ''' US and imperial cover the same set of units for mass.
      ''' </summary>
      Public Overrides Function IsUS(value As Enumerations.MassUnit) As Boolean
         ' Any change to the imperial list also changes the US answer.
         Return Me.IsImperial(value)
      End Function

      ''' <summary>
      ''' Hands the base class the Shared plural table, the same instance on every call.
      ''' </summary>
      Protected Overrides ReadOnly Property DescriptionPluralTable As System.Collections.Generic.Dictionary(Of Enumerations.MassUnit, String)
         Get
            Return _descriptionPluralTable
         End Get
      End Property

      ''' <summary>
      ''' Returns the Shared singular table, never a new dictionary.
      ''' </summary>
      Protected Overrides ReadOnly Property DescriptionTable As System.Collections.Generic.Dictionary(Of Enumerations.MassUnit, String)
         Get
            Return _descriptionTable
         End Get
      End Property

      ''' <summary>
      ''' Returns the Shared per-Point multipliers. Converting kilograms to grams this way gives 1 *
      ''' 0.002 / 0.000002 = 1000.
      ''' </summary>
      Protected Overrides ReadOnly Property Multipliers As System.Collections.Generic.Dictionary(Of Enumerations.MassUnit, Decimal)
         Get
            Return _multipliers
         End Get
      End Property

      ''' <summary>
      ''' Returns the Shared symbol table, where each symbol is distinct across all eleven units.
      ''' </summary>
      Protected Overrides ReadOnly Property SymbolTable As System.Collections.Generic.Dictionary(Of Enumerations.MassUnit, String)
         Get
            Return _symbolTable
         End Get
      End Property

   End Class

End Namespace
