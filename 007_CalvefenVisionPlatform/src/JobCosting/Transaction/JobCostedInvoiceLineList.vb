' Holds the lines of a job-costed invoice and keeps them in step with their parent invoice. When a
' line is added, it takes its analysis code and sales representative from the invoice header or
' from the customer, as the job-costing defaults choose. Each bulk setter changes one field on the
' lines named by Id, or on every line. It turns list-changed events off while it works, puts the
' old setting back in Finally, and then asks the parent for one change notification. Lists are
' built only through the data portal: either read from a reader the parent supplies, or created
' from the new-line rows a stored procedure returns for the invoice's job.
Namespace JobCosting.Transaction

    <Serializable()> _
    Public NotInheritable Class JobCostedInvoiceLineList
        Inherits Core.CalvefenBusinessListBase(Of JobCostedInvoiceLineList, JobCostedInvoiceLine)

        ''' <summary>
        ''' The defaulting and bulk methods below all use this cast parent, so they need the list to
        ''' be attached to a JobCostedInvoice.
        ''' </summary>
        Public ReadOnly Property RootParent() As JobCostedInvoice
            Get
                Return DirectCast(Parent, JobCostedInvoice)
            End Get
        End Property

        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
            ' Only the base notification depends on RaiseListChangedEvents; the defaulting below
            ' runs whenever this override gets an ItemAdded.
            If RaiseListChangedEvents Then MyBase.OnListChanged(e)
            ' Changes, removals and resets leave a line's values alone, so later edits to a line
            ' are not overwritten.
            If e.ListChangedType <> System.ComponentModel.ListChangedType.ItemAdded Then Exit Sub
            ' Ensure that the default analysis code from parent is used
            Select Case RootParent.Defaults.JC.AnalysisCodeLevel
                ' ByHeader copies the invoice's own value. ByLine seeds each line from the
                ' customer's default, which the line can then vary. Any other level leaves the new
                ' line as it was created.
                Case Core.Enumerations.TransactionLevelMethod.ByHeader
                    ' e.NewIndex is the position of the line just added.
                    Me(e.NewIndex).AnalysisCode = RootParent.AnalysisCode
                Case Core.Enumerations.TransactionLevelMethod.ByLine
                    Me(e.NewIndex).AnalysisCode = RootParent.CustomerDetails.AnalysisCode
            End Select

            ' Ensure that the default sales rep from parent is used
            Select Case RootParent.Defaults.JC.SalesRepLevel
                Case Core.Enumerations.TransactionLevelMethod.ByHeader
                    Me(e.NewIndex).SalesRepresentative = RootParent.SalesRepresentative
                Case Core.Enumerations.TransactionLevelMethod.ByLine
                    Me(e.NewIndex).SalesRepresentative = RootParent.CustomerDetails.SalesRepresentative
            End Select
        End Sub

        Friend Function ContainsDeleted() As Boolean
            ' Lines that were added and then removed before a save are still new, so they do not
            ' count. An empty deleted list gives False.
            Return DeletedList.Any(Function(obj) Not obj.IsNew)
        End Function

#Region " Methods "

        ''' <summary>
        ''' records holds line Ids. Lines whose Id is absent are skipped, and Ids with no matching
        ''' line or repeated Ids have no extra effect.
        ''' </summary>
        Public Sub SetProgressPaymentPercent(ByVal records As List(Of Integer), ByVal ProgressPercentage As Decimal)
            ' The earlier flag is restored instead of forcing True, so a caller that already had
            ' events off keeps them off.
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                Items.ToList.ForEach(Sub(currRecord)
                                         If records.Contains(currRecord.Id) Then
                                             currRecord.SetProgressPaymentPercentage(ProgressPercentage)
                                         End If
                                     End Sub)
            Finally
                RaiseListChangedEvents = raiseEvents
                ' Because this runs in Finally, the parent is notified once for the whole batch,
                ' even if a line setter throws part way.
                RootParent.RaiseListHasChanged()
            End Try
        End Sub

        Public Sub SetProgressPaymentPercentAll(ByVal ProgressPercentage As Decimal)
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                ' Every line is changed, with no filter on Ignore or charge.
                Items.ToList.ForEach(Sub(currRecord) currRecord.SetProgressPaymentPercentage(ProgressPercentage))
            Finally
                RaiseListChangedEvents = raiseEvents
                RootParent.RaiseListHasChanged()
            End Try
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Same pattern as SetProgressPaymentPercent, assigning CostIsInvoiced to the matching
        ''' lines.
        ''' </summary>
        Public Sub SetCostIsInvoiced(ByVal records As List(Of Integer), ByVal value As Boolean)
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                Items.ToList.ForEach(Sub(currRecord)
                                         If records.Contains(currRecord.Id) Then
                                             currRecord.CostIsInvoiced = value
                                         End If
                                     End Sub)
            Finally
                RaiseListChangedEvents = raiseEvents
                RootParent.RaiseListHasChanged()
            End Try
        End Sub

        Public Sub SetCostIsInvoicedAll(ByVal value As Boolean)
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                Items.ToList.ForEach(Sub(currRecord) currRecord.CostIsInvoiced = value)
            Finally
                RaiseListChangedEvents = raiseEvents
                RootParent.RaiseListHasChanged()
            End Try
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Same pattern, assigning ShowOnInvoice only to lines whose Id is in records.
        ''' </summary>
        Public Sub SetShowOnInvoice(ByVal records As List(Of Integer), ByVal value As Boolean)
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                Items.ToList.ForEach(Sub(currRecord)
                                         If records.Contains(currRecord.Id) Then
                                             currRecord.ShowOnInvoice = value
                                         End If
                                     End Sub)
            Finally
                RaiseListChangedEvents = raiseEvents
                RootParent.RaiseListHasChanged()
            End Try
        End Sub

        Public Sub SetShowOnInvoiceAll(ByVal value As Boolean)
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                Items.ToList.ForEach(Sub(currRecord) currRecord.ShowOnInvoice = value)
            Finally
                RaiseListChangedEvents = raiseEvents
                RootParent.RaiseListHasChanged()
            End Try
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Same pattern, assigning the markup percentage only to lines whose Id is in records.
        ''' </summary>
        Public Sub SetMarkupPercentage(ByVal records As List(Of Integer), ByVal MarkupPercentage As Decimal)
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                Items.ToList.ForEach(Sub(currRecord)
                                         If records.Contains(currRecord.Id) Then
                                             currRecord.MarkupPercentage = MarkupPercentage
                                         End If
                                     End Sub)
            Finally
                RaiseListChangedEvents = raiseEvents
                RootParent.RaiseListHasChanged()
            End Try
        End Sub

        Public Sub SetMarkupPercentageAll(ByVal MarkupPercentage As Decimal)
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                Items.ToList.ForEach(Sub(currRecord) currRecord.MarkupPercentage = MarkupPercentage)
            Finally
                RaiseListChangedEvents = raiseEvents
                RootParent.RaiseListHasChanged()
            End Try
        End Sub

#End Region

#Region " Methods "

        Public Sub SetTotalInvoiceCharge(ByVal NewTotalCharge As Decimal)
            Dim raiseEvents As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False
                ' The header charge is read once before any line changes, so every ratio below
                ' uses the old total.
                Dim cfgTransactionCharge = RootParent.Charge
                ' The query is lazy: invoiceLineSet.Count in the lambda and the loop below run the
                ' filter again against the current charges.
                Dim invoiceLineSet = Me.Items.Where(Function(obj) Not obj.Ignore AndAlso obj.Charge <> Decimal.Zero)

                ' Scaling keeps each line's share. With an old total of 200, lines of 50 and 150,
                ' and a new total of 100, the lines become 25 and 75. If the old total is zero,
                ' for example lines of 50 and -50 with a target of 90, each line gets 90 / 2 = 45.
                invoiceLineSet.ToList.ForEach(Sub(currInvoiceLine) currInvoiceLine.Charge = If(cfgTransactionCharge <> 0, (currInvoiceLine.Charge / cfgTransactionCharge) * NewTotalCharge, NewTotalCharge / invoiceLineSet.Count))

                ' Each pass takes the header's current excess over the target off one line and
                ' stops once the two match, so any remainder from the division, such as 100 split
                ' three ways, lands on the first lines of the set.
                For Each currCharge In invoiceLineSet
                    If RootParent.Charge = NewTotalCharge Then Exit For
                    currCharge.Charge -= (RootParent.Charge - NewTotalCharge)
                Next
            Finally
                RaiseListChangedEvents = raiseEvents
                RootParent.RaiseListHasChanged()
            End Try
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Instances come only from the data portal through the factories below.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The invoice goes on to Child_Create, which uses its job to load the starting lines.
        ''' </summary>
        Friend Shared Function NewList(ByVal invoice As JobCostedInvoice) As JobCostedInvoiceLineList
            Return Csla.DataPortal.CreateChild(Of JobCostedInvoiceLineList)(invoice)
        End Function

        Friend Shared Function GetList(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal parent As JobCostedInvoice) As JobCostedInvoiceLineList
            ' The reader is read to its end, one line per row, and every line is tied to parent.
            Return Csla.DataPortal.FetchChild(Of JobCostedInvoiceLineList)(edr, parent)
        End Function

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal parent As JobCostedInvoice)
            ' Events stay off while the lines load and are then set back to True instead of to
            ' their earlier value.
            RaiseListChangedEvents = False
            While edr.Read
                Me.Add(JobCostedInvoiceLine.GetObject(edr, parent))
            End While
            RaiseListChangedEvents = True
        End Sub

        Private Sub Child_Create(ByVal invoice As JobCostedInvoice)
            ' Only a valid, active job gets starting lines. Otherwise the list stays empty, but
            ' the base Child_Create still runs.
            If invoice.JobDetails.IsValid AndAlso invoice.JobDetails.Active Then

                RaiseListChangedEvents = False

                ' Both Using blocks dispose the command and the company connection manager, even
                ' if the read fails.
                Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[jc].[getNewCostedInvoiceLines]"

                        cmd.Parameters.AddWithValue("@JobId", invoice.Job)
                        Using edr As New Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                            While edr.Read
                                ' Count at the time of each add is passed in, so the first row
                                ' gets 0, the next 1, and so on.
                                Me.Add(JobCostedInvoiceLine.NewObject(edr, invoice, Count))
                            End While
                        End Using

                    End Using
                End Using

                RaiseListChangedEvents = True
            End If
            ' This runs on both branches, after the lines have been added.
            MyBase.Child_Create()
        End Sub

#End Region

    End Class

End Namespace
