' Mass quantity backed by a shared MassUnitManager that supplies conversion, symbols and
' descriptions. Convert rewrites Value and Measure in place. MeasureDescription picks the singular
' or plural wording from the size of Value. The private members implement the non-generic IUnit
' contract, taking units as [Enum] and casting them to MassUnit before calling the same manager.
Namespace Core.UnitManagement

   <Serializable()>
   Public Class Mass
      Inherits Base.Unit(Of Enumerations.MassUnit)
      Implements Base.IUnit

      ''' <summary>
      ''' Represents the Mass Unit Manager singleton
      ''' </summary>
      Private Shared manager As New MassUnitManager

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Get the Mass unit manager - the object that exposes convert and adjust methods
      ''' </summary>
      Public Shared ReadOnly Property MassUnitManager() As MassUnitManager
         Get
            ' This shared instance is distinct from the one held by Units.Mass.
            Return manager
         End Get
      End Property

      ''' <summary>
      ''' Converts the current mass into the stated units
      ''' </summary>
      Public Overrides Sub Convert([To] As Enumerations.MassUnit)
         ' Returning early for the same unit avoids a multiply-and-divide that could change Value
         ' through rounding.
         If [To] = Measure Then Exit Sub
         ' Value must be converted while Measure still holds the old unit. Setting Measure first
         ' would make the conversion run from the target unit to itself.
         Value = manager.Convert(Value, Measure, [To])
         Measure = [To]
      End Sub

      Protected Overrides ReadOnly Property MeasureDescription As String
         Get
            ' Plural applies only above 1 in absolute size: 1 and 0.5 read singular, while 1.5 and
            ' -2 read plural.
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
         ' Returns a new Mass with the same value and unit, so converting the copy leaves this
         ' instance unchanged.
         Return New Mass With {.Value = Me.Value, .Measure = Me.Measure}
      End Function

      Private Property Measure_ As [Enum] Implements Base.IUnit.Measure
         Get
            Return Measure
         End Get
         Set(value As [Enum])
            Measure = CType(value, Enumerations.MassUnit)
         End Set
      End Property

      Private Overloads Function Convert(Unit As Base.IUnit, [To] As [Enum]) As Decimal Implements Base.IUnit.Convert
         ' Converts the passed unit's value and measure rather than this instance's, and returns
         ' the result without modifying either object.
         Return manager.Convert(Unit.Value, CType(Unit.Measure, Enumerations.MassUnit), CType([To], Enumerations.MassUnit))
      End Function

   End Class

End Namespace
