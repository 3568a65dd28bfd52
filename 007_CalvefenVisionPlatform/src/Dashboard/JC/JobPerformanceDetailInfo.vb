' Declares a sealed, serializable dashboard detail type whose Id getter returns Nothing, which is
' 0 for Integer.
Namespace Dashboard.JC

  <Serializable()>
  Public NotInheritable Class JobPerformanceDetailInfo
    Inherits Calvefen.Vision.Platform.Common.DashboardDetailInfoBase(Of JobPerformanceDetailInfo)

    Private Sub New()
      'allow framework creation
    End Sub
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return Nothing
      End Get
    End Property
  End Class
End Namespace
