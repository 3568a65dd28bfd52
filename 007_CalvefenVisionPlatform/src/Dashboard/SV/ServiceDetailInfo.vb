' Declares four sealed, serializable dashboard detail types for service cost analysis, rolling
' cost analysis, outstanding and performance views. Each can only be built through its private
' constructor. Each overrides Id with a getter that returns Nothing, which converts to 0 for
' Integer, so every instance of every type reports the same Id.
Namespace Dashboard.SV

  <Serializable()>
  Public NotInheritable Class ServiceCostAnalysisDetailInfo
    Inherits Calvefen.Vision.Platform.Common.DashboardDetailInfoBase(Of ServiceCostAnalysisDetailInfo)

    Private Sub New()
      'allow framework creation
    End Sub
    ''' <summary>
    ''' Nothing here becomes the Integer default, so Id is 0 for every instance; the same holds for
    ''' the three types below.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return Nothing
      End Get
    End Property
  End Class

  <Serializable()>
  Public NotInheritable Class ServiceCostAnalysisRollingDetailInfo
    Inherits Calvefen.Vision.Platform.Common.DashboardDetailInfoBase(Of ServiceCostAnalysisRollingDetailInfo)

    Private Sub New()
      'allow framework creation
    End Sub
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return Nothing
      End Get
    End Property
  End Class

  <Serializable()>
  Public NotInheritable Class ServiceOutstandingDetailInfo
    Inherits Calvefen.Vision.Platform.Common.DashboardDetailInfoBase(Of ServiceOutstandingDetailInfo)

    Private Sub New()
      'allow framework creation
    End Sub
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return Nothing
      End Get
    End Property
  End Class

  <Serializable()>
  Public NotInheritable Class ServicePerformanceDetailInfo
    Inherits Calvefen.Vision.Platform.Common.DashboardDetailInfoBase(Of ServicePerformanceDetailInfo)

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
