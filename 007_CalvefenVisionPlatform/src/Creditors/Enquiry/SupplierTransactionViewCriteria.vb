' Carries the supplier and date window for a supplier transaction-header fetch through the CSLA
' data portal. The constructor fixes the values, and TestDataHeaderInfoList reads them back as the
' three stored-procedure parameters.
Imports Csla

Namespace Creditors.Enquiry

    <Serializable()>
    Public NotInheritable Class SupplierTransactionViewCriteria
        Inherits CriteriaBase

        '[cr].[getSupplierSavedTransactionHeader]
        Private _startDate As Date
        Private _endDate As Date
        Private _supplier As Int32

        Public ReadOnly Property StartDate As Date
            Get
                Return _startDate
            End Get
        End Property

        Public ReadOnly Property EndDate As Date
            Get
                Return _endDate
            End Get
        End Property

        Public ReadOnly Property SupplierId() As Integer
            Get
                Return _supplier
            End Get
        End Property

        ''' <summary>
        ''' The argument order is start date, end date, supplier. This differs from
        ''' TestDataHeaderInfoList.GetList, which takes the supplier first.
        ''' </summary>
        Public Sub New(ByVal startDate As Date, endDate As Date, _
                        ByVal supplier As Int32)
            _startDate = startDate
            _endDate = endDate
            _supplier = supplier
        End Sub

    End Class


End Namespace
