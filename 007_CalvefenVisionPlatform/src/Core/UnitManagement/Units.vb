' Gives shared access to one mass manager and one volume manager without needing a Mass or Volume
' instance.
Imports Calvefen.Vision.Platform.Core.UnitManagement
Namespace Core.UnitManagement

   Public NotInheritable Class Units

      ''' <summary>
      ''' These instances are separate from the managers held privately by Mass and Volume.
      ''' </summary>
      Private Shared ReadOnly _mass As New MassUnitManager
      Private Shared ReadOnly _volume As New VolumeUnitManager

      ''' <summary>
      ''' The private constructor prevents instances; only the shared properties are used.
      ''' </summary>
      Private Sub New()
      End Sub

      Public Shared ReadOnly Property Mass() As MassUnitManager
         Get
            Return _mass
         End Get
      End Property

      Public Shared ReadOnly Property Volume() As VolumeUnitManager
         Get
            Return _volume
         End Get
      End Property

   End Class

End Namespace
