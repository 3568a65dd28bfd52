Namespace Core.UnitManagement.Enumerations

    ''' <summary>
    ''' This enumeration is used to specify different unit of volume measurement.
    ''' </summary>
    Public Enum VolumeUnit

#Region " Enumeration "

        ''' <summary>
        ''' Cubic Centimetre
        ''' </summary>
        CubicCentimetre = 0
        ''' <summary>
        ''' Cubic Metre
        ''' </summary>
        CubicMetre = 1
        ''' <summary>
        ''' Liquid millilitre
        ''' </summary>
        Millilitre = 2
        ''' <summary>
        ''' Liquid litre, with 10 centimetre side
        ''' </summary>
        Litre = 3

        ''' <summary>
        ''' Cubic Inch
        ''' </summary>
        CubicInch = 4
        ''' <summary>
        ''' Cubic Foot
        ''' </summary>
        CubicFeet = 5
        ''' <summary>
        ''' Cubic Yard
        ''' </summary>
        CubicYard = 6

        ''' <summary>
        ''' Fluid Ounce (UK)
        ''' </summary>
        FluidOunceUK = 7
        ''' <summary>
        ''' Pint (UK)
        ''' </summary>
        PintUK = 8
        ''' <summary>
        ''' Quart (UK)
        ''' </summary>
        QuartUK = 9
        ''' <summary>
        ''' Gallon (UK)
        ''' </summary>
        GallonUK = 10

        ''' <summary>
        ''' Fluid Ounce (US)
        ''' </summary>
        FluidOunceUS = 11
        ''' <summary>
        ''' Pint (US)
        ''' </summary>
        PintUS = 12
        ''' <summary>
        ''' Quart (US)
        ''' </summary>
        QuartUS = 13
        ''' <summary>
        ''' Gallon (US)
        ''' </summary>
        GallonUS = 14

#End Region

    End Enum

End Namespace
