' Carries a start date, an end date and a customer id as a criteria object. The values are set
' once in the constructor and exposed only through read-only properties. Inheriting
' Csla.CriteriaBase and being Serializable lets the object pass through the CSLA data portal.
Namespace Debtors.Enquiry

    <Serializable()> _
    Public NotInheritable Class CustomerTransactionViewCriteria

        Inherits Csla.CriteriaBase

#Region "Constructor"

        Public Sub New(startDate As DateTime, endDate As DateTime, customerId As Integer)
            _startDate = startDate
            _endDate = endDate
            _customerId = customerId
        End Sub

#End Region

#Region "Properties"
        Private _startDate As DateTime

        Public ReadOnly Property StartDate() As DateTime
            Get
                Return _startDate
            End Get
        End Property

        Private _endDate As DateTime

        Public ReadOnly Property EndDate() As DateTime
            Get
                Return _endDate
            End Get
        End Property

        Private _customerId As Integer

        Public ReadOnly Property CustomerId() As Integer
            Get
                Return _customerId
            End Get
        End Property
#End Region

    End Class

End Namespace
