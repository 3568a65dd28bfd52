Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Csla

Namespace JobCosting.Transaction

    ''' <summary>
    ''' A timesheet line booked to a service request (Account is the request): it posts the staff
    ''' cost to the service ledger.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SVTimesheetLine
        Inherits TimesheetLine
        Implements Service.Transaction.IServiceRequestDetail

        Public ReadOnly Property ServiceRequestDetails As Service.ServiceRequestDetailInfo Implements Service.Transaction.IServiceRequestDetail.ServiceRequestDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Service.ServiceRequestDetailInfo)(Account)
            End Get
        End Property

        Friend Overrides Sub AddServiceLedgerPostings(Postings As List(Of IPostSVTransactionLine))
            MyBase.AddServiceLedgerPostings(Postings)
            Postings.Add(SVPosting.NewStaffCost(Account, Staff, Id, QtyUnits, Cost, 0, Charge, Description, RootParent.TransactionNumber, Reference, TransactionDate,
                                                TransactionType.Timesheet, LabourType, LabourRate, DirectCast(RootParent, ITransaction).TransactionId, TransactionType.Timesheet))
        End Sub

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetObject(source As TimesheetLine, parent As ITimesheetTransaction) As SVTimesheetLine
            Return DataPortal.CreateChild(Of SVTimesheetLine)(source, parent)
        End Function

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SVTimesheetLine
            Return DataPortal.FetchChild(Of SVTimesheetLine)(edr)
        End Function

        Private Overloads Sub Child_Create(source As TimesheetLine, parent As ITimesheetTransaction)
            LoadProperty(_AccountTypeProperty, TimesheetLineType.SV)
            MyBase.Child_Create(source, parent)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            OnFetch(edr, TimesheetLineType.SV)
        End Sub

    End Class

End Namespace
