' Base contract for unit values: a settable Decimal Value, plus plain and formatted string output.
Namespace Core.UnitManagement.Base

	Public Interface IUnitCore

#Region " Properties "

        Property Value() As Decimal

#End Region

#Region " Methods "

		Function ToString(ByVal format As String) As String
		Function ToString() As String

#End Region

	End Interface

End Namespace
