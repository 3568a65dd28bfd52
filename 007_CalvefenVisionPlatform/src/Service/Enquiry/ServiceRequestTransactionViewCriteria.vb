' Carries a service request id plus a start and end date as one serializable, read-only value for
' data portal fetches. Each value is set once in the constructor and exposed only through getters.
Imports Csla

Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceRequestTransactionViewCriteria
        Inherits CriteriaBase

        Private _serviceRequest As Integer
        Public ReadOnly Property ServiceRequest() As Integer
            Get
                Return _serviceRequest
            End Get
        End Property

        Private _startDate As Date
        Public ReadOnly Property StartDate As Date
            Get
                Return _startDate
            End Get
        End Property

        Private _endDate As Date
        Public ReadOnly Property EndDate As Date
            Get
                Return _endDate
            End Get
        End Property

        ''' <summary>
        ''' Stores the arguments as given, with no check that startDate is not after endDate.
        ''' </summary>
        Sub New(serviceRequest As Integer, startDate As Date, endDate As Date)
            Me._serviceRequest = serviceRequest
            Me._startDate = startDate
            Me._endDate = endDate
        End Sub

    End Class

End Namespace
