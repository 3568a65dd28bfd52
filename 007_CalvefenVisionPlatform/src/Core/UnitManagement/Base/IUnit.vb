' Defines a unit value that carries its measure as a general Enum, so one contract can serve
' different unit enumerations. It can convert a value into another measure and copy itself.
Namespace Core.UnitManagement.Base

	Public Interface IUnit
        Inherits IUnitCore

#Region " Properties "

        Property Measure As [Enum]

#End Region

#Region " Methods "

		Function Convert(ByVal Unit As IUnit, ByVal [To] As [Enum]) As Decimal
		Function Copy() As IUnit

#End Region

	End Interface

End Namespace
