' An immutable carrier for a service item id and a start and end date, sent as criteria through
' the CSLA data portal.
Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceItemTransactionViewCriteria
        Inherits Csla.CriteriaBase

        Public ReadOnly Property ServiceItemId As Integer
            Get
                Return _serviceItemId
            End Get
        End Property
        Private _serviceItemId As Integer

        Public ReadOnly Property StartDate As Date
            Get
                Return _startDate
            End Get
        End Property
        Private _startDate As Date

        Public ReadOnly Property EndDate As Date
            Get
                Return _endDate
            End Get
        End Property
        Private _endDate As Date

        ''' <summary>
        ''' The fields are set only here and are stored as given, with no range check, so callers
        ''' must supply an ordered window.
        ''' </summary>
        Public Sub New(serviceItemId As Integer, startDate As Date, endDate As Date)
            _serviceItemId = serviceItemId
            _startDate = startDate
            _endDate = endDate
        End Sub

    End Class

End Namespace
