' Transaction for allocating a customer's offsets. It holds the customer id and its detail info,
' settable show-unallocated and show-allocated flags with an allocated start and end date, and
' header date, description and notes.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction

    Public Interface ICustomerOffsetAllocationTransaction
        Inherits ITransaction

#Region " Properties "

        Property Customer() As Integer


        Property ShowUnallocated() As Boolean
        Property ShowAllocated() As Boolean
        Property AllocatedStartDate() As Date
        Property AllocatedEndDate() As Date

        Property TransactionDate() As Date
        Property Description() As String
        Property Notes() As String

        ReadOnly Property CustomerDetails() As CustomerDetailInfo

#End Region

       
    End Interface

End Namespace
