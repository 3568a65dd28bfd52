' Holds the start date, end date and project id that select project transactions for an enquiry.
' The values are set once through the constructor and exposed only through read-only properties,
' so a criteria object cannot change after it is built.
Imports System.ComponentModel.DataAnnotations
Imports Csla

Namespace GeneralLedger.Enquiry

  <Serializable()>
  Public NotInheritable Class ProjectTransactionViewCriteria
    Inherits CriteriaBase

#Region " Business Properties "

    Private _startDate As Date
    Public ReadOnly Property StartDate() As Date
      Get
        Return _startDate
      End Get
    End Property

    Private _endDate As Date
    Public ReadOnly Property EndDate() As Date
      Get
        Return _endDate
      End Get
    End Property

    Private _projectId As Integer
    Public ReadOnly Property ProjectId() As Integer
      Get
        Return _projectId
      End Get
    End Property

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Copies the arguments unchanged. There is no check that startDate precedes endDate or that
    ''' projectId refers to an existing project.
    ''' </summary>
    Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal projectId As Integer)
      Me._startDate = startDate
      Me._endDate = endDate
      Me._projectId = projectId
    End Sub

#End Region


  End Class

End Namespace
