' Describes volume units for the generic unit manager: a symbol, a singular and a plural name, and
' a conversion multiplier for every unit. It also supplies filters that group units as metric,
' imperial, US, cubic or fluid. The tables are shared fields handed to the base class through
' overridden protected properties. Multipliers are expressed against the cubic centimetre, whose
' multiplier is 1, so the base only ever sees factors relative to that one unit.
Namespace Core.UnitManagement
    Public NotInheritable Class VolumeUnitManager
        Inherits Base.SimpleUnitManager(Of Enumerations.VolumeUnit)


#Region ":: Members"

        ''' <summary>
        ''' The UK and US ounce, pint, gallon and quart share one symbol each, so a symbol such as
        ''' "gal" does not identify a unit on its own. Only the description tables tell those pairs
        ''' apart.
        ''' </summary>
        Private Shared ReadOnly _symbolTable As Dictionary(Of Enumerations.VolumeUnit, String) = New Dictionary(Of Enumerations.VolumeUnit, String) From {
        {Enumerations.VolumeUnit.CubicCentimetre, "cm3"},
        {Enumerations.VolumeUnit.CubicMetre, "m3"},
        {Enumerations.VolumeUnit.Millilitre, "mL"},
        {Enumerations.VolumeUnit.Litre, "L"},
        {Enumerations.VolumeUnit.CubicInch, "in3"},
        {Enumerations.VolumeUnit.CubicFeet, "ft3"},
        {Enumerations.VolumeUnit.CubicYard, "yd3"},
        {Enumerations.VolumeUnit.FluidOunceUK, "oz"},
        {Enumerations.VolumeUnit.PintUK, "pt"},
        {Enumerations.VolumeUnit.GallonUK, "gal"},
        {Enumerations.VolumeUnit.QuartUK, "qt"},
        {Enumerations.VolumeUnit.FluidOunceUS, "oz"},
        {Enumerations.VolumeUnit.PintUS, "pt"},
        {Enumerations.VolumeUnit.GallonUS, "gal"},
        {Enumerations.VolumeUnit.QuartUS, "qt"}
        }

        ''' <summary>
        ''' Singular names. CubicFeet is shown as "Cubic Foot" here and as "Cubic Feet" in the
        ''' plural table.
        ''' </summary>
        Private Shared ReadOnly _descriptionTable As Dictionary(Of Enumerations.VolumeUnit, String) = New Dictionary(Of Enumerations.VolumeUnit, String) From {
       {Enumerations.VolumeUnit.CubicCentimetre, "Cubic Centimetre"},
       {Enumerations.VolumeUnit.CubicMetre, "Cubic Metre"},
       {Enumerations.VolumeUnit.Millilitre, "Millilitre"},
       {Enumerations.VolumeUnit.Litre, "Litre"},
       {Enumerations.VolumeUnit.CubicInch, "Cubic Inch"},
       {Enumerations.VolumeUnit.CubicFeet, "Cubic Foot"},
       {Enumerations.VolumeUnit.CubicYard, "Cubic Yard"},
       {Enumerations.VolumeUnit.FluidOunceUK, "Fluid Ounce UK"},
       {Enumerations.VolumeUnit.PintUK, "Pint UK"},
       {Enumerations.VolumeUnit.GallonUK, "Gallon UK"},
       {Enumerations.VolumeUnit.QuartUK, "Quart UK"},
       {Enumerations.VolumeUnit.FluidOunceUS, "Fluid Ounce US"},
       {Enumerations.VolumeUnit.PintUS, "Pint US"},
       {Enumerations.VolumeUnit.GallonUS, "Gallon US"},
       {Enumerations.VolumeUnit.QuartUS, "Quart US"}
       }

        ''' <summary>
        ''' Plural names, keyed by the same 15 units as the symbol and singular tables, so a lookup
        ''' that succeeds in one succeeds in all three.
        ''' </summary>
        Private Shared ReadOnly _descriptionPluralTable As Dictionary(Of Enumerations.VolumeUnit, String) = New Dictionary(Of Enumerations.VolumeUnit, String) From {
         {Enumerations.VolumeUnit.CubicCentimetre, "Cubic Centimetres"},
         {Enumerations.VolumeUnit.CubicMetre, "Cubic Metres"},
         {Enumerations.VolumeUnit.Millilitre, "Millilitres"},
         {Enumerations.VolumeUnit.Litre, "Litres"},
         {Enumerations.VolumeUnit.CubicInch, "Cubic Inches"},
         {Enumerations.VolumeUnit.CubicFeet, "Cubic Feet"},
         {Enumerations.VolumeUnit.CubicYard, "Cubic Yards"},
         {Enumerations.VolumeUnit.FluidOunceUK, "Fluid Ounces UK"},
         {Enumerations.VolumeUnit.PintUK, "Pints UK"},
         {Enumerations.VolumeUnit.GallonUK, "Gallons UK"},
         {Enumerations.VolumeUnit.QuartUK, "Quarts UK"},
         {Enumerations.VolumeUnit.FluidOunceUS, "Fluid Ounces US"},
         {Enumerations.VolumeUnit.PintUS, "Pints US"},
         {Enumerations.VolumeUnit.GallonUS, "Gallons US"},
         {Enumerations.VolumeUnit.QuartUS, "Quarts US"}
         }

        ''' <summary>
        ''' Each value is how many of that unit make one cubic centimetre: Millilitre is 1 like the
        ''' base, Litre 0.001 and CubicMetre 0.000001, so 1000 cm3 times 0.001 gives 1 L. The ratio
        ''' of two entries converts between units, e.g. 1 US gallon in litres is 0.001 /
        ''' 0.00026417205235815 ≈ 3.785. Entry order differs from the other tables, which does not
        ''' affect dictionary lookups.
        ''' </summary>
        Private Shared ReadOnly _multipliers As Dictionary(Of Enumerations.VolumeUnit, Decimal) = New Dictionary(Of Enumerations.VolumeUnit, Decimal) From {
        {Enumerations.VolumeUnit.CubicCentimetre, 1D},
        {Enumerations.VolumeUnit.CubicMetre, 0.000001D},
        {Enumerations.VolumeUnit.Millilitre, 1D},
        {Enumerations.VolumeUnit.Litre, 0.001D},
        {Enumerations.VolumeUnit.CubicInch, 0.0610237440947323D},
        {Enumerations.VolumeUnit.CubicFeet, 0.000035314666721488593D},
        {Enumerations.VolumeUnit.CubicYard, 0.0000013079506193143921D},
        {Enumerations.VolumeUnit.FluidOunceUK, 0.035195079727854D},
        {Enumerations.VolumeUnit.PintUK, 0.0017597539863927D},
        {Enumerations.VolumeUnit.QuartUK, 0.00087987699319635115D},
        {Enumerations.VolumeUnit.GallonUK, 0.00021996924829908779D},
        {Enumerations.VolumeUnit.FluidOunceUS, 0.033814022701843D},
        {Enumerations.VolumeUnit.PintUS, 0.0021133764188652D},
        {Enumerations.VolumeUnit.QuartUS, 0.0010566882094326D},
        {Enumerations.VolumeUnit.GallonUS, 0.00026417205235815D}
        }

#End Region

        ''' <summary>
        ''' Friend, so only code in this assembly can construct the manager; with NotInheritable
        ''' there are no subclasses either.
        ''' </summary>
        Friend Sub New()
        End Sub

#Region ":: Filters"

        ''' <summary>
        ''' Returns whether the specified unit Is metric
        ''' </summary>
        ''' <param name="value">Value whose data type Is a member of Calvefen.Vision.Platform.Core.UnitManagement.Enumerations.VolumeUnit</param>
        ''' <returns>Boolean value representing metric assignation</returns>
        Public Overrides Function IsMetric(ByVal value As Enumerations.VolumeUnit) As Boolean
            ' CubicCentimetre counts as metric here and also as cubic in IsCubic.
            Return value = Enumerations.VolumeUnit.CubicCentimetre _
            OrElse value = Enumerations.VolumeUnit.CubicMetre _
            OrElse value = Enumerations.VolumeUnit.Millilitre _
            OrElse value = Enumerations.VolumeUnit.Litre
        End Function

        ''' <summary>
        ''' Returns whether the specified unit Is Imperial
        ''' </summary>
        ''' <param name="value">Value whose data type Is a member of Calvefen.Vision.Platform.Core.UnitManagement.Enumerations.VolumeUnit</param>
        ''' <returns>Boolean value representing Imperial assignation</returns>
        Public Overrides Function IsImperial(ByVal value As Enumerations.VolumeUnit) As Boolean
            ' The three cubic imperial units also return True from IsUS, so IsImperial and IsUS
            ' are not mutually exclusive. Only the four UK fluid units are imperial alone.
            Return value = Enumerations.VolumeUnit.CubicInch _
            OrElse value = Enumerations.VolumeUnit.CubicFeet _
            OrElse value = Enumerations.VolumeUnit.CubicYard _
                OrElse value = Enumerations.VolumeUnit.FluidOunceUK _
                OrElse value = Enumerations.VolumeUnit.PintUK _
                OrElse value = Enumerations.VolumeUnit.GallonUK _
                OrElse value = Enumerations.VolumeUnit.QuartUK
        End Function

        ''' <summary>
        ''' Returns whether the specified unit Is US
        ''' </summary>
        ''' <param name="value">Value whose data type Is a member of Calvefen.Vision.Platform.Core.UnitManagement.Enumerations.VolumeUnit</param>
        ''' <returns>Boolean value representing US assignation</returns>
        Public Overrides Function IsUS(ByVal value As Enumerations.VolumeUnit) As Boolean
            ' Mirrors IsImperial, sharing the cubic inch, foot and yard and adding the four US
            ' fluid units. No metric unit returns True from either filter.
            Return value = Enumerations.VolumeUnit.CubicInch _
            OrElse value = Enumerations.VolumeUnit.CubicFeet _
            OrElse value = Enumerations.VolumeUnit.CubicYard _
                OrElse value = Enumerations.VolumeUnit.FluidOunceUS _
                OrElse value = Enumerations.VolumeUnit.PintUS _
                OrElse value = Enumerations.VolumeUnit.GallonUS _
                OrElse value = Enumerations.VolumeUnit.QuartUS
        End Function

        ''' <summary>
        ''' Returns whether the specified unit Is CUBIC
        ''' </summary>
        ''' <param name="value">Value whose data type Is a member of Calvefen.Vision.Platform.Core.UnitManagement.Enumerations.VolumeUnit</param>
        ''' <returns>Boolean value representing CUBIC assignation</returns>
        Public Function IsCubic(ByVal value As Enumerations.VolumeUnit) As Boolean
            ' Covers five cubic units across both systems; Millilitre and Litre are metric but not
            ' cubic.
            Return value = Enumerations.VolumeUnit.CubicInch _
                       OrElse value = Enumerations.VolumeUnit.CubicFeet _
                       OrElse value = Enumerations.VolumeUnit.CubicYard _
                       OrElse value = Enumerations.VolumeUnit.CubicCentimetre _
                       OrElse value = Enumerations.VolumeUnit.CubicMetre
        End Function

        ''' <summary>
        ''' Returns whether the specified unit Is Fluid
        ''' </summary>
        ''' <param name="value">Value whose data type Is a member of Calvefen.Vision.Platform.Core.UnitManagement.Enumerations.VolumeUnit</param>
        ''' <returns>Boolean value representing Fluid assignation</returns>
        Public Function IsFluid(ByVal value As Enumerations.VolumeUnit) As Boolean
            ' A plain complement of IsCubic, so Millilitre, Litre and all eight ounce, pint, quart
            ' and gallon units count as fluid, as does any value other than the five cubic ones.
            Return Not IsCubic(value)
        End Function

#End Region

#Region ":: Name and symbol accessors"

        ''' <summary>
        ''' Returns the shared dictionary itself. ReadOnly guards only the field, so an entry
        ''' changed through this property changes for every instance.
        ''' </summary>
        Protected Overrides ReadOnly Property SymbolTable As Dictionary(Of Enumerations.VolumeUnit, String)
            Get
                Return _symbolTable
            End Get
        End Property

        ''' <summary>
        ''' Singular names for the base class, with the same shared-instance behaviour as
        ''' SymbolTable.
        ''' </summary>
        Protected Overrides ReadOnly Property DescriptionTable As Dictionary(Of Enumerations.VolumeUnit, String)
            Get
                Return _descriptionTable
            End Get
        End Property

        ''' <summary>
        ''' Plural counterpart of DescriptionTable, keyed identically.
        ''' </summary>
        Protected Overrides ReadOnly Property DescriptionPluralTable As Dictionary(Of Enumerations.VolumeUnit, String)
            Get
                Return _descriptionPluralTable
            End Get
        End Property

#End Region

#Region " INTERNAL MANAGEMENT CODE "

        ''' <summary>
        ''' Property wrapper around the local multiplier table.
        ''' </summary>
        Protected Overrides ReadOnly Property Multipliers As Dictionary(Of Enumerations.VolumeUnit, Decimal)
            Get
                ' Hands the base class the per-cubic-centimetre factors, as the shared dictionary
                ' rather than a copy.
                Return _multipliers
            End Get
        End Property

#End Region

    End Class

End Namespace
