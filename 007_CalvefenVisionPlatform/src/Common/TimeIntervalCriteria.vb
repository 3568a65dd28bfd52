Namespace Common
  ''' <summary>
  ''' Criteria for fetching a scheduler over a date window; a custom scheduler also carries its id.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class TimeIntervalCriteria
    Inherits Csla.CriteriaBase

    Public ReadOnly Property CustomSchedulerId As Integer
    Public ReadOnly Property StartDate As Date?
    Public ReadOnly Property EndDate As Date?

    Public Sub New(startDate As Date?, endDate As Date?)
      Me.StartDate = startDate
      Me.EndDate = endDate
    End Sub

    Public Sub New(customSchedulerId As Integer, startDate As Date?, endDate As Date?)
      Me.New(startDate, endDate)
      Me.CustomSchedulerId = customSchedulerId
    End Sub

  End Class
End Namespace
