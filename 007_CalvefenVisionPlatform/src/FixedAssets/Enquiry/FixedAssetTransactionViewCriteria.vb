Namespace FixedAssets.Enquiry

    ''' <summary>
    ''' Criteria for fetching one fixed asset's transactions in a date range. The values are set
    ''' only by the constructor and cannot change afterwards.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class FixedAssetTransactionViewCriteria
        Inherits Csla.CriteriaBase

#Region " Properties "

        ''' <summary>
        ''' Gets the first selected date
        ''' </summary>
        Public ReadOnly Property StartDate() As Date
            Get
                Return _startDate
            End Get
        End Property
        Private _startDate As Date

        ''' <summary>
        ''' Gets the second selected date
        ''' </summary>
        Public ReadOnly Property EndDate() As Date
            Get
                Return _endDate
            End Get
        End Property
        Private _endDate As Date

        ''' <summary>
        ''' Gets the fixed asset to fetch transactions for
        ''' </summary>
        Public ReadOnly Property FixedAssetId() As Integer
            Get
                Return _fixedAsset
            End Get
        End Property
        Private _fixedAsset As Integer

#End Region


        ''' <summary>
        ''' Values are stored as given. Nothing checks that startDate comes before endDate or that
        ''' fixedAsset is not zero.
        ''' </summary>
        Public Sub New(startDate As Date, endDate As Date, fixedAsset As Integer)
            _startDate = startDate
            _endDate = endDate
            _fixedAsset = fixedAsset
        End Sub

    End Class
End Namespace
