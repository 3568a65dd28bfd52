Namespace Core.UnitManagement.Enumerations

    ''' <summary>
    ''' This enumeration is used to specify different unit of mass measurement.
    ''' </summary>
    Public Enum MassUnit

#Region " Enumeration "

        ''' <summary>
        ''' Point, used with gemstones
        ''' </summary>
        Point = 0
        ''' <summary>
        ''' Carat, used with gemstones
        ''' </summary>
        Carat = 1
        ''' <summary>
        ''' Milligram, used for very small objects 
        ''' </summary>
        Milligram = 2
        ''' <summary>
        ''' Gram, metric
        ''' </summary>
        Gram = 3
        ''' <summary>
        ''' Kilogram, metric, base unit
        ''' </summary>
        Kilogram = 4
        ''' <summary>
        ''' Tonne
        ''' </summary>
        Tonne = 5
        ''' <summary>
        ''' Ounce 
        ''' </summary>
        Ounce = 6
        ''' <summary>
        ''' Pound 
        ''' </summary>
        Pound = 7
        ''' <summary>
        ''' Stone
        ''' </summary>
        Stone = 8
        ''' <summary>
        ''' Short ton
        ''' </summary>
        ShortTon = 9
        ''' <summary>
        ''' Long ton
        ''' </summary>
        LongTon = 10

#End Region

    End Enum

End Namespace
