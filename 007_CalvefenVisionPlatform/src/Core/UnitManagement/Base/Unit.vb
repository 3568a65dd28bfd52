' Base value type for a measured quantity: a decimal Value paired with a unit Measure of type T.
' Derived classes supply unit conversion plus the symbol and description text used by ToString.
' Equality and hashing use both fields.
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.UnitManagement.Base

   <Serializable()>
   Public MustInherit Class Unit(Of T As Structure)
      Implements IUnitCore

#Region " Declarations "

      Public Property Value As Decimal Implements IUnitCore.Value

      Public Property Measure As T

      Public MustOverride Overloads Sub Convert([To] As T)
      Protected MustOverride ReadOnly Property MeasureDescription As String
      Protected MustOverride ReadOnly Property MeasureSymbol As String

      Protected Sub New()
         Me.Value = 0D
      End Sub

#End Region

#Region " Overrides "

      Public Overrides Function ToString() As String Implements IUnitCore.ToString
         ' The parameterless form defaults to the short symbol form.
         Return Me.ToString("S")
      End Function
      Public Overloads Function ToString(format As String) As String Implements IUnitCore.ToString
         If String.IsNullOrWhiteSpace(format) Then format = "S"
         Select Case format
            Case "s", "S"
               ' Groups thousands and shows up to 25 decimals with trailing zeros dropped, so
               ' 1234.50 prints as 1,234.5 followed by the symbol.
               Return String.Format("{0:#,##0.#########################} {1}", Value, MeasureSymbol)
            Case Else
               ' Any format other than s or S prints the description, passed through
               ' ToFriendlyName.
               Return String.Format("{0:#,##0.#########################} {1}", Value, MeasureDescription.ToFriendlyName)
         End Select
      End Function

      Public Overrides Function Equals(obj As Object) As Boolean
         Dim other As Unit(Of T) = TryCast(obj, Unit(Of T))
         If other Is Nothing Then Return False
         ' No conversion happens here, so the same quantity held in two different units is
         ' unequal.
         If other.Measure.Equals(Measure) AndAlso other.Value = Value Then Return True
         Return False
      End Function

      Public Overrides Function GetHashCode() As Integer
         ' Combines the same two fields that Equals compares, which keeps equal units hashing
         ' alike.
         Return Measure.GetHashCode() Xor Value.GetHashCode()
      End Function

#End Region

   End Class

End Namespace
