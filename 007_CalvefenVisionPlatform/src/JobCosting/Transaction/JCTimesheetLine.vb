Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Csla

Namespace JobCosting.Transaction

    ''' <summary>
    ''' A timesheet line booked to a job (Account is the job): it posts the staff cost to the job
    ''' ledger.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JCTimesheetLine
        Inherits TimesheetLine
        Implements IJobDetail

        Public ReadOnly Property JobDetails As JobDetailInfo Implements IJobDetail.JobDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Account)
            End Get
        End Property

        Public Overrides ReadOnly Property AccountCustomer As Integer
            Get
                Return JobDetails.CustomerDetails.Id
            End Get
        End Property

        Friend Overrides Sub AddJobLedgerPostings(Postings As List(Of IPostJCTransactionLine))
            MyBase.AddJobLedgerPostings(Postings)
            Postings.Add(JCPosting.NewStaffCost(Account, Staff, Id, QtyUnits, Cost, 0, Charge, Description, RootParent.TransactionNumber, Reference, TransactionDate,
                                                TransactionType.Timesheet, CostCentre, Stage, CostCategory, LabourType, LabourRate, DirectCast(RootParent, ITransaction).TransactionId, TransactionType.Timesheet))
        End Sub

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetObject(source As TimesheetLine, parent As ITimesheetTransaction) As JCTimesheetLine
            Return DataPortal.CreateChild(Of JCTimesheetLine)(source, parent)
        End Function

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As JCTimesheetLine
            Return DataPortal.FetchChild(Of JCTimesheetLine)(edr)
        End Function

        Private Overloads Sub Child_Create(source As TimesheetLine, parent As ITimesheetTransaction)
            LoadProperty(_AccountTypeProperty, TimesheetLineType.JC)
            MyBase.Child_Create(source, parent)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            OnFetch(edr, TimesheetLineType.JC)
        End Sub

    End Class

End Namespace
