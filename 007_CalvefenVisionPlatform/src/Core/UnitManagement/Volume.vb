' Volume quantity that mirrors Mass, with a shared VolumeUnitManager behind conversion, symbols
' and descriptions. Convert changes the stored value and unit together. MeasureDescription chooses
' singular or plural wording from the magnitude of Value. The private IUnit members accept [Enum]
' values and cast them to VolumeUnit before calling the same manager.
Imports Calvefen.Vision.Platform.Core.UnitManagement.Enumerations

Namespace Core.UnitManagement

   <Serializable()>
   Public Class Volume
      Inherits Base.Unit(Of VolumeUnit)
      Implements Base.IUnit

      Private Shared manager As New VolumeUnitManager

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Get the Volume unit manager - the object that exposes convert and adjust methods
      ''' </summary>
      Public Shared ReadOnly Property VolumeUnitManager() As VolumeUnitManager
         Get
            ' This shared manager is a different instance from Units.Volume.
            Return manager
         End Get
      End Property

      ''' <summary>
      ''' Converts the current volume into the stated units
      ''' </summary>
      Public Overrides Sub Convert([To] As VolumeUnit)
         ' Converting to the current unit is skipped, so Value is left exactly as it was.
         If [To] = Measure Then Exit Sub
         ' This line relies on Measure still being the source unit; Measure is only updated on the
         ' next line.
         Value = manager.Convert(Value, Measure, [To])
         Measure = [To]
      End Sub

      Protected Overrides ReadOnly Property MeasureDescription As String
         Get
            ' Values whose absolute size is above 1 take the plural, so exactly 1 or -1 stays
            ' singular.
            If Math.Abs(Value) > 1 Then Return manager.DescriptionPlural(Measure)
            Return manager.Description(Measure)
         End Get
      End Property

      Protected Overrides ReadOnly Property MeasureSymbol As String
         Get
            Return manager.Symbol(Measure)
         End Get
      End Property

      Public Function Copy() As Base.IUnit Implements Base.IUnit.Copy
         ' The copy is independent and shares no state with this instance.
         Return New Volume With {.Value = Me.Value, .Measure = Me.Measure}
      End Function

      Private Property Measure_ As [Enum] Implements Base.IUnit.Measure
         Get
            Return Measure
         End Get
         Set(value As [Enum])
            ' The non-generic setter assigns through a cast to VolumeUnit.
            Measure = CType(value, VolumeUnit)
         End Set
      End Property

      Private Overloads Function Convert(Unit As Base.IUnit, [To] As [Enum]) As Decimal Implements Base.IUnit.Convert
         ' The result comes from the passed unit's own value and measure; this instance is not
         ' read or changed.
         Return manager.Convert(Unit.Value, CType(Unit.Measure, VolumeUnit), CType([To], VolumeUnit))
      End Function

   End Class

End Namespace
