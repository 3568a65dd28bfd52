Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Creditors.Transaction

    ''' <summary>
    ''' Mirrors ICustomerOffsetAllocationTransaction, with Supplier and SupplierDetails in place of
    ''' the customer members.
    ''' </summary>
    Public Interface ISupplierOffsetAllocationTransaction
        Inherits ITransaction

#Region " Properties "

        ''' <summary>
        ''' Held as an Integer; supplier detail comes only through the read-only SupplierDetails.
        ''' </summary>
        Property Supplier() As Integer


        ''' <summary>
        ''' Separate flags, so both may be set or both cleared together.
        ''' </summary>
        Property ShowUnallocated() As Boolean
        Property ShowAllocated() As Boolean
        ''' <summary>
        ''' Nothing here requires this date to precede AllocatedEndDate.
        ''' </summary>
        Property AllocatedStartDate() As Date
        Property AllocatedEndDate() As Date

        Property TransactionDate() As Date
        Property Description() As String
        Property Notes() As String

        ''' <summary>
        ''' Read-only, so only an implementation sets its value.
        ''' </summary>
        ReadOnly Property SupplierDetails() As SupplierDetailInfo

#End Region


    End Interface

End Namespace
